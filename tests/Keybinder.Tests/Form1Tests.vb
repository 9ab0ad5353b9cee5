Public Class Form1Tests
    ' A bind: CheckBoxN on, key ComboBoxN, text TextBoxN. The player presses its key in Form1; the
    ' test's "game" window takes the focus as Form1 sees the key and records what arrives.
    <Theory>
    <InlineData(True, "thallo{ENTER}")>
    <InlineData(False, "")>
    Public Sub A_bind_sends_chat_key_prefix_text_and_input_key_when_its_key_is_pressed(an As Boolean, expected As String)
        Using f As New Form1(), game As New Form()
            Dim chat As New TextBox(), sent As String = ""
            game.Controls.Add(chat)
            game.KeyPreview = True
            AddHandler game.KeyPress, Sub(s, e) sent &= If(e.KeyChar = vbCr, "{ENTER}", e.KeyChar)
            game.Show()
            f.Show()
            f.CheckBox1.Checked = an
            f.ComboBox1.Text = "F5"
            f.TextBox1.Text = "hallo"
            f.RadioButton1.Checked = True
            f.RadioButton4.Checked = True
            f.RadioButton7.Checked = True
            AddHandler f.KeyDown, Sub() chat.Focus()
            Ui.Activate(f)
            f.Button1.Focus()
            Ui.Press(f, &HFFC2)  ' XK_F5
            Ui.WaitFor(Function() sent.EndsWith("{ENTER}"), If(an, 3000, 500))
            Assert.Equal(expected, sent)
        End Using
    End Sub

    ' The settings fill the controls at start (a group with nothing saved gets its first choice);
    ' on close they go back to My.Settings, with the keys the chat-key groups pick, only while
    ' "speichern" is ticked; the next Form1 starts with them. (What {F6} sends can't be seen here:
    ' Mono's SendKeys types F-keys as letters, F6 as "u".)
    <Theory>
    <InlineData(True, 2, 5, 8, "{F6}|/|")>
    <InlineData(True, 3, 6, 9, "y|/me |~")>
    <InlineData(False, 3, 6, 9, "alt|alt|alt")>
    Public Sub Settings_are_loaded_at_start_and_saved_on_close_while_speichern_is_ticked(speichern As Boolean, öffnen As Integer, vor As Integer, eingabe As Integer, keys As String)
        Dim s As My.MySettings = My.MySettings.Default
        s.speichern = speichern
        s.textbox1 = "alt"
        s.combobox1 = "F3"
        s.öffnen = "alt" : s.vor = "alt" : s.eingabe = "alt"
        For i As Integer = 1 To 9
            s("radiobutton" & i) = (i = 5)
        Next
        Using f As New Form1()
            f.Show()
            Assert.Equal({speichern, True, True, True}, {f.speichern.Checked, f.RadioButton1.Checked, f.RadioButton5.Checked, f.RadioButton7.Checked})
            Assert.Equal("alt F3", f.TextBox1.Text & " " & f.ComboBox1.Text)
            f.TextBox1.Text = "neu"
            For Each n As Integer In {öffnen, vor, eingabe}
                CType(f.Controls.Find("RadioButton" & n, True)(0), RadioButton).Checked = True
            Next
            f.TextBoxöffnen.Text = "y"
            f.TextBoxvor.Text = "/me "
            f.TextBoxeingabe.Text = "~"
            f.Close()
            Assert.Equal(keys, s.öffnen & "|" & s.vor & "|" & s.eingabe)
        End Using
        Using f2 As New Form1()
            f2.Show()
            Assert.Equal(If(speichern, "neu", "alt"), f2.TextBox1.Text)
        End Using
    End Sub
End Class

''' <summary>Test helpers: message pump, the X root's active window (no window manager on Xvfb), keys from the X server.</summary>
Friend Module Ui
    Private Declare Function XOpenDisplay Lib "libX11.so.6" (name As IntPtr) As IntPtr
    Private Declare Function XDefaultRootWindow Lib "libX11.so.6" (display As IntPtr) As IntPtr
    Private Declare Function XInternAtom Lib "libX11.so.6" (display As IntPtr, name As String, onlyIfExists As Boolean) As IntPtr
    Private Declare Function XChangeProperty Lib "libX11.so.6" (display As IntPtr, w As IntPtr, prop As IntPtr, type As IntPtr, format As Integer, mode As Integer, ByRef data As IntPtr, count As Integer) As Integer
    Private Declare Function XSync Lib "libX11.so.6" (display As IntPtr, discard As Boolean) As Integer
    Private Declare Function XKeysymToKeycode Lib "libX11.so.6" (display As IntPtr, keysym As IntPtr) As Byte
    Private Declare Function XSendEvent Lib "libX11.so.6" (display As IntPtr, w As IntPtr, propagate As Boolean, mask As IntPtr, ByRef e As KeyEvent) As Integer
    Private ReadOnly Display As IntPtr = XOpenDisplay(IntPtr.Zero)

    ''' <summary>XKeyEvent in an XEvent's 192 bytes (x86_64).</summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Size:=192)>
    Private Structure KeyEvent
        Public Type As Integer, Serial As IntPtr, SendEvent As Integer, Display, Window, Root, Subwindow, Time As IntPtr
        Public X, Y, XRoot, YRoot, State, Keycode, SameScreen As Integer
    End Structure

    ''' <summary>Makes the form the active window (SendKeys under Mono sends to _NET_ACTIVE_WINDOW).</summary>
    Sub Activate(f As Form)
        Dim w As IntPtr = If(f Is Nothing, IntPtr.Zero, f.Handle)
        XChangeProperty(Display, XDefaultRootWindow(Display), XInternAtom(Display, "_NET_ACTIVE_WINDOW", False), New IntPtr(33), 32, 0, w, 1)
        XSync(Display, False)
        WaitFor(Function() False, 200)
    End Sub

    ''' <summary>Presses and releases a key (X keysym) in the form, as the X server would deliver it.</summary>
    Sub Press(f As Form, keysym As Integer)
        Dim e As New KeyEvent With {.Display = Display, .Window = f.Handle, .Root = XDefaultRootWindow(Display), .SameScreen = 1,
                                    .Keycode = XKeysymToKeycode(Display, New IntPtr(keysym))}
        For Each type As Integer In {2, 3}  ' KeyPress, KeyRelease
            e.Type = type
            XSendEvent(Display, f.Handle, True, New IntPtr(If(type = 2, 1, 2)), e)
        Next
        XSync(Display, False)
    End Sub

    ''' <summary>Pumps messages until the condition holds or the time is up.</summary>
    Sub WaitFor(condition As Func(Of Boolean), ms As Integer)
        Dim until As Date = Date.Now.AddMilliseconds(ms)
        Do
            Application.DoEvents()
            If condition() Then Return
            Threading.Thread.Sleep(10)
        Loop While Date.Now < until
    End Sub
End Module
