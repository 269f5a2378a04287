''' <summary>
''' Reads a polynomial in one variable as typed into the window: numbers, one variable name, i as
''' the imaginary unit, + - * / ^, parentheses and multiplication by juxtaposition (3x, 2(x+1)).
''' What cannot be read throws; what is read but is no polynomial gives eMtx.IsPolynomial False.
''' </summary>
Public Class parseMatrix
    Dim s As String
    Dim pos As Integer
    Dim var As String
    Dim isPoly As Boolean

    Public Class Result
        Public eMtx As ExprMatrix
    End Class

    Public Class ExprMatrix
        Public IsPolynomial As Boolean
        Friend p As Polynomial

        Public Function ToPolynomial() As Polynomial
            Return p
        End Function
    End Class

    Public Function Evaluate(text As String) As Result
        s = text
        pos = 0
        var = Nothing
        isPoly = True
        If Trim(s).Length = 0 Then Throw New Exception("Empty input.")
        Dim value As Polynomial = Expression()
        If Peek() <> "" Then Throw New Exception("Unexpected '" & Peek() & "' at " & (pos + 1) & ".")
        Return New Result With {.eMtx = New ExprMatrix With {.IsPolynomial = isPoly, .p = value}}
    End Function

    ''' <summary>
    ''' The next character that is not blank, or "" at the end of the text.
    ''' </summary>
    Private Function Peek() As String
        Do While pos < s.Length AndAlso Char.IsWhiteSpace(s(pos))
            pos += 1
        Loop
        Return If(pos < s.Length, s(pos), "")
    End Function

    ' Expression: terms joined by + and -.
    Private Function Expression() As Polynomial
        Expression = Term()
        Do While Peek() = "+" OrElse Peek() = "-"
            pos += 1
            If s(pos - 1) = "+" Then Expression += Term() Else Expression -= Term()
        Loop
    End Function

    ' Term: factors joined by * and /, or written side by side, as in 3x or (x-1)(x+2).
    Private Function Term() As Polynomial
        Term = Factor()
        Do
            Dim c As String = Peek()
            If c = "*" Then
                pos += 1
                Term *= Factor()
            ElseIf c = "/" Then
                pos += 1
                Dim d As Polynomial = Factor()
                ' Only a non-zero constant divides a polynomial into a polynomial.
                If d.Degree > 0 OrElse d.ToComplex.opModulo = 0 Then
                    isPoly = False
                Else
                    Term *= New Polynomial(Nothing, {New Complex(1, 0) / d.ToComplex})
                End If
            ElseIf c = "(" OrElse c Like "[A-Za-z]" Then
                Term *= Power()
            Else
                Exit Do
            End If
        Loop
    End Function

    ' Factor: a power with any number of signs in front, so -x^2 is -(x^2).
    Private Function Factor() As Polynomial
        Select Case Peek()
            Case "-"
                pos += 1
                Return -Factor()
            Case "+"
                pos += 1
                Return Factor()
        End Select
        Return Power()
    End Function

    ' Power: ^ is right-associative, so 2^3^2 is 2^9. The exponent must be a whole number >= 0.
    Private Function Power() As Polynomial
        Power = Primary()
        If Peek() <> "^" Then Exit Function
        pos += 1
        Dim e As Polynomial = Factor()
        Dim n As Complex = e.ToComplex
        If e.Degree > 0 OrElse Not n.IsDouble OrElse n.ToDouble < 0 OrElse n.ToDouble <> Math.Floor(n.ToDouble) Then
            isPoly = False
        Else
            Power = Power ^ CInt(n.ToDouble)
        End If
    End Function

    ' Primary: a number, a name, or an expression in parentheses.
    Private Function Primary() As Polynomial
        Dim c As String = Peek()
        Dim start As Integer = pos
        If c = "(" Then
            pos += 1
            Primary = Expression()
            If Peek() <> ")" Then Throw New Exception("Missing ')'.")
            pos += 1
        ElseIf c Like "[0-9.]" Then
            Do While pos < s.Length AndAlso s(pos) Like "[0-9.]"
                pos += 1
            Loop
            Primary = New Polynomial(Nothing, {New Complex(Double.Parse(s.Substring(start, pos - start)), 0)})
        ElseIf c Like "[A-Za-z]" Then
            Do While pos < s.Length AndAlso s(pos) Like "[A-Za-z]"
                pos += 1
            Loop
            Dim name As String = s.Substring(start, pos - start)
            If name = "i" Then Return New Polynomial(Nothing, {New Complex(0, 1)})
            ' One variable only: a second name makes the expression no polynomial.
            If var Is Nothing Then var = name
            If name <> var Then isPoly = False
            Primary = New Polynomial(name)
        Else
            Throw New Exception(If(c = "", "Missing operand at the end.", "Unexpected '" & c & "' at " & (pos + 1) & "."))
        End If
    End Function
End Class
