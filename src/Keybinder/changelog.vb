Namespace Keybinder
Public Class changelog

    Private Sub changelog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Timer1.Enabled = True
        BackgroundWorker1.RunWorkerAsync()
        Me.Show()
    End Sub

    ''' <summary>
    ''' Runs after DoWork ends, whether or not the download succeeded.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        Timer1.Enabled = False
        ' Must match the target path used in DoWork.
        Dim changelogPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\SelroFen\Keybinder\changelog.txt"
        ' If the download fails, a copy saved by an earlier run is still shown; the failure text
        ' appears only when no file exists.
        If System.IO.File.Exists(changelogPath) Then
            RichTextBox1.Text = System.IO.File.ReadAllText(changelogPath)
        Else
            RichTextBox1.Text = "Changelog konnte nicht geladen werden."
        End If
    End Sub

    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork

        Try
            ' The target folder may not exist yet.
            System.IO.Directory.CreateDirectory(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\SelroFen\Keybinder")
            Using webClient As New System.Net.WebClient

                ' DownloadFile deletes the target when the download fails, and with it the saved copy;
                ' the file is written only once the whole changelog has arrived.
                System.IO.File.WriteAllBytes(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\SelroFen\Keybinder\changelog.txt",
                                             webClient.DownloadData(New System.Uri("http://downloads.example/dl/Programme/changelog.txt")))
            End Using
        Catch ex As Exception
            ' DoWork runs on a worker thread, so the text box is set on the form's own thread.
            Me.Invoke(Sub() RichTextBox1.Text = "Changelog konnte nicht geladen werden.")
        End Try

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Cycles through zero to three dots, one step per 400 ms tick; any other text, such as a
        ' loaded changelog, is left unchanged.
        If RichTextBox1.Text = "Lade Changelog" Then
            RichTextBox1.Text = "Lade Changelog."
        ElseIf RichTextBox1.Text = "Lade Changelog." Then
            RichTextBox1.Text = "Lade Changelog.."
        ElseIf RichTextBox1.Text = "Lade Changelog.." Then
            RichTextBox1.Text = "Lade Changelog..."
        ElseIf RichTextBox1.Text = "Lade Changelog..." Then
            RichTextBox1.Text = "Lade Changelog"
        End If
    End Sub
End Class
End Namespace
