' Shows a fixed-size dialog with its own drawn border and draggable header for choosing a proxy
' mode (none, HTTP or SOCKS 5) and entering host, port, user and password, and tests those
' settings with a download through sFTPServer. Load lays out every control from the margin Rahmen
' and the screen DPI, fills the fields from the shared Proxy* values, and only then clears
' einlesen; until that point the change and header mouse handlers return at once. After loading,
' each edit is normalized and written straight back to the shared values. The radio buttons set
' ProxyType and call check to enable or grey out the fields, and the test button reads the same
' shared values.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.Form
Imports System.Windows.Forms.Keys
Imports System.Windows.Forms.StatusBarPanel
Public Class Form_Proxy
    ''' <summary>
    ''' GetDeviceCaps index for horizontal pixels per logical inch.
    ''' </summary>
    Const LOGPIXELSX As Int32 = 88
    ''' <summary>
    ''' True while Load fills the controls, so the TextChanged and CheckedChanged handlers don't
    ''' write half-loaded values back and the header and close-button handlers ignore the mouse.
    ''' </summary>
    Private einlesen As Boolean = True
    Private TitleString As String = ""
    ''' <summary>
    ''' Margin in pixels used for the whole layout, for the separator line in OnPaint, and (halved,
    ''' to 5) for the gap between input rows.
    ''' </summary>
    Private Rahmen As Integer = 10
    ''' <summary>
    ''' Form location and screen-space mouse position captured at MouseDown; MouseMove offsets the
    ''' form by how far the mouse has moved since then.
    ''' </summary>
    Private nStartPos As System.Drawing.Point
    Private nDragPos As System.Drawing.Point
    ''' <summary>
    ''' Set only while the left button is held on the header, so MouseMove drags the form only
    ''' during a press.
    ''' </summary>
    Private nKopf As Boolean
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Long, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Long) As Long
    ''' <summary>
    ''' Returns the horizontal DPI of the form's device context, releasing the HDC and disposing the
    ''' Graphics before returning.
    ''' </summary>
    Public Function Aufloesung() As Int32
        On Error Resume Next
        Dim appgraphics As Graphics = Me.CreateGraphics
        Dim hdc As IntPtr = appgraphics.GetHdc
        Dim aufloesungx As Int32 = apiGetDeviceCaps(hdc, LOGPIXELSX)
        appgraphics.ReleaseHdc(hdc)
        appgraphics.Dispose()
        Return (aufloesungx)
    End Function
    ''' <summary>
    ''' Win32 GetDeviceCaps, called with LOGPIXELSX by Aufloesung.
    ''' </summary>
    Private Declare Function apiGetDeviceCaps Lib "gdi32.dll" _
    Alias "GetDeviceCaps" (ByVal hdc As IntPtr,
    ByVal iIndex As Int32) As Int32
    ''' <summary>
    ''' Draws a one-pixel black frame around the form, plus a horizontal separator above the button
    ''' strip.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        On Error Resume Next
        Dim drawPen As Pen = New Pen(Color.Black)
        e.Graphics.DrawLine(drawPen, 0, 0, Me.Width, 0)
        e.Graphics.DrawLine(drawPen, 0, Me.Height - 1, Me.Width, Me.Height - 1)
        e.Graphics.DrawLine(drawPen, 0, 0, 0, Me.Height)
        e.Graphics.DrawLine(drawPen, Me.Width - 1, 0, Me.Width - 1, Me.Height)
        ' The buttons sit at ClientHeight - button height - Rahmen, so this line lies one more
        ' Rahmen above them: with a client height of 300 and a 23 px button, buttons at 267 and
        ' the line at 257.
        e.Graphics.DrawLine(drawPen, 0, Me.ClientRectangle.Height - But_cancel.Height - 2 * Rahmen, Me.Width, Me.ClientRectangle.Height - But_cancel.Height - 2 * Rahmen)
        drawPen.Dispose()
    End Sub
    ''' <summary>
    ''' Setting equal minimum and maximum sizes on every invalidation pins the form at 480 x 300,
    ''' whatever size a resize attempt requested.
    ''' </summary>
    Private Sub Form_Proxy_Invalidated(sender As Object, e As InvalidateEventArgs) Handles Me.Invalidated
        On Error Resume Next
        MyBase.MaximumSize = New Size(480, 300)
        MyBase.MinimumSize = New Size(480, 300)
        Size = New Size(480, 300)
    End Sub
    Private Sub Form_Proxy_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        einlesen = True
        FormHeader.Text = "Proxy Server"
        Radio0.Text = "Kein Proxy / Systemeinstellungen verwenden"
        Radio1.Text = "HTTP Einstellungen verwenden"
        Radio2.Text = "SOCKS 5 Einstellungen verwenden"
        Host_L.Text = "Hostadresse"
        Port_L.Text = "Port"
        User_L.Text = "Benutzername"
        Password_L.Text = "Passwort"
        But_test.Text = "Testen"
        But_cancel.Text = "Schließen"
        ' Preset to 1 so that if the DPI call or the division raises an error, On Error Resume
        ' Next leaves the unscaled value and the font block is skipped.
        Schriftgroesse = 1
        Schriftgroesse = 96 / Aufloesung()
        BackColor = Color.White
        ' Parks But_Fokus far above the visible area, where it can still take focus without being
        ' seen.
        But_Fokus.Top = -1000
        ' Fonts are rescaled by 96 / DPI only when that ratio differs from 1, i.e. not at 96 DPI;
        ' with a fractional ratio such as 0.8 at 120 DPI, 9 * 0.8 rounds to size 7.
        If Schriftgroesse <> 1 Then
            Me.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            But_Fokus.Font = New Font("Microsoft Sans Serif", CInt(8 * Schriftgroesse))
            But_cancel.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            Radio0.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            Radio1.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            Radio2.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            Host.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            Host_L.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            Port.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            Port_L.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            User.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            User_L.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            Password.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            Password_L.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
        End If
        '-------------------------------------------------------------------------------------------
        FormClose.Top = 3
        FormClose.Left = Me.Width - 3 - FormClose.Width
        FormHeader.Top = 1
        FormHeader.Left = 1
        FormHeader.Width = Me.ClientRectangle.Width - 2
        ' Header height is the close button's height plus its 3 px top offset above and below, so
        ' a 20 px button gives a 26 px header with the button vertically centred.
        FormHeader.Height = FormClose.Top + FormClose.Height + FormClose.Top
        '-------------------------------------------------------------------------------------------
        Radio0.Left = Rahmen
        Radio0.Top = FormHeader.Height + Rahmen
        Radio1.Left = Rahmen
        Radio1.Top = Radio0.Top + Radio0.Height
        Radio2.Left = Rahmen
        Radio2.Top = Radio1.Top + Radio1.Height
        ' Each input row is a 100 px label indented 15 px past the radios, then a panel that holds
        ' the textbox at its own 0,0.
        Host_L.Left = Rahmen + 15
        Host_L.Top = Radio2.Top + Radio2.Height + Rahmen
        ' The panel is one pixel taller than the textbox it contains, so its BackColor (set in
        ' check) shows as a one-pixel line under the field.
        Host_L.Height = Host.Height + 1
        Host_L.Width = 100
        Host_P.Left = Host_L.Left + Host_L.Width + Rahmen
        Host_P.Top = Host_L.Top
        Host_P.Height = Host.Height + 1
        ' The panel stretches to Rahmen from the right edge: with a 480 px client width it starts
        ' at 25 + 100 + 10 = 135 and is 335 px wide.
        Host_P.Width = Me.ClientRectangle.Width - Host_P.Left - Rahmen
        Host.Width = Host_P.Width
        Host.Left = 0
        Host.Top = 0
        '-------------------------------------------------------------------------------------------
        Port_L.Left = Rahmen + 15
        Port_L.Top = Host_P.Top + Host_P.Height + CInt(Rahmen / 2)
        Port_L.Height = Port.Height + 1
        Port_L.Width = 100
        Port_P.Left = Port_L.Left + Port_L.Width + Rahmen
        Port_P.Top = Port_L.Top
        Port_P.Height = Port.Height + 1
        Port_P.Width = Me.ClientRectangle.Width - Port_P.Left - Rahmen
        Port.Width = Port_P.Width
        Port.Left = 0
        Port.Top = 0
        '-------------------------------------------------------------------------------------------
        User_L.Left = Rahmen + 15
        User_L.Top = Port_P.Top + Port_P.Height + CInt(Rahmen / 2)
        User_L.Height = User.Height + 1
        User_L.Width = 100
        User_P.Left = User_L.Left + User_L.Width + Rahmen
        User_P.Top = User_L.Top
        User_P.Height = User.Height + 1
        User_P.Width = Me.ClientRectangle.Width - User_P.Left - Rahmen
        User.Width = User_P.Width
        User.Left = 0
        User.Top = 0
        '-------------------------------------------------------------------------------------------
        Password_L.Left = Rahmen + 15
        Password_L.Top = User_P.Top + User_P.Height + CInt(Rahmen / 2)
        Password_L.Height = Password.Height + 1
        Password_L.Width = 100
        Password_P.Left = Password_L.Left + Password_L.Width + Rahmen
        Password_P.Top = Password_L.Top
        Password_P.Height = Password.Height + 1
        Password_P.Width = Me.ClientRectangle.Width - Password_P.Left - Rahmen
        ' The password box is shortened by its own height to leave room for PWDview, a square of
        ' that height at the right end of the same panel.
        Password.Width = Password_P.Width - Password.Height
        Password.Left = 0
        Password.Top = 0
        PWDview.Top = 0
        PWDview.Left = Password_P.Width - Password.Height
        PWDview.Width = Password.Height
        PWDview.Height = Password.Height
        '-------------------------------------------------------------------------------------------
        But_cancel.Top = Me.ClientRectangle.Height - But_cancel.Height - Rahmen
        But_cancel.Left = Me.ClientRectangle.Width - But_cancel.Width - Rahmen
        But_test.Top = But_cancel.Top
        But_test.Left = Rahmen
        '-------------------------------------------------------------------------------------------
        Host.Text = ProxyHost
        Port.Text = ProxyPort
        User.Text = ProxyUser
        Password.Text = ProxyPassword
        '-------------------------------------------------------------------------------------------
        If ProxyType = 1 Then
            Radio1.Checked = True
        ElseIf ProxyType = 2 Then
            Radio2.Checked = True
        Else
            Radio0.Checked = True
        End If
        ' Called explicitly because Radio_CheckedChanged returns early while einlesen is set, so
        ' the fields' enabled state would otherwise not match the loaded ProxyType.
        check()
        einlesen = False
    End Sub
    ''' <summary>
    ''' Starts a drag: remembers where the form was and where on screen the press happened.
    ''' </summary>
    Private Sub FormHeader_MouseDown(sender As Object, e As MouseEventArgs) Handles FormHeader.MouseDown
        On Error Resume Next
        If einlesen Then
            Return
        End If
        If (e.Button = System.Windows.Forms.MouseButtons.Left) Then
            nKopf = True
            nStartPos = MyBase.Location
            nDragPos = Me.PointToScreen(New System.Drawing.Point(e.X, e.Y))
        End If
    End Sub
    Private Sub FormHeader_MouseMove(sender As Object, e As MouseEventArgs) Handles FormHeader.MouseMove
        On Error Resume Next
        If einlesen Then
            Return
        End If
        If nKopf = False Then
            Return
        End If
        Dim nMausPos As System.Drawing.Point = Me.PointToScreen(New System.Drawing.Point(e.X, e.Y))
        ' New location = start location + mouse movement: a form at (100,100) pressed at screen
        ' (150,110) and moved to (170,130) goes to (120,120).
        MyBase.Location = New System.Drawing.Point((nStartPos.X + nMausPos.X - nDragPos.X), (nStartPos.Y + nMausPos.Y - nDragPos.Y))
        ' The form is made semi-transparent while dragged; MouseUp restores full opacity.
        If MyBase.Opacity <> 0.75 Then
            MyBase.Opacity = 0.75
        End If
    End Sub
    Private Sub FormHeader_MouseUp(sender As Object, e As MouseEventArgs) Handles FormHeader.MouseUp
        On Error Resume Next
        If einlesen Then
            Return
        End If
        If MyBase.Opacity <> 1.0 Then
            MyBase.Opacity = 1.0
        End If
        If nKopf Then
            nKopf = False
        End If
    End Sub
    Private Sub FormClose_MouseEnter(sender As Object, e As EventArgs) Handles FormClose.MouseEnter
        On Error Resume Next
        If einlesen Then
            Return
        End If
        ' The close control's ErrorImage and InitialImage serve as its hover and normal pictures.
        FormClose.Image = FormClose.ErrorImage
    End Sub
    Private Sub FormClose_MouseLeave(sender As Object, e As EventArgs) Handles FormClose.MouseLeave
        On Error Resume Next
        If einlesen Then
            Return
        End If
        FormClose.Image = FormClose.InitialImage
    End Sub
    Public Sub FormClose_Click(sender As Object, e As EventArgs) Handles FormClose.Click
        On Error Resume Next
        ' Focus is first moved to the off-screen But_Fokus, then the form closes.
        But_Fokus.Focus()
        Me.Close()
    End Sub
    Private Sub ALLE_KeyPress(ByVal sender As System.Object,
         ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Host.KeyPress, User.KeyPress, Password.KeyPress
        On Error Resume Next
        ' Host and User are Multiline, so without this Enter would insert a line break there.
        Select Case Asc(e.KeyChar)
            ' Keys.Enter has the value 13, the code of the carriage-return character that Enter
            ' produces.
            Case Keys.Enter 'CR
                e.Handled = True
        End Select
    End Sub
    Private Sub Port_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Port.KeyPress
        On Error Resume Next
        Select Case Asc(e.KeyChar)
            ' Keys.D0 to Keys.D9 (48 to 57) equal the character codes of '0' to '9', and Keys.Back
            ' (8) is the backspace character, so only digits and backspace reach the box;
            ' everything else is swallowed.
            Case Keys.D0 To Keys.D9, Keys.Back 'Zahlen Rücktaste
            Case Else
                e.Handled = True
        End Select
    End Sub
    Private Sub Port_TextChanged(sender As Object, e As EventArgs) Handles Port.TextChanged
        On Error Resume Next
        If einlesen Then
            Return
        End If
        ' Stores the port as typed with all CR, LF and tab characters removed anywhere in the text
        ' and the ends trimmed, e.g. " 80\t80 " becomes "8080"; this runs on every keystroke, so
        ' the shared value always tracks the box.
        ProxyPort = Port.Text.Trim
        ProxyPort = Replace(ProxyPort, vbCrLf, "", 1, -1, CompareMethod.Text)
        ProxyPort = Replace(ProxyPort, vbLf, "", 1, -1, CompareMethod.Text)
        ProxyPort = Replace(ProxyPort, vbCr, "", 1, -1, CompareMethod.Text)
        ProxyPort = Replace(ProxyPort, vbLf, "", 1, -1, CompareMethod.Text)
        ProxyPort = Replace(ProxyPort, vbTab, "", 1, -1, CompareMethod.Text)
        ProxyPort = ProxyPort.Trim
        If IsNothing(ProxyPort) Then
            ProxyPort = ""
        End If
    End Sub
    Private Sub Host_TextChanged(sender As Object, e As EventArgs) Handles Host.TextChanged
        On Error Resume Next
        If einlesen Then
            Return
        End If
        ' Same normalization as the port, applied to the host.
        ProxyHost = Host.Text.Trim
        ProxyHost = Replace(ProxyHost, vbCrLf, "", 1, -1, CompareMethod.Text)
        ProxyHost = Replace(ProxyHost, vbLf, "", 1, -1, CompareMethod.Text)
        ProxyHost = Replace(ProxyHost, vbCr, "", 1, -1, CompareMethod.Text)
        ProxyHost = Replace(ProxyHost, vbLf, "", 1, -1, CompareMethod.Text)
        ProxyHost = Replace(ProxyHost, vbTab, "", 1, -1, CompareMethod.Text)
        ProxyHost = ProxyHost.Trim
        If IsNothing(ProxyHost) Then
            ProxyHost = ""
        End If
    End Sub
    Private Sub User_TextChanged(sender As Object, e As EventArgs) Handles User.TextChanged
        On Error Resume Next
        If einlesen Then
            Return
        End If
        ' Same normalization, applied to the user name.
        ProxyUser = User.Text.Trim
        ProxyUser = Replace(ProxyUser, vbCrLf, "", 1, -1, CompareMethod.Text)
        ProxyUser = Replace(ProxyUser, vbLf, "", 1, -1, CompareMethod.Text)
        ProxyUser = Replace(ProxyUser, vbCr, "", 1, -1, CompareMethod.Text)
        ProxyUser = Replace(ProxyUser, vbLf, "", 1, -1, CompareMethod.Text)
        ProxyUser = Replace(ProxyUser, vbTab, "", 1, -1, CompareMethod.Text)
        ProxyUser = ProxyUser.Trim
        If IsNothing(ProxyUser) Then
            ProxyUser = ""
        End If
    End Sub
    Private Sub Password_TextChanged(sender As Object, e As EventArgs) Handles Password.TextChanged
        On Error Resume Next
        If einlesen Then
            Return
        End If
        ' Same normalization, applied to the password, so leading or trailing spaces cannot be
        ' part of a stored password.
        ProxyPassword = Password.Text.Trim
        ProxyPassword = Replace(ProxyPassword, vbCrLf, "", 1, -1, CompareMethod.Text)
        ProxyPassword = Replace(ProxyPassword, vbLf, "", 1, -1, CompareMethod.Text)
        ProxyPassword = Replace(ProxyPassword, vbCr, "", 1, -1, CompareMethod.Text)
        ProxyPassword = Replace(ProxyPassword, vbLf, "", 1, -1, CompareMethod.Text)
        ProxyPassword = Replace(ProxyPassword, vbTab, "", 1, -1, CompareMethod.Text)
        ProxyPassword = ProxyPassword.Trim
        If IsNothing(ProxyPassword) Then
            ProxyPassword = ""
        End If
    End Sub
    Private Sub PWDview_MouseEnter(sender As Object, e As EventArgs) Handles PWDview.MouseEnter
        On Error Resume Next
        ' Hovering the eye icon sets PasswordChar to ChrW(0), which shows the password as plain
        ' text; leaving the icon masks it again with '*'.
        If Password.PasswordChar = ChrW(0) Then
            Return
        End If
        Password.PasswordChar = ChrW(0)
        Password.Refresh()
    End Sub
    Private Sub PWDview_MouseHover(sender As Object, e As EventArgs) Handles PWDview.MouseHover
        On Error Resume Next
        If Password.PasswordChar = ChrW(0) Then
            Return
        End If
        Password.PasswordChar = ChrW(0)
        Password.Refresh()
    End Sub
    Private Sub PWDview_MouseLeave(sender As Object, e As EventArgs) Handles PWDview.MouseLeave
        On Error Resume Next
        If Password.PasswordChar = "*"c Then
            Return
        End If
        Password.PasswordChar = "*"c
        Password.Refresh()
    End Sub
    Private Sub Form_Proxy_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        On Error Resume Next
        ' Moving over the form's own surface sets the mask back to whatever But_Fokus.PasswordChar
        ' holds.
        If Password.PasswordChar = But_Fokus.PasswordChar Then
            Return
        End If
        Password.PasswordChar = But_Fokus.PasswordChar
        Password.Refresh()
    End Sub
    ''' <summary>
    ''' Also runs for the radio losing its check; because ProxyType is taken from the current states
    ''' rather than from sender, the last call leaves the right value.
    ''' </summary>
    Private Sub Radio_CheckedChanged(sender As Object, e As EventArgs) Handles Radio0.CheckedChanged, Radio1.CheckedChanged, Radio2.CheckedChanged
        On Error Resume Next
        If einlesen Then
            Return
        End If
        If Radio1.Checked Then
            ProxyType = 1
        ElseIf Radio2.Checked Then
            ProxyType = 2
        Else
            ProxyType = 0
        End If
        check()
    End Sub
    Private Sub But_cancel_Click(sender As Object, e As EventArgs) Handles But_cancel.Click
        On Error Resume Next
        But_Fokus.Focus()
        Me.Close()
    End Sub
    Public Sub check()
        On Error Resume Next
        ' The defaults are the disabled look (read-only, dark gray text and underline, no eye
        ' icon); either proxy radio switches to editable, black text and a silver underline.
        Dim nurLesen As Boolean = True
        Dim farben As Color = Color.White
        Dim schrift As Color = Color.DarkGray
        Dim panel As Color = Color.DarkGray
        If Radio1.Checked Then
            nurLesen = False
            schrift = Color.Black
            panel = Color.Silver
            PWDview.BackgroundImage = My.Resources.Res_Icons.PWDview
        ElseIf Radio2.Checked Then
            nurLesen = False
            schrift = Color.Black
            panel = Color.Silver
            PWDview.BackgroundImage = My.Resources.Res_Icons.PWDview
        Else
            PWDview.BackgroundImage = Nothing
        End If
        Host.ReadOnly = nurLesen
        ' BackColor is set to white explicitly so read-only boxes keep a white background instead
        ' of the grey a read-only TextBox otherwise shows.
        Host.BackColor = farben
        Host.ForeColor = schrift
        Host_P.BackColor = panel
        Host_L.ForeColor = schrift
        Port.ReadOnly = nurLesen
        Port.BackColor = farben
        Port.ForeColor = schrift
        Port_P.BackColor = panel
        Port_L.ForeColor = schrift
        User.ReadOnly = nurLesen
        User.BackColor = farben
        User.ForeColor = schrift
        User_P.BackColor = panel
        User_L.ForeColor = schrift
        Password.ReadOnly = nurLesen
        Password.BackColor = farben
        Password.ForeColor = schrift
        Password_P.BackColor = panel
        Password_L.ForeColor = schrift
    End Sub
    Private Sub But_test_Click(sender As Object, e As EventArgs) Handles But_test.Click
        On Error Resume Next
        But_Fokus.Focus()
        ' The wait cursor plus DoEvents lets the cursor change paint before the blocking sFTP
        ' calls below.
        Application.UseWaitCursor = True
        Cursor = Cursors.WaitCursor
        Application.DoEvents()
        ' Success is judged afterwards only by whether test.ini exists, so a file left over from
        ' an earlier run is removed first; otherwise a stale copy would report success.
        If IO.File.Exists(PfadTmp & "\test.ini") Then
            IO.File.Delete(PfadTmp & "\test.ini")
        End If
        Dim erfolg As Boolean = False
        Dim FTPuri As String = PfadTmp & "\FTPlog.txt"
        ' Each step runs only if the previous one returned True: unlock, connect with the current
        ' proxy settings, then download web.ini into test.ini, with every call logging to
        ' FTPlog.txt.
        erfolg = sFTPServer.sFTPunlock(FTPuri)
        If erfolg = True Then
            erfolg = sFTPServer.sFTPconnect(sFTPhost, sFTPport, sFTPuser, sFTPpwd, ProxyType, ProxyHost, ProxyPort, ProxyUser, ProxyPassword, FTPuri)
        End If
        If erfolg = True Then
            erfolg = sFTPServer.sFTPdownload(sFTPdir() & "web.ini", PfadTmp & "\test.ini", Specialcolor, Nothing, Nothing, Nothing, FTPuri)
        End If
        ' Disconnect runs whether or not the earlier steps succeeded; its result goes only to
        ' debug output.
        Debug.Print(sFTPServer.sFTPdisconnect(FTPuri).ToString)
        Me.Cursor = DefaultCursor
        Application.UseWaitCursor = False
        Application.DoEvents()
        ' The downloaded copy is deleted straight away, because it only serves as proof that the
        ' connection works.
        If IO.File.Exists(PfadTmp & "\test.ini") Then
            IO.File.Delete(PfadTmp & "\test.ini")
            MsgBox("Verbindungstest erfolgreich!", vbMsgBoxSetForeground Or vbInformation, "Information")
        Else
            If IO.File.Exists(FTPuri) Then
                If MsgBox("Verbindungstest fehlgeschlagen!" & vbCrLf & "Protokoll anzeigen", vbMsgBoxSetForeground Or MsgBoxStyle.Question Or vbYesNo, "Frage") = vbYes Then
                    ' Opens the log with whatever program the system associates with .txt files.
                    Process.Start(FTPuri)
                End If
            Else
                MsgBox("Verbindungstest fehlgeschlagen!", vbMsgBoxSetForeground Or vbInformation, "Information")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns sFTPfolder with exactly one trailing slash added when it lacks one, e.g. "data"
    ''' becomes "data/" and "data/" stays unchanged, so "web.ini" can be appended directly.
    ''' </summary>
    Private Function sFTPdir() As String
        On Error Resume Next
        Dim NewName As String = sFTPfolder
        If NewName.EndsWith("/") Then
        Else
            NewName = NewName & "/"
        End If
        Return NewName
    End Function
End Class
