Imports Keybinder

Public Class Form1Tests
    <Fact>
    Public Sub Form1_loads_a_bind_from_the_settings()
        My.MySettings.Default("textbox1") = "hallo"
        Using f As New Form1()
            f.Show()
            Assert.Equal("hallo", f.TextBox1.Text)
        End Using
    End Sub
End Class
