''' <summary>
''' A polynomial in one variable with complex coefficients: cf(j) is the coefficient of var^j. A
''' constant has no variable (var is Nothing) and takes the other operand's in arithmetic.
''' </summary>
Public Class Polynomial
    Dim var As String
    Dim cf() As Complex

    Sub New(var As String)
        Me.New(var, {New Complex(0, 0), New Complex(1, 0)})
    End Sub

    Sub New(p As Polynomial)
        Me.New(p.var, p.ToComplexArrayCoefficients)
    End Sub

    Friend Sub New(var As String, cf() As Complex)
        ' Zero leading coefficients are dropped, so Degree is the true degree. Zero keeps one.
        Dim n As Integer = cf.Length - 1
        Do While n > 0 AndAlso cf(n).opModulo = 0
            n -= 1
        Loop
        ReDim Preserve cf(n)
        Me.var = var
        Me.cf = cf
    End Sub

    Public Function Degree() As Integer
        Return cf.Length - 1
    End Function

    Public Function GetVars() As String()
        Return {var}
    End Function

    Public Function IsComplex() As Boolean
        For Each c As Complex In cf
            If Not c.IsDouble Then Return True
        Next
        Return False
    End Function

    Public Function ToComplexArrayCoefficients() As Complex()
        Return cf.Clone
    End Function

    ''' <summary>
    ''' The leading coefficient; for a constant, its value.
    ''' </summary>
    Public Function ToComplex() As Complex
        Return cf(Degree)
    End Function

    Public Function LeadingTerm() As Polynomial
        Return New Polynomial(var, {ToComplex}) * New Polynomial(var) ^ Degree()
    End Function

    ''' <summary>
    ''' The derivative with respect to the polynomial's variable var.
    ''' </summary>
    Public Function Derivative(var As String) As Polynomial
        Dim d(Math.Max(Degree() - 1, 0)) As Complex
        d(0) = New Complex(0, 0)
        For j As Integer = 1 To Degree()
            d(j - 1) = cf(j) * New Complex(j, 0)
        Next
        Return New Polynomial(Me.var, d)
    End Function

    ''' <summary>
    ''' The value at x of the polynomial with these coefficients, by Horner's rule.
    ''' </summary>
    Public Function EvalComplexFromCoefficients(coefficients() As Complex, x As Complex) As Complex
        Dim y As New Complex(0, 0)
        For j As Integer = coefficients.Length - 1 To 0 Step -1
            y = y * x + coefficients(j)
        Next
        Return y
    End Function

    ''' <summary>
    ''' Ruffini's synthetic division: p becomes the quotient of p / (var - root), in place. The
    ''' remainder is dropped.
    ''' </summary>
    Public Shared Sub opRuffini(p As Polynomial, var As String, root As Complex)
        Dim q(p.Degree - 1) As Complex
        Dim carry As New Complex(0, 0)
        For j As Integer = p.Degree To 1 Step -1
            carry = carry * root + p.cf(j)
            q(j - 1) = carry
        Next
        p.cf = q
    End Sub

    Public Shared Operator +(a As Polynomial, b As Polynomial) As Polynomial
        Dim c(Math.Max(a.Degree, b.Degree)) As Complex
        For j As Integer = 0 To c.Length - 1
            c(j) = New Complex(0, 0)
            If j <= a.Degree Then c(j) += a.cf(j)
            If j <= b.Degree Then c(j) += b.cf(j)
        Next
        Return New Polynomial(If(a.var, b.var), c)
    End Operator

    Public Shared Operator -(a As Polynomial) As Polynomial
        Return New Polynomial(Nothing, {New Complex(-1, 0)}) * a
    End Operator

    Public Shared Operator -(a As Polynomial, b As Polynomial) As Polynomial
        Return a + -b
    End Operator

    Public Shared Operator *(a As Polynomial, b As Polynomial) As Polynomial
        Dim c(a.Degree + b.Degree) As Complex
        For j As Integer = 0 To c.Length - 1
            c(j) = New Complex(0, 0)
        Next
        For j As Integer = 0 To a.Degree
            For k As Integer = 0 To b.Degree
                c(j + k) += a.cf(j) * b.cf(k)
            Next
        Next
        Return New Polynomial(If(a.var, b.var), c)
    End Operator

    Public Shared Operator ^(a As Polynomial, n As Integer) As Polynomial
        Dim r As New Polynomial(Nothing, {New Complex(1, 0)})
        For j As Integer = 1 To n
            r *= a
        Next
        Return r
    End Operator

    Public Overrides Function ToString() As String
        ' Highest power first. Zero terms are left out and a coefficient 1 is not written; a
        ' non-real coefficient is put in parentheses, so that the parser reads the text back.
        ToString = ""
        For j As Integer = Degree() To 0 Step -1
            If cf(j).opModulo = 0 AndAlso Degree() > 0 Then Continue For
            Dim s As String = cf(j).ToString
            If Not cf(j).IsDouble Then s = "(" & s & ")"
            If j > 0 Then
                If s = "1" Then s = "" Else If s = "-1" Then s = "-" Else s &= "*"
                s &= var & If(j > 1, "^" & j, "")
            End If
            If ToString <> "" AndAlso Not s.StartsWith("-") Then s = "+" & s
            ToString &= s
        Next
    End Function
End Class
