Namespace Keybinder
''' <summary>
''' Hauptfenster: Binds 1 bis 14 (CheckBoxN an, ComboBoxN Taste, TextBoxN Text) und die Tasten
''' für Chat öffnen, Vor dem Text und Senden. Alle Felder kommen aus My.Settings.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Control names are built from the index and found anywhere in the nested control tree. Each
    ''' setting name is the lowercase form of its control's name. FormClosing writes back the same
    ''' four ranges, so both lists must change together.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        For i As Integer = 0 To 24
            CType(Controls.Find("CheckBox" & i, True)(0), CheckBox).Checked = My.Settings("checkbox" & i)
        Next
        For i As Integer = 1 To 9
            CType(Controls.Find("RadioButton" & i, True)(0), RadioButton).Checked = My.Settings("radiobutton" & i)
        Next
        For i As Integer = 0 To 25
            Controls.Find("TextBox" & i, True)(0).Text = My.Settings("textbox" & i)
        Next
        For i As Integer = 1 To 14
            Controls.Find("ComboBox" & i, True)(0).Text = My.Settings("combobox" & i)
        Next
        TextBoxöffnen.Text = My.Settings.textboxöffnen
        TextBoxvor.Text = My.Settings.textboxvor
        TextBoxeingabe.Text = My.Settings.textboxeingabe
        speichern.Checked = My.Settings.speichern

        ' Beim ersten Start ist in keiner Gruppe etwas gewählt.
        If Not (RadioButton1.Checked Or RadioButton2.Checked Or RadioButton3.Checked) Then RadioButton1.Checked = True
        ' The groups are 1–3, 4–6 and 7–9, read by Öffnen_Taste, Vor_Text and Eingabe_Taste. A
        ' group is changed only when none of its three buttons is checked.
        If Not (RadioButton4.Checked Or RadioButton5.Checked Or RadioButton6.Checked) Then RadioButton4.Checked = True
        If Not (RadioButton7.Checked Or RadioButton8.Checked Or RadioButton9.Checked) Then RadioButton7.Checked = True
    End Sub

    ''' <summary>
    ''' Schreibt die Felder nach My.Settings, wenn "Einstellungen speichern" an ist;
    ''' My.Application speichert sie beim Beenden (SaveMySettingsOnExit).
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' This is written even when the box is unticked, so the next start shows it off while the
        ' other fields keep what the last ticked close saved.
        My.Settings.speichern = speichern.Checked
        If speichern.Checked Then
            For i As Integer = 0 To 24
                My.Settings("checkbox" & i) = CType(Controls.Find("CheckBox" & i, True)(0), CheckBox).Checked
            Next
            For i As Integer = 1 To 9
                My.Settings("radiobutton" & i) = CType(Controls.Find("RadioButton" & i, True)(0), RadioButton).Checked
            Next
            For i As Integer = 0 To 25
                My.Settings("textbox" & i) = Controls.Find("TextBox" & i, True)(0).Text
            Next
            For i As Integer = 1 To 14
                My.Settings("combobox" & i) = Controls.Find("ComboBox" & i, True)(0).Text
            Next
            My.Settings.textboxöffnen = TextBoxöffnen.Text
            My.Settings.textboxvor = TextBoxvor.Text
            My.Settings.textboxeingabe = TextBoxeingabe.Text
            ' These store the resolved strings rather than the chosen button. For example,
            ' RadioButton2 gives "{F6}", and a custom choice copies its text box.
            My.Settings.öffnen = Öffnen_Taste()
            My.Settings.vor = Vor_Text()
            My.Settings.eingabe = Eingabe_Taste()
        End If
    End Sub

    ''' <summary>
    ''' Ein Bind sendet, wenn seine Taste gedrückt wird und er an ist:
    ''' Chat öffnen, Vor dem Text, seinen Text, Senden (Sondertasten in { }).
    ''' </summary>
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Every bind whose key matches sends, in index order, so two binds on one key both fire.
        For i As Integer = 1 To 14
            Dim an As CheckBox = CType(Controls.Find("CheckBox" & i, True)(0), CheckBox)
            Dim taste As ComboBox = CType(Controls.Find("ComboBox" & i, True)(0), ComboBox)
            Dim inhalt As TextBox = CType(Controls.Find("TextBox" & i, True)(0), TextBox)
            ' The combo text must equal the Keys name of the pressed key, for example "F5" for
            ' Keys.F5.
            If an.Checked AndAlso taste.Text = e.KeyCode.ToString() Then
                ' With RadioButton1, 4 and 7 checked and the text "hallo", this sends "t" & "" &
                ' "hallo" & "{ENTER}" = "thallo{ENTER}". The bind text is not escaped, so brace
                ' codes or ~ in it act as keys.
                SendKeys.Send(Öffnen_Taste() & Vor_Text() & inhalt.Text & Eingabe_Taste())
                e.Handled = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each of these three functions returns a fixed string for the first two buttons of its group
    ''' and otherwise the matching text box verbatim, which SendKeys then parses.
    ''' </summary>
    Private Function Öffnen_Taste() As String
        If RadioButton1.Checked Then Return "t"
        If RadioButton2.Checked Then Return "{F6}"
        Return TextBoxöffnen.Text
    End Function

    Private Function Vor_Text() As String
        If RadioButton4.Checked Then Return ""
        If RadioButton5.Checked Then Return "/"
        Return TextBoxvor.Text
    End Function

    Private Function Eingabe_Taste() As String
        If RadioButton7.Checked Then Return "{ENTER}"
        If RadioButton8.Checked Then Return ""
        Return TextBoxeingabe.Text
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Sondertasten.Show()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        changelog.Show()
    End Sub
End Class
End Namespace
