' Handles the roots button: the input text goes to ImaginaryRootsFinder, and the polynomial, its
' real roots, its non-real roots and the elapsed milliseconds are written to the output box.
Imports System.Windows

Class MainWindow
    Dim p As Polynomial

    Private Sub btnRoots_Click(sender As Object, e As RoutedEventArgs) Handles btnRoots.Click
        Try
            ' Sets the culture to en-US before parsing, so culture-dependent number handling in
            ' this call uses en-US rules instead of the machine's.
            System.Globalization.CultureInfo.CurrentCulture = New System.Globalization.CultureInfo("en-US")
            Dim tiempo1 As Long = Now.Ticks
            ' ParseFromString already runs both root searches, so the getters below only read
            ' stored results; input "a = b" is solved as a-(b).
            Dim oPolyImaginaryRoots As ImaginaryRootsFinder = ImaginaryRootsFinder.ParseFromString(tbPolynomial.Text)
            tbRoots.Text = "From polynomial " & vbCrLf & oPolyImaginaryRoots.GetPolynomial.ToString & vbCrLf & vbCrLf
            tbRoots.Text &= "Real Roots are:" & vbCrLf
            If oPolyImaginaryRoots.GetRealRoots.Length = 0 Then
                tbRoots.Text &= "No real roots where found."
            Else
                tbRoots.Text &= oPolyImaginaryRoots.ToString()
            End If
            tbRoots.Text &= vbCrLf
            tbRoots.Text &= "Imaginary Roots are:" & vbCrLf
            If oPolyImaginaryRoots.GetImaginaryRoots.Length = 0 Then
                tbRoots.Text &= "No imaginary roots where found."
            Else
                tbRoots.Text &= oPolyImaginaryRoots.ToStringImaginaryRoots()
            End If
            tbRoots.Text &= vbCrLf

            tbRoots.Text &= " " & (New TimeSpan(Now.Ticks - tiempo1)).TotalMilliseconds.ToString & " ms"
        Catch ex As Exception
            ' Any error, such as input that is not a real polynomial, replaces all earlier output
            ' with its message.
            tbRoots.Text = ex.Message
        End Try
    End Sub

    Sub FindImaginaryRoots()

    End Sub

End Class
