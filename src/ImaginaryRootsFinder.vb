''' <summary>
''' Finds the real roots of a polynomial with real coefficients. Roots of each derivative bracket
''' the roots of the next higher one, bisection refines them, and each accepted root is divided out
''' of p. What p keeps then has only non-real roots, which Newton's method finds in the complex
''' plane.
''' </summary>
Public Class ImaginaryRootsFinder
    Dim initialP, p As Polynomial
    Dim sVar As String
    Dim initialDegree, degree As Integer
    Dim coefficients()() As Complex = Array.Empty(Of Complex()) 'Coefficients of  p in the last loop
    Dim derivatives() As Polynomial = Array.Empty(Of Polynomial) 'Auxiliar
    Dim Bounds() As List(Of Complex) = Array.Empty(Of List(Of Complex)) 'Interval  , Auxiliar
    Dim roots As New List(Of Complex)  'Result
    Dim imaginaryRoots As New List(Of Complex)  'Result, non-real roots
    Friend upper As Complex

    Sub New(p As Polynomial)
        Dim coefficients() As Complex = p.ToComplexArrayCoefficients
        For ii As Integer = 0 To coefficients.Length - 1
            ' Any non-real coefficient is rejected here, before any state is built.
            If Not coefficients(ii).IsDouble Then Throw New Exception("n/a: Coefficients must be real")
        Next
        ' p is deflated as roots are found, while initialP keeps the polynomial as entered for
        ' GetPolynomial.
        Me.p = New Polynomial(p)
        Me.initialP = New Polynomial(p)

        initialDegree = p.Degree
        sVar = p.GetVars(0)

        ObtainDerivatives(p)
    End Sub

    Public Shared Function ParseFromString(strPolynomial As String) As ImaginaryRootsFinder
        Try
            Dim strCuts() As String = Split(strPolynomial, "=")
            strPolynomial = strCuts(0)

            If strCuts.Length > 2 Then Throw New Exception("Error, n/a.")
            ' "lhs=rhs" becomes "lhs-(rhs)", so "x^2=4" is parsed as "x^2-(4)". The parentheses
            ' keep a multi-term right side negated as a whole. A blank right side leaves the left
            ' side alone.
            If strCuts.Length = 2 Then If Trim(strCuts(1)).Length > 0 Then strPolynomial = strCuts(0) & "-(" & strCuts(1) & ")"
            Dim oParse As New parseMatrix
            Dim oRes As parseMatrix.Result = oParse.Evaluate(strPolynomial)
            If Not oRes.eMtx.IsPolynomial Then Throw New Exception("n/a: not a polynomial")
            Dim pol As Polynomial = oRes.eMtx.ToPolynomial
            If pol.IsComplex Then Throw New Exception("n/a: not a polynomial")

            ParseFromString = New ImaginaryRootsFinder(pol)
            ' Roots are computed here, so GetRealRoots is ready once this returns.
            ParseFromString.FindRoots()
            ParseFromString.FindImaginaryRoots()


        Catch ex As Exception
            Throw
        End Try

    End Function
    Public ReadOnly Property GetPolynomial() As Polynomial
        Get
            Return initialP
        End Get
    End Property

    Public ReadOnly Property GetRealRoots() As Complex()
        Get
            Return roots.ToArray
        End Get

    End Property

    Public ReadOnly Property GetImaginaryRoots() As Complex()
        Get
            Return imaginaryRoots.ToArray
        End Get
    End Property

    Private Function FindRoots() As Complex()
        Dim pAux As New Polynomial(p)
        Try
            Dim result As Complex = Nothing
            ' upper scales the acceptance tolerances in this method and in AddRoot.
            upper = Bounds(1)(0)
            For n As Integer = 1 To degree ' n is the degree of the polynomial. To get a real root,  n even grater than 1.
                Bounds(n).Sort()
                ' Makes room for level n+1, which gathers the points that split the intervals of
                ' the next higher derivative.
                ReDim Preserve Bounds(n + 1) 'añadimos Bounds(grado+1)
                Bounds(n + 1) = New List(Of Complex)
                For j As Integer = 0 To Bounds(n).Count - 1
                    ' Current endpoints carry forward without duplicates.
                    If Not Bounds(n + 1).Contains(Bounds(n)(j)) Then Bounds(n + 1).Add(Bounds(n)(j))
                Next
                For ii As Integer = 0 To Bounds(n).Count - 2
                    Dim a As Complex = Bounds(n)(ii)
                    Dim b As Complex = Bounds(n)(ii + 1)
                    Dim divisor As New Polynomial(Me.derivatives(n))

                    If bisection(divisor, coefficients(n), a, b, result) Then
                        If n = degree Then
                            'Bounds(n) contains exactly 2 values, stops the loop
                            p = AddRoot(result)
                            Polynomial.opRuffini(pAux, sVar, New Complex(result))
                            If pAux.Degree = 0 Then Exit Try
                            coefficients(degree) = pAux.ToComplexArrayCoefficients
                            derivatives(degree) = pAux     'La última derivada en realidad es p dividido por (x-r1)...(x-rk).
                            ' The loop increments ii, so the same interval is tried again against
                            ' the deflated polynomial.
                            ii -= 1
                        Else
                            'add values to Bounds(n + 1)
                            If Not Bounds(n + 1).Contains(result) Then Bounds(n + 1).Add(result)
                            If Not Bounds(n + 1).Contains(-result) Then Bounds(n + 1).Add(-result)
                            Dim r As Double = pAux.EvalComplexFromCoefficients(coefficients(degree), result).ToDouble
                            ' A root of a lower derivative is also taken as a root of p when the
                            ' residual is small. For degree 8 and |upper| = 2, the limit is 2 *
                            ' 10^-8.
                            If (Math.Abs(r) < upper.opModulo * 10 ^ (-16 + degree)) Then
                                'Divide
                                p = AddRoot(result)
                                Polynomial.opRuffini(pAux, sVar, New Complex(result))
                                If pAux.Degree = 0 Then Exit Try
                                ' The deflated polynomial gets a new derivative chain, so it is
                                ' solved recursively. Its roots are appended and the outer search
                                ' stops.
                                Dim pimg As New ImaginaryRootsFinder(pAux)
                                Dim rootsOrdenInferior As Complex() = pimg.FindRoots
                                p = pimg.p
                                roots.AddRange(rootsOrdenInferior)
                                Exit Try
                            End If
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
        End Try
        roots.Sort()
        Return roots.ToArray
    End Function


    ''' <summary>
    ''' Finds the roots of p, which FindRoots has left with the non-real roots only: Newton's
    ''' method from a non-real start, then each root is divided out before the next one.
    ''' </summary>
    Private Sub FindImaginaryRoots()
        Dim q As New Polynomial(p)
        Do While q.Degree > 0
            Dim coefficients() As Complex = q.ToComplexArrayCoefficients
            Dim derivative() As Complex = q.Derivative(sVar).ToComplexArrayCoefficients
            Dim x As New Complex(0.5, 1)
            ' Always runs 200 steps, as bisection runs 200 halvings.
            For k As Integer = 1 To 200
                x -= q.EvalComplexFromCoefficients(coefficients, x) / q.EvalComplexFromCoefficients(derivative, x)
            Next
            imaginaryRoots.Add(x)
            Polynomial.opRuffini(q, sVar, x)
        Loop
        imaginaryRoots.Sort()
    End Sub

    Public Function AddRoot(root As Complex) As Polynomial
        Dim coefficients() As Complex = p.ToComplexArrayCoefficients
        Dim e As Complex = p.EvalComplexFromCoefficients(coefficients, New Complex(root))
        ' Tolerance factor is |root| for |root| >= 1, otherwise 1/|root|. For root 0.25 it is 4.
        Dim maxError As Double = IIf(root.opModulo >= 1, root.opModulo, Math.Abs(1 / root.opModulo))
        ' Near-zero roots would blow up 1/|root|, so a fixed degree-based value is used instead.
        If root.opModulo < 10 ^ -15 Then maxError = 10 ^ (-15 + degree)
        ' Only a root that passes is recorded and divided out. p is returned either way.
        If e.opModulo < 10 ^ -15 OrElse e.opModulo <= Math.Abs(upper.opModulo * maxError) Then
            roots.Add(root)
            Polynomial.opRuffini(p, sVar, New Complex(root))
        End If
        Return p
    End Function


    Public Sub ObtainDerivatives(p As Polynomial)
        degree = p.Degree
        Dim sVar As String = p.GetVars(0)
        ' derivatives(k) has degree k, and derivatives(degree) is p itself. For degree 3: (3)=p,
        ' (2)=p', (1)=p''.
        ReDim Me.derivatives(degree) 'Derivatives, from low to high
        ReDim coefficients(degree)  'Coefficients of Derivatives
        derivatives(degree) = New Polynomial(p)   ' Not derivative
        For j As Integer = degree - 1 To 1 Step -1
            derivatives(j) = derivatives(j + 1).Derivative(sVar)
            coefficients(j) = derivatives(j).ToComplexArrayCoefficients
        Next
        ' When degree is 1 the loop does not run, and coefficients(1) comes only from this line.
        coefficients(degree) = p.ToComplexArrayCoefficients  'coefficients of the original polynomial

        ReDim Bounds(degree)
        ' Ratio of the two coefficients of the linear derivatives(1). Both signs are added below.
        Dim rRootsOfFirstDerivative As Complex = coefficients(1)(0) / coefficients(1)(1)
        Bounds(1) = New List(Of Complex)
        Bounds(1).Add(UBounds(p))
        Bounds(1).Add(-Bounds(1)(0))
        Bounds(1).Add(rRootsOfFirstDerivative)
        Bounds(1).Add(-rRootsOfFirstDerivative)
    End Sub

    Public Function UBounds(p As Polynomial) As Complex
        ' Bound on the modulus of every root: 1 + max |aj|/|an|, returned as a real number.
        Dim mayor As New Complex(0, 0)
        Dim modulo As Double = mayor.opModulo
        Dim degree As Integer = p.Degree
        Dim modAt As Double = p.LeadingTerm.ToComplex.opModulo
        Dim aCoeff() As Complex = p.ToComplexArrayCoefficients
        For j As Integer = degree - 1 To 0 Step -1
            Dim modAj As Double = aCoeff(j).opModulo
            If (modulo < 1 + (modAj / modAt)) Then
                modulo = 1 + modAj / modAt
                mayor = New Complex(modulo, 0)
            End If
        Next
        Return mayor
    End Function

    Public Function bisection(p As Polynomial, coefficients() As Complex, a As Complex, b As Complex, ByRef result As Complex) As Boolean
        Dim ya As Complex = p.EvalComplexFromCoefficients(coefficients, a)
        Dim yb As Complex = p.EvalComplexFromCoefficients(coefficients, b)
        Dim yc As Complex
        Dim c As Complex
        Dim ysigno As Integer = Math.Sign(ya.pRe.ToDouble)
        Dim ybsigno As Integer = Math.Sign(yb.pRe.ToDouble)

        If ysigno = ybsigno Then Return False

        ' Always runs 200 halvings with no early exit. The result is the last midpoint.
        Dim intentos As Integer = 200
        Do
            c = (a + b) * Complex.oneHalf
            yc = p.EvalComplexFromCoefficients(coefficients, c)
            Dim computedSign As Integer = Math.Sign(yc.pRe.ToDouble)
            If computedSign = ybsigno Then
                b = c
            Else
                a = c
            End If
            intentos -= 1
        Loop While intentos > 0

        result = c
        Return True
    End Function

    Public Overrides Function ToString() As String
        ' One root per line, each ending in CRLF.
        ToString = ""
        For Each r As Complex In roots
            ToString &= r.ToString & vbCrLf
        Next
    End Function

    Public Function ToStringImaginaryRoots() As String
        ' One root per line, each ending in CRLF, like ToString.
        ToStringImaginaryRoots = ""
        For Each r As Complex In imaginaryRoots
            ToStringImaginaryRoots &= r.ToString & vbCrLf
        Next
    End Function


End Class
