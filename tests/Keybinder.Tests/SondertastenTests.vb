Public Class SondertastenTests
    ' Form1's "Sondertasten" button opens the overview of SendKeys' special keys (Label2 from the
    ' resx); every named key code in it is one SendKeys takes (an unknown one throws; no window is
    ' active, so nothing is sent). Mono's SendKeys refuses {(} {)} {{} {}}, so only names are tried.
    <Fact>
    Public Sub Sondertasten_opens_with_the_special_keys_sendkeys_takes()
        Using f As New Form1()
            f.Show()
            f.Button1.PerformClick()
            Dim hilfe As Sondertasten = CType(Application.OpenForms("Sondertasten"), Sondertasten)
            Try
                Assert.Contains("Enter: {ENTER} oder ~", hilfe.Label2.Text)
                Dim codes = Text.RegularExpressions.Regex.Matches(hilfe.Label2.Text, "\{[A-Z][A-Z0-9]*( \d+)?\}")
                Assert.True(codes.Count >= 25, codes.Count & " Tastencodes")
                Ui.Activate(Nothing)
                For Each code As Text.RegularExpressions.Match In codes
                    SendKeys.Send(code.Value)
                Next
            Finally
                hilfe.Close()
            End Try
        End Using
    End Sub
End Class
