''' <summary>
''' A complex number re + im*i, held as two Doubles. Sorting orders by real part, then by
''' imaginary part.
''' </summary>
Public Class Complex
    Implements IComparable(Of Complex)
    Public Shared ReadOnly oneHalf As New Complex(0.5, 0)
    Dim re, im As Double

    Sub New(re As Double, im As Double)
        Me.re = re
        Me.im = im
    End Sub

    Sub New(c As Complex)
        Me.New(c.re, c.im)
    End Sub

    Public Function IsDouble() As Boolean
        Return im = 0
    End Function

    Public Function opModulo() As Double
        Return Math.Sqrt(re * re + im * im)
    End Function

    Public Function ToDouble() As Double
        Return re
    End Function

    ' The real part, as a real Complex.
    Public Function pRe() As Complex
        Return New Complex(re, 0)
    End Function

    Public Shared Operator +(a As Complex, b As Complex) As Complex
        Return New Complex(a.re + b.re, a.im + b.im)
    End Operator

    Public Shared Operator -(a As Complex, b As Complex) As Complex
        Return New Complex(a.re - b.re, a.im - b.im)
    End Operator

    Public Shared Operator -(a As Complex) As Complex
        Return New Complex(-a.re, -a.im)
    End Operator

    Public Shared Operator *(a As Complex, b As Complex) As Complex
        Return New Complex(a.re * b.re - a.im * b.im, a.re * b.im + a.im * b.re)
    End Operator

    Public Shared Operator /(a As Complex, b As Complex) As Complex
        Dim d As Double = b.re * b.re + b.im * b.im
        Return New Complex((a.re * b.re + a.im * b.im) / d, (a.im * b.re - a.re * b.im) / d)
    End Operator

    Public Function CompareTo(other As Complex) As Integer Implements IComparable(Of Complex).CompareTo
        If re <> other.re Then Return re.CompareTo(other.re)
        Return im.CompareTo(other.im)
    End Function

    Public Overrides Function ToString() As String
        ' A real number shows only its real part; otherwise the signed imaginary part follows,
        ' with i.
        If im = 0 Then Return re.ToString
        Return re.ToString & If(im < 0, "", "+") & im.ToString & "i"
    End Function
End Class
