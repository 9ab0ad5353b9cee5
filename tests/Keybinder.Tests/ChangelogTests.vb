''' <summary>
''' Drives the changelog window opened by Form1's second button through three cases: a stub server
''' reachable through the default web proxy, an unreachable proxy with a copy saved earlier, and an
''' unreachable proxy with no copy. The field initializers capture the old XDG_CONFIG_HOME, proxy
''' and cross-thread flag before the constructor points XDG_CONFIG_HOME at a fresh temp folder and
''' turns the checks on. Dispose restores all three after killing the server, then deletes the
''' folder. Each case seeds the saved copy, picks a port and may start the Python stub. It then
''' clicks the button and pumps messages until the window's Timer1 stops. Finally it checks the
''' shown text and the file left on disk.
''' </summary>
Public Class ChangelogTests
    Implements IDisposable

    ' %AppData% under Mono is $XDG_CONFIG_HOME (read at each call): a folder of the test's own.
    Private ReadOnly _appData As String = Path.Combine(Path.GetTempPath(), "keybinder-test-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _oldAppData As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
    Private ReadOnly _oldProxy As Net.IWebProxy = Net.WebRequest.DefaultWebProxy
    Private ReadOnly _oldCrossThreadCheck As Boolean = Control.CheckForIllegalCrossThreadCalls
    Private _server As Diagnostics.Process

    Public Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _appData)
        ' A control touched from the download's worker thread throws.
        Control.CheckForIllegalCrossThreadCalls = True
    End Sub

    ' Form1's "Changelog" button: the window downloads the changelog (its fixed URL through the API
    ' stand-in as proxy) into %AppData%\SelroFen\Keybinder\changelog.txt and shows it; when the
    ' download fails it shows the copy an earlier run saved, without one the failure text.
    <Theory>
    <InlineData(True, "alte Fassung", "Version 2.3.1 (14.05.2024)" & vbLf & "- Gebietskarte zeigt Besitzer und Sperre")>
    <InlineData(False, "alte Fassung", "alte Fassung")>
    <InlineData(False, Nothing, "Changelog konnte nicht geladen werden.")>
    Public Sub Changelog_shows_the_download_else_the_saved_copy_else_the_failure_text(server As Boolean, copy As String, shown As String)
        Dim saved As String = Path.Combine(_appData, "SelroFen", "Keybinder", "changelog.txt")
        If copy IsNot Nothing Then
            Directory.CreateDirectory(Path.GetDirectoryName(saved))
            File.WriteAllText(saved, copy)
        End If
        ' FreePort releases the port again. In the cases without a server nothing is started on
        ' it, so the proxy cannot be reached.
        Dim port As Integer = FreePort()
        If server Then StartServer(port)
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & port)
        Using f As New Form1()
            f.Show()
            f.Button2.PerformClick()
            Dim c As changelog = CType(Application.OpenForms("changelog"), changelog)
            Dim workerError As Exception = Nothing
            ' A worker exception is kept so that it fails the test instead of going unseen.
            AddHandler c.BackgroundWorker1.RunWorkerCompleted, Sub(sender, e) workerError = e.Error
            Try
                Ui.WaitFor(Function() Not c.Timer1.Enabled, 10000)
                Assert.Null(workerError)
                Assert.StartsWith(shown, c.RichTextBox1.Text)
                ' With a server or an earlier copy, the file must hold exactly the shown text;
                ' with neither, no file may exist. For example, False with "alte Fassung" leaves
                ' the file as "alte Fassung".
                Assert.Equal(If(server OrElse copy IsNot Nothing, c.RichTextBox1.Text, Nothing), If(File.Exists(saved), File.ReadAllText(saved), Nothing))
            Finally
                c.Close()
            End Try
        End Using
    End Sub

    Private Sub StartServer(port As Integer)
        Dim script As String = Path.Combine(Path.GetDirectoryName(GetType(ChangelogTests).Assembly.Location), "../../../../../stubs/api/server.py")
        _server = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("python3", "-u """ & script & """ " & port) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim line As String
        ' This blocks until the stub prints "ready" (unbuffered through -u) or closes its output,
        ' so the request does not race the server's start.
        Do
            line = _server.StandardOutput.ReadLine()
        Loop Until line Is Nothing OrElse line.Contains("ready")
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _server IsNot Nothing Then _server.Kill() : _server.WaitForExit()
        Net.WebRequest.DefaultWebProxy = _oldProxy
        Control.CheckForIllegalCrossThreadCalls = _oldCrossThreadCheck
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _oldAppData)
        If Directory.Exists(_appData) Then Directory.Delete(_appData, True)
    End Sub
End Class
