''' <summary>
''' The window's jobs through ImaginaryRootsFinder.ParseFromString, as MainWindow calls it, and the
''' rules of the parser and of Polynomial that they rest on.
''' </summary>
Public Class ImaginaryRootsFinderTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every one; Double.Parse in
    ''' the parser and Double.ToString in the output both follow the current culture.
    ''' </summary>
    Sub New()
        ' As the window does: "." is the decimal separator.
        System.Globalization.CultureInfo.CurrentCulture = New System.Globalization.CultureInfo("en-US")
    End Sub

    ''' <summary>
    ''' Roots are compared by index, so they must come back in the order given (ascending here),
    ''' each with zero imaginary part and within 1e-9.
    ''' </summary>
    Private Shared Sub AssertRealRoots(expected() As Double, text As String)
        Dim roots() As Complex = ImaginaryRootsFinder.ParseFromString(text).GetRealRoots
        Assert.Equal(expected.Length, roots.Length)
        For k As Integer = 0 To expected.Length - 1
            Assert.True(roots(k).IsDouble)
            Assert.Equal(expected(k), roots(k).ToDouble, 1.0E-9)
        Next
    End Sub

    <Fact>
    Sub RealRoots()
        AssertRealRoots({-1, 1}, "x^8-1")
        AssertRealRoots({2, 3}, "x^2=5x-6")
        ' The bound on the roots is 1 + max |aj|/|an|: without the 1 + it would lose 1.618.
        AssertRealRoots({(1 - Math.Sqrt(5)) / 2, (1 + Math.Sqrt(5)) / 2}, "x^2-x-1")
    End Sub

    <Fact>
    Sub ImaginaryRoots()
        Dim roots() As Complex = ImaginaryRootsFinder.ParseFromString("x^8-1").GetImaginaryRoots
        Dim h As Double = Math.Sqrt(0.5)
        Dim expected() As Complex = {New Complex(0, 1), New Complex(0, -1), New Complex(h, h), New Complex(h, -h), New Complex(-h, h), New Complex(-h, -h)}
        ' The count check plus a nearness match for each expected root lets the roots come back in
        ' any order.
        Assert.Equal(expected.Length, roots.Length)
        For Each e As Complex In expected
            Assert.Contains(roots, Function(r) (r - e).opModulo < 1.0E-9)
        Next
    End Sub

    ''' <summary>
    ''' In the last case, 2^3^2 is 2^9 = 512, 512x/0.5 gives 1024x, and "=3" leaves -3 on the left.
    ''' </summary>
    <Fact>
    Sub ParserReadsWhatUsersType()
        Assert.Equal("x^8-1", ImaginaryRootsFinder.ParseFromString("x^8-1").GetPolynomial.ToString)
        ' Juxtaposition: number-name, number-parenthesis, parenthesis-parenthesis.
        Assert.Equal("3*x^2-2*x-2", ImaginaryRootsFinder.ParseFromString("3x^2-2(x+1)").GetPolynomial.ToString)
        Assert.Equal("x^2+x-2", ImaginaryRootsFinder.ParseFromString("(x-1)(x+2)").GetPolynomial.ToString)
        ' Unary minus below ^, ^ right-associative (2^9), division by a constant, a decimal point, "=".
        Assert.Equal("-x^2+1024*x-3", ImaginaryRootsFinder.ParseFromString("-x^2+2^3^2x/0.5=3").GetPolynomial.ToString)
    End Sub

    <Fact>
    Sub ParserErrors()
        ' In "x^2+*3" the '*' sits at index 4, which is reported 1-based as 5. The parser itself
        ' flags 1/x, x^0.5 and x+y as no polynomial, but it reads x^2+i as a polynomial with a
        ' complex coefficient.
        Dim cases(,) As String = {
            {"", "Empty input."},
            {"x^2+*3", "Unexpected '*' at 5."},
            {"x^2+", "Missing operand at the end."},
            {"(x+1", "Missing ')'."},
            {"x=1=2", "Error, n/a."},
            {"1/x", "n/a: not a polynomial"},
            {"x^0.5", "n/a: not a polynomial"},
            {"x+y", "n/a: not a polynomial"},
            {"x^2+i", "n/a: not a polynomial"}}
        For k As Integer = 0 To cases.GetLength(0) - 1
            Dim text As String = cases(k, 0)
            Assert.Equal(cases(k, 1), Assert.Throws(Of Exception)(Function() ImaginaryRootsFinder.ParseFromString(text)).Message)
        Next
    End Sub

    <Fact>
    Sub PolynomialRules()
        ' x^3-6x^2+11x-6 is (x-1)(x-2)(x-3), so dividing by x-1 leaves remainder 0 and the
        ' quotient (x-2)(x-3).
        Dim p As Polynomial = New parseMatrix().Evaluate("x^3-6x^2+11x-6").eMtx.ToPolynomial
        Assert.Equal("3*x^2-12*x+11", p.Derivative("x").ToString)
        ' opRuffini changes p in place, so afterwards p holds the quotient.
        Polynomial.opRuffini(p, "x", New Complex(1, 0))
        Assert.Equal("x^2-5*x+6", p.ToString)
        Assert.Equal("-0.5-2i", New Complex(-0.5, -2).ToString)
    End Sub
End Class
