' Runs a step-by-step setup wizard form. On first show it restores license and proxy values from
' the INI settings, waits until the host program is closed, and warns about a checked-out
' workstation and locked projects before the form appears. The Back and Next buttons change the
' shared TabNr and call Tabschaltung, which shows the panel for that step and sets the button
' states. Sperren sets or clears the shared einlesen flag, and several handlers check that flag to
' ignore input while long work runs. Helper functions split and rebuild paths, create folders,
' register project folders with an external project tool, and parse numbers written with dots.
Imports System.IO
Imports System.Text
Partial Public Class Form_Wizard
    Inherits System.Windows.Forms.Form

    Private Sub Form_Wizard_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Because of On Error Resume Next, a failing step is skipped and the next line runs. This
        ' covers a non-numeric lock name in CLng or an unreadable XML file, so the form still
        ' becomes visible at the end.
        On Error Resume Next
        ' The form stays hidden during the checks, so at first only message boxes appear. It is
        ' shown inside a loop or branch only when a prompt needs it, and again at the end.
        Visible = False
        a3_SN.Text = iniWindows.WertLesen("Settings", "LicenseID", "", 1024)
        a3_FC.Text = iniWindows.WertLesen("Settings", "LicenseCode", "", 1024)
        Dim ts As String = ""
        ts = iniWindows.WertLesen("Settings", "ProxyType", "", 1024)
        ' IsNumeric guards CInt, so a blank or non-numeric stored value leaves ProxyType as it
        ' was.
        If IsNumeric(ts) Then ProxyType = CInt(ts)
        ProxyHost = iniWindows.WertLesen("Settings", "ProxyHost", "", 1024)
        ts = iniWindows.WertLesen("Settings", "ProxyPort", "", 1024)
        ' The port is kept as a string but passed through CInt first, so a stored "0080" becomes
        ' "80".
        If IsNumeric(ts) Then ProxyPort = CInt(ts).ToString
        ProxyUser = iniWindows.WertLesen("Settings", "ProxyUser", "", 1024)
        ProxyPassword = iniWindows.WertLesen("Settings", "ProxyPassword", "", 1024)
        'Prüfen ob allplan läuft
        einlesen = False
        ' The executable name is built from ProgrammVersion. While that process runs, the user is
        ' asked again and again: No ends the whole application through End, and Yes waits and
        ' checks again.
        While _AppRunning.IsAppRunning("Allplan_" & ProgrammVersion & ".exe", False, _AppRunning.eActionState.DoNothing, Allpl_Handle)
            Visible = True
            If MsgBox(
                    "Allplan " & ProgrammVersion & " ist gestartet!" & vbNewLine &
                    "Bitte beenden Sie Allplan " & ProgrammVersion & "!" & vbNewLine & vbNewLine &
                    "Erneut prüfen?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.MsgBoxSetForeground, ProgrammName) = MsgBoxResult.No Then
                End
            End If
            ' Pause before the next check so the user has time to close the program.
            ZeitWarten(1.59)
        End While
        ' This only warns: No ends the application, and Yes continues with the lock scan.
        If Allpl_WorkgroupCheckedOut = True Then
            If MsgBox(
                    "Ihr Rechner wurde aus dem Allplan Netzwerk ausgecheckt!" & vbNewLine &
                    "Wir empfehlen diesen zur Installation wieder einzuchecken." & vbNewLine & vbNewLine &
                    "Fortfahren?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.MsgBoxSetForeground, ProgrammName) = MsgBoxResult.No Then
                End
            End If
        End If
        ' Locked projects are looked for only when the project data XML exists in
        ' Allpl_PathPrjDat.
        If IO.File.Exists(Allpl_PathPrjDat & "\Project.Dat.xml") Then
            Dim PrjText As String = ""
            Dim lock As New List(Of String)
            ' The code tries to delete each top-level .lck file. A file that still exists after
            ' the delete attempt is counted as an active lock, and stale locks disappear.
            For Each arglock As String In My.Computer.FileSystem.GetFiles _
                    (Allpl_PathPrjDat, FileIO.SearchOption.SearchTopLevelOnly, "*.lck")
                IO.File.Delete(arglock)
                If IO.File.Exists(arglock) = True Then
                    ' The project number comes from the lock file name. For example, "n0042.lck"
                    ' becomes "n0042", then "0042", then CLng turns it into "42". A non-numeric
                    ' name makes CLng fail, and the error is skipped, so the unconverted text is
                    ' added instead.
                    PrjText = Path.GetFileNameWithoutExtension(arglock).Trim
                    If Strings.Left(PrjText, 1).ToLower = "n".ToLower Then PrjText = Strings.Right(PrjText, PrjText.Length - 1)
                    PrjText = CLng(PrjText).ToString
                    lock.Add(Path.GetFileNameWithoutExtension(PrjText))
                End If
            Next
            If lock.Count > 0 Then
                Visible = True
                ' PrjText is reused for the message list and starts with a line break, so the
                ' names appear below the heading line.
                PrjText = vbCrLf
                Dim PrjDataXML As New System.Xml.XmlDocument With {.PreserveWhitespace = False}
                PrjDataXML.Load(Allpl_PathPrjDat & "\Project.Dat.xml")
                ' Each child of the AllplanProjectData root node is one project entry, and its
                ' Number and Name inner texts are read.
                Dim PrjDataXML_root As System.Xml.XmlNode = _XML.XML_getNode(PrjDataXML, "AllplanProjectData")
                For Each arglock As String In lock
                    For Each PrjDataXML_AllplanProjectData As System.Xml.XmlNode In PrjDataXML_root
                        ' Plain string equality is used, so the normalized lock number must match
                        ' the Number text exactly. For example, "42" does not match "0042".
                        If _XML.XML_getValueString(PrjDataXML_AllplanProjectData, "Number", _XML.XML_Attribut.InnerText, "") = arglock Then
                            PrjText = PrjText & "- " & _XML.XML_getValueString(PrjDataXML_AllplanProjectData, "Name", _XML.XML_Attribut.InnerText, "") & vbCrLf
                            ' The search stops at the first matching project for this lock. A lock
                            ' with no matching entry adds no line to the message.
                            Exit For
                        End If
                    Next
                Next
                ' The message lists the names of the locked projects. No ends the application.
                If MsgBox(
                        "Folgende Projekte sind in Allplan " & ProgrammVersion & " in Bearbeitung:" & PrjText & vbNewLine & vbNewLine &
                        "Wir empfehlen alle Allplan " & ProgrammVersion & " Versionen zu beenden." & vbNewLine &
                        "Fortfahren?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.MsgBoxSetForeground, ProgrammName) = MsgBoxResult.No Then
                    End
                End If
            End If
        End If
        ' The form is reached and shown only after every check has passed or the user has chosen
        ' to continue.
        Visible = True
    End Sub

    ''' <summary>
    ''' Starts a window drag from the header: it stores the form location and the mouse point in
    ''' screen coordinates, and nKopf marks that a drag is in progress.
    ''' </summary>
    Private Sub FormHeader_MouseDown(sender As Object, e As MouseEventArgs) Handles FormHeader.MouseDown
        On Error Resume Next
        If einlesen = True Then Exit Sub
        nKopf = True
        nStartPos = Me.Location
        nDragPos = Me.PointToScreen(New System.Drawing.Point(e.X, e.Y))
    End Sub

    Private Sub FormHeader_MouseMove(sender As Object, e As MouseEventArgs) Handles FormHeader.MouseMove
        On Error Resume Next
        If einlesen = True Then Exit Sub
        If Not nKopf = True Then Exit Sub
        Dim p As System.Drawing.Point = Me.PointToScreen(New System.Drawing.Point(e.X, e.Y))
        ' The new location is the start location plus the mouse movement since the press. For
        ' example, start (100,50), press at (300,60) and mouse now at (320,70) give (120,60).
        Me.Location = New System.Drawing.Point(nStartPos.X + p.X - nDragPos.X, nStartPos.Y + p.Y - nDragPos.Y)
        ' The form turns half transparent while it is dragged, and MouseUp sets it back to fully
        ' opaque.
        If Not Me.Opacity = 0.75 Then Me.Opacity = 0.75
    End Sub

    Private Sub FormHeader_MouseUp(sender As Object, e As MouseEventArgs) Handles FormHeader.MouseUp
        On Error Resume Next
        If einlesen = True Then Exit Sub
        ' Ending the drag restores full opacity and clears nKopf, so later mouse moves no longer
        ' move the form.
        If Me.Opacity = 1 Then
        Else
            Me.Opacity = 1
        End If
        If nKopf = True Then nKopf = False
    End Sub

    Private Sub FormClose_MouseEnter(sender As Object, e As EventArgs) Handles FormClose.MouseEnter
        On Error Resume Next
        If einlesen = True Then Exit Sub
        ' On hover the close picture shows its ErrorImage, and MouseLeave puts back its
        ' InitialImage.
        FormClose.Image = FormClose.ErrorImage
    End Sub

    Private Sub FormClose_MouseLeave(sender As Object, e As EventArgs) Handles FormClose.MouseLeave
        On Error Resume Next
        If einlesen = True Then Exit Sub
        FormClose.Image = FormClose.InitialImage
    End Sub

    Private Sub FormClose_Click(sender As Object, e As EventArgs) Handles FormClose.Click
        On Error Resume Next
        But_Fokus.Focus()
        Me.Dispose()
        Me.Close()
    End Sub

    Private Sub Adr1_Click(sender As Object, e As EventArgs) Handles Adr1.Click
        On Error Resume Next
        ' The diagnostic text file in PfadTmp is rebuilt from scratch on each click.
        If File.Exists(PfadTmp & "\Settings.txt") Then File.Delete(PfadTmp & "\Settings.txt")
        Dim txt As String = ""
        ' The padding lines up the values. A "%Name%:" label plus 30 minus the name length in
        ' spaces always comes to 33 characters, and the "Name:" lines further down use 32, which
        ' also comes to 33.
        txt = txt & "%ProgrammVersion%:" & New String(" "c, 30 - "ProgrammVersion".Length) & ReplaceStrings("%ProgrammVersion%", True, True) & vbCrLf &
            "%HerstellerName%:" & New String(" "c, 30 - "HerstellerName".Length) & ReplaceStrings("%HerstellerName%", True, True) & vbCrLf &
            "%ProduktName%:" & New String(" "c, 30 - "ProduktName".Length) & ReplaceStrings("%ProduktName%", True, True) & vbCrLf &
            "%ProduktKurz%:" & New String(" "c, 30 - "ProduktKurz".Length) & ReplaceStrings("%ProduktKurz%", True, True) & vbCrLf &
            "%ProgrammName%:" & New String(" "c, 30 - "ProgrammName".Length) & ReplaceStrings("%ProgrammName%", True, True) & vbCrLf &
            "%ProgrammKurz%:" & New String(" "c, 30 - "ProgrammKurz".Length) & ReplaceStrings("%ProgrammKurz%", True, True) & vbCrLf & vbCrLf
        txt = txt & "%ApplicationData%:" & New String(" "c, 30 - "ApplicationData".Length) & ReplaceStrings("%ApplicationData%", True, True) & vbCrLf &
            "%CommonDesktopDirectory%:" & New String(" "c, 30 - "CommonDesktopDirectory".Length) & ReplaceStrings("%CommonDesktopDirectory%", True, True) & vbCrLf &
            "%CommonDocuments%:" & New String(" "c, 30 - "CommonDocuments".Length) & ReplaceStrings("%CommonDocuments%", True, True) & vbCrLf &
            "%ProgramFiles%:" & New String(" "c, 30 - "ProgramFiles".Length) & ReplaceStrings("%ProgramFiles%", True, True) & vbCrLf &
            "%ProgramFilesX86%:" & New String(" "c, 30 - "ProgramFilesX86".Length) & ReplaceStrings("%ProgramFilesX86%", True, True) & vbCrLf &
            "%System%:" & New String(" "c, 30 - "System".Length) & ReplaceStrings("%System%", True, True) & vbCrLf &
            "%SystemX86%:" & New String(" "c, 30 - "SystemX86".Length) & ReplaceStrings("%SystemX86%", True, True) & vbCrLf &
            "%Windows%:" & New String(" "c, 30 - "Windows".Length) & ReplaceStrings("%Windows%", True, True) & vbCrLf & vbCrLf
        ' The Allpl_ values are written as they are, while the %...% placeholders are resolved
        ' through ReplaceStrings.
        txt = txt & "Allpl_Version:" & New String(" "c, 32 - "Allpl_Version".Length) & ProgrammVersion & vbCrLf &
            "Allpl_PathProgram:" & New String(" "c, 32 - "Allpl_PathProgram".Length) & Allpl_PathProgram & vbCrLf &
            "Allpl_PathProgramData:" & New String(" "c, 32 - "Allpl_PathProgramData".Length) & Allpl_PathProgramData & vbCrLf &
            "Allpl_PathNet:" & New String(" "c, 32 - "Allpl_PathNet".Length) & Allpl_PathNet & vbCrLf &
            "Allpl_PathData:" & New String(" "c, 32 - "Allpl_PathData".Length) & Allpl_PathData & vbCrLf &
            "Allpl_PathUser:" & New String(" "c, 32 - "Allpl_PathUser".Length) & Allpl_PathUser & vbCrLf &
            "Allpl_PathPrjDat:" & New String(" "c, 32 - "Allpl_PathPrjDat".Length) & Allpl_PathPrjDat & vbCrLf &
            "Allpl_64isBit:" & New String(" "c, 32 - "Allpl_64isBit".Length) & Allpl_64isBit & vbCrLf &
            "Allpl_Admin:" & New String(" "c, 32 - "Allpl_Admin".Length) & Allpl_Admin & vbCrLf &
            "Allpl_Workgroup:" & New String(" "c, 32 - "Allpl_Workgroup".Length) & Allpl_Workgroup & vbCrLf &
            "Allpl_WorkgroupCheckedOut:" & New String(" "c, 32 - "Allpl_WorkgroupCheckedOut".Length) & Allpl_WorkgroupCheckedOut & vbCrLf &
            "Allpl_NameMachine:" & New String(" "c, 32 - "Allpl_NameMachine".Length) & Allpl_NameMachine & vbCrLf &
            "Allpl_NameUser:" & New String(" "c, 32 - "Allpl_NameUser".Length) & Allpl_NameUser & vbCrLf &
            "%PRG%:" & New String(" "c, 30 - "PRG".Length) & ReplaceStrings("%PRG%", True, True) & vbCrLf &
            "%HOT%:" & New String(" "c, 30 - "HOT".Length) & ReplaceStrings("%HOT%", True, True) & vbCrLf &
            "%MENU%:" & New String(" "c, 30 - "MENU".Length) & ReplaceStrings("%MENU%", True, True) & vbCrLf &
            "%ETC%:" & New String(" "c, 30 - "ETC".Length) & ReplaceStrings("%ETC%", True, True) & vbCrLf &
            "%STD%:" & New String(" "c, 30 - "STD".Length) & ReplaceStrings("%STD%", True, True) & vbCrLf &
            "%PRJ%:" & New String(" "c, 30 - "PRJ".Length) & ReplaceStrings("%PRJ%", True, True) & vbCrLf & vbCrLf
        txt = txt & "%lgPRG%:" & New String(" "c, 30 - "lgPRG".Length) & ReplaceStrings("%lgPRG%", True, True) & vbCrLf &
            "%lgVORL%:" & New String(" "c, 30 - "lgVORL".Length) & ReplaceStrings("%lgVORL%", True, True) & vbCrLf &
            "%lgATTRIB%:" & New String(" "c, 30 - "lgATTRIB".Length) & ReplaceStrings("%lgATTRIB%", True, True) & vbCrLf &
            "%lgGAEB%:" & New String(" "c, 30 - "lgGAEB".Length) & ReplaceStrings("%lgGAEB%", True, True) & vbCrLf & vbCrLf
        ' Encoding.Unicode writes the file as UTF-16 with a byte order mark.
        File.WriteAllText(PfadTmp & "\Settings.txt", txt, Encoding.Unicode)
        ' Opening a file path this way starts the program associated with .txt files.
        Process.Start(PfadTmp & "\Settings.txt")
    End Sub

    Private Sub Adr11_Click(sender As Object, e As EventArgs) Handles Adr11.Click
        On Error Resume Next
        ' This opens the default mail client. If no handler is registered, the error is swallowed.
        Process.Start("mailto:mail@vendor.example")
    End Sub

    Private Sub Adr12_Click(sender As Object, e As EventArgs) Handles Adr12.Click
        On Error Resume Next
        Process.Start("https://www.vendor.example")
    End Sub

    Private Sub Adr31_Click(sender As Object, e As EventArgs) Handles Adr31.Click
        On Error Resume Next
        Process.Start("https://www.publisher.example")
    End Sub

    Private Sub But_cancel_Click(sender As Object, e As EventArgs) Handles But_cancel.Click
        On Error Resume Next
        But_Fokus.Focus()
        ' DoEvents processes pending messages, including the focus change, before the form is
        ' disposed.
        Application.DoEvents()
        Me.Dispose()
        Me.Close()
    End Sub

    Private Sub But_help_Click(sender As Object, e As EventArgs) Handles But_help.Click
        On Error Resume Next
        But_Fokus.Focus()
        Application.DoEvents()
        ' The help PDF is expected in PfadTmp. If the file or a PDF viewer is missing, the error
        ' is swallowed.
        Process.Start(PfadTmp & "\Help.pdf")
    End Sub

    Private Sub But_Proxy_Click(sender As Object, e As EventArgs) Handles But_Proxy.Click
        On Error Resume Next
        But_Fokus.Focus()
        Application.DoEvents()
        ' The proxy dialog edits the shared Proxy values. After it closes, the type, host, port
        ' and user are written back to the Settings section.
        Using Form_Proxy As New Form_Proxy
            Form_Proxy.ShowDialog(Me)
        End Using
        iniWindows.WertSchreiben("Settings", "ProxyType", ProxyType.ToString)
        iniWindows.WertSchreiben("Settings", "ProxyHost", ProxyHost)
        iniWindows.WertSchreiben("Settings", "ProxyPort", ProxyPort)
        iniWindows.WertSchreiben("Settings", "ProxyUser", ProxyUser)
    End Sub

    Private Sub But_back_Click(sender As Object, e As EventArgs) Handles But_back.Click
        On Error Resume Next
        But_Fokus.Focus()
        Application.DoEvents()
        If einlesen = True Then Exit Sub
        ' There is no lower bound here, but Tabschaltung disables Back on step 1, so the button
        ' cannot take TabNr below 1.
        TabNr -= 1
        Tabschaltung()

    End Sub

    Private Sub But_fore_Click(sender As Object, e As EventArgs) Handles But_fore.Click
        On Error Resume Next
        But_Fokus.Focus()
        Application.DoEvents()
        If einlesen = True Then Exit Sub
        ' Leaving step 2 needs LicCheck to return True; otherwise the wizard stays on the same
        ' step.
        If TabNr = 2 Then
            If Not LicCheck() Then Exit Sub
        End If
        TabNr += 1
        Tabschaltung()
    End Sub

    ''' <summary>
    ''' Sperren(True) sets einlesen, disables the navigation and link controls and shows the wait
    ''' cursor. Sperren(False) undoes this in reverse order. But_fore and But_Proxy are not touched
    ''' here. DoEvents repaints the controls and cursor before the caller continues.
    ''' </summary>
    Private Sub Sperren(ByVal nSperrenAnAus As Boolean)
        On Error Resume Next
        If nSperrenAnAus = True Then
            einlesen = True
            But_help.Enabled = False
            But_cancel.Enabled = False
            But_back.Enabled = False
            FormClose.Enabled = False
            Adr11.Enabled = False
            Adr12.Enabled = False
            Adr31.Enabled = False
            Cursor = Cursors.WaitCursor
            Application.DoEvents()
        Else
            Cursor = Cursors.Default
            Adr31.Enabled = True
            Adr12.Enabled = True
            Adr11.Enabled = True
            FormClose.Enabled = True
            But_back.Enabled = True
            But_cancel.Enabled = True
            But_help.Enabled = True
            einlesen = False
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Every panel is hidden and the buttons are reset first, then the branch for TabNr shows its
    ''' panel. Step 4 shows no panel here and calls Pakete instead. A TabNr outside 1 to 6 leaves
    ''' every panel hidden.
    ''' </summary>
    Private Sub Tabschaltung()
        On Error Resume Next
        a1_Pan.Visible = False
        a2_Pan.Visible = False
        a3_Pan.Visible = False
        a3_Pan.Visible = False
        a4_Pan.Visible = False
        a5_Pan.Visible = False
        a6_Pan.Visible = False
        But_cancel.Enabled = True
        But_back.Enabled = True
        But_fore.Enabled = True
        But_Proxy.Visible = False
        But_Fokus.Focus()
        If TabNr = 1 Then 'Beginn
            But_back.Enabled = False
            a1_Pan.Visible = True
        ElseIf TabNr = 2 Then  'Lizenzbedingung
            But_Proxy.Visible = True
            ' Next follows the a2_LicTrue checkbox, so the wizard cannot move on until it is
            ' checked.
            But_fore.Enabled = a2_LicTrue.Checked
            a2_Pan.Visible = True
        ElseIf TabNr = 3 Then  'Lizenz
            ' CheckLic runs before LicOK is read, and LicOK then decides whether Next is enabled.
            CheckLic()
            But_fore.Enabled = LicOK
            a3_Pan.Visible = True
        ElseIf TabNr = 4 Then  'Pakete
            But_fore.Enabled = False
            Pakete()
        ElseIf TabNr = 5 Then  'Download
            But_cancel.Text = "Abbruch"
            But_fore.Enabled = False
            ' The download step opens with the copy control visible and the stop control hidden.
            A5_Kopieren.Visible = True
            A5_Stoppen.Visible = False
            a5_Pan.Visible = True
        ElseIf TabNr = 6 Then  'Ende Installation
            But_fore.Enabled = False
            But_cancel.Text = "Ende"
            But_Fokus.Focus()
            a6_Pan.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Returns five strings. ts(0) is "ok" on success and otherwise stays Nothing, ts(1) is the
    ''' file name, ts(2) is the target folder, ts(3) is the relative path and ts(4) is the full
    ''' target path. For example, "C:\Src\Std\a.txt" with prefix "C:\Src" and root "D:\Dst\" gives
    ''' "a.txt", "D:\Dst\Std", "Std\a.txt" and "D:\Dst\Std\a.txt".
    ''' </summary>
    Public Function ReplacePath(ByVal nFile As String, ByVal nPfadVorne As String, ByVal nRootPfad As String, Optional ByRef createFolder As Boolean = False) As Array
        Dim ts As String()
        ReDim ts(4)
        Try
            ' Up to three trailing backslashes are removed from the root, so joining with "\" does
            ' not double them.
            If Strings.Right(nRootPfad, 1) = "\" Then nRootPfad = Strings.Left(nRootPfad, Len(nRootPfad) - 1)
            If Strings.Right(nRootPfad, 1) = "\" Then nRootPfad = Strings.Left(nRootPfad, Len(nRootPfad) - 1)
            If Strings.Right(nRootPfad, 1) = "\" Then nRootPfad = Strings.Left(nRootPfad, Len(nRootPfad) - 1)
            If Not nPfadVorne = "" Then
                If Not Strings.Right(nPfadVorne, 1) = "\" Then nPfadVorne = nPfadVorne & "\"
                ' The prefix is removed only when it matches, ignoring case. Otherwise every part
                ' of nFile is appended below the root.
                If LCase(Strings.Left(nFile, Len(nPfadVorne))) = LCase(nPfadVorne) Then nFile = Strings.Right(nFile, (Len(nFile) - Len(nPfadVorne)))
            End If
            Dim Teil As String() = Split(nFile, "\", , vbTextCompare)
            ts(1) = Teil(UBound(Teil))
            ts(2) = nRootPfad
            ts(3) = ""
            ts(4) = ""
            If UBound(Teil) > 0 Then
                For r As Integer = 0 To UBound(Teil) - 1
                    ts(2) = ts(2) & "\" & Teil(r)
                    If ts(3) = "" Then
                        ts(3) = Teil(r)
                    Else
                        ts(3) = ts(3) & "\" & Teil(r)
                    End If
                Next r
            End If
            If ts(3) = "" Then
                ts(3) = Teil(UBound(Teil))
            Else
                ts(3) = ts(3) & "\" & Teil(UBound(Teil))
            End If
            ' Folder creation first uses CreateDirectory and then falls back to creating one level
            ' at a time. If both fail, ts(0) stays unset.
            If createFolder = True Then
                If DirCreate(ts(2), True) = True Then
                    ts(0) = "ok"
                Else
                    If DirCreate(ts(2), False) = True Then ts(0) = "ok"
                End If
            Else
                ts(0) = "ok"
            End If
        Catch ex As Exception
        End Try
        ' This runs after the Try, so ts(4) is built even when an exception left ts(0) unset.
        ' Callers should test ts(0) for "ok".
        ts(4) = ts(2) & "\" & ts(1)
        Return ts
    End Function

    ''' <summary>
    ''' Returns True only if the folder exists when the call ends. Any exception leaves the result
    ''' False.
    ''' </summary>
    Public Function DirCreate(ByVal nFolder As String, Optional ByVal NewMethod As Boolean = True) As Boolean
        Dim tsFolder As String = nFolder
        DirCreate = False
        Try
            If Strings.Right(tsFolder, 1) = "\" Then tsFolder = Strings.Left(tsFolder, Len(tsFolder) - 1)
            If Strings.Right(tsFolder, 1) = "\" Then tsFolder = Strings.Left(tsFolder, Len(tsFolder) - 1)
            If Strings.Right(tsFolder, 1) = "\" Then tsFolder = Strings.Left(tsFolder, Len(tsFolder) - 1)
            If Directory.Exists(tsFolder) Then
                DirCreate = True
            Else
                If NewMethod = True Then
                    Directory.CreateDirectory(tsFolder)
                Else
                    ' The loop starts at character 4 to skip the drive root. For "C:\A\B", the
                    ' backslash at position 5 creates "C:\A", and the last position creates
                    ' "C:\A\B".
                    For r2 As Integer = 4 To Len(tsFolder)
                        If Mid(tsFolder, r2, 1) = "\" Then
                            If Not Directory.Exists(Strings.Left(tsFolder, r2 - 1)) Then Directory.CreateDirectory(Strings.Left(tsFolder, r2 - 1))
                        ElseIf r2 = Len(tsFolder) Then
                            If Not Directory.Exists(tsFolder) Then Directory.CreateDirectory(tsFolder)
                        End If
                    Next r2
                End If
                If Directory.Exists(tsFolder) Then DirCreate = True
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Acts only when nOrdner is "prj", ignoring case. In that case nTeile(1) is the project folder
    ''' name, and any ".prj" ending is removed. AllplanProjekte is a list of handled names separated
    ''' by CRLF, so each project is checked at most once per list.
    ''' </summary>
    Private Sub AllplanCheck(ByVal nOrdner As String, ByVal nTeile() As String, ByRef AllplanProjekte As String)
        Try
            If nOrdner.ToLower & "\" = "prj\".ToLower Then
                If Not UBound(nTeile) < 1 Then
                    Dim PrjName As String = nTeile(1).Trim
                    If Strings.Right(PrjName, 4).ToLower = ".prj".ToLower Then PrjName = Strings.Left(PrjName, PrjName.Length - 4)
                    ' The list and the name are wrapped in CRLF so only whole lines match: "Alp"
                    ' will not match a line "Alpha". The comparison ignores case.
                    If InStr(vbCrLf & vbCrLf & AllplanProjekte & vbCrLf & vbCrLf, vbCrLf & PrjName & vbCrLf, vbTextCompare) > 0 Then Exit Sub
                    If File.Exists(PfadTmp & "\Prj.txt") Then File.Delete(PfadTmp & "\Prj.txt")
                    Dim startInfo = New ProcessStartInfo()
                    startInfo.FileName = Allpl_PathProgram & "\Prg\prjtool.exe"
                    ' Quotes are removed from the name so that it can be wrapped in quotes as a
                    ' single argument.
                    startInfo.Arguments = """" & PrjName.Replace("""", "") & """" & " -getpath " & """" & PfadTmp & "\Prj.txt" & """"
                    startInfo.WindowStyle = ProcessWindowStyle.Hidden
                    Dim prjProcess As Process = Process.Start(startInfo)
                    ' Waiting for the tool to exit makes sure Prj.txt is fully written before it
                    ' is read.
                    prjProcess.WaitForExit()
                    Dim PrjZeilen As String() = Split(File.ReadAllText(PfadTmp & "\Prj.txt", System.Text.Encoding.Default), vbCrLf, , vbTextCompare)
                    ' An empty first line from -getpath means the tool knows no such project, so
                    ' the project is created with -create under the machine name.
                    If PrjZeilen(0).Trim = "" Then
                        Debug.Print("Alplan-Prj NEW: " & """" & PrjName & """" & " -create " & Allpl_NameMachine & " -name")
                        startInfo = New ProcessStartInfo()
                        startInfo.FileName = Allpl_PathProgram & "\Prg\prjtool.exe"
                        startInfo.Arguments = """" & PrjName.Replace("""", "") & """" & " -create " & Allpl_NameMachine & " -name"
                        startInfo.WindowStyle = ProcessWindowStyle.Hidden
                        prjProcess = Process.Start(startInfo)
                        prjProcess.WaitForExit()
                    Else
                        Debug.Print("Alplan-Prj EXIST: " & PrjName)
                    End If
                    ' The name is added whether the project was found or created. If an exception
                    ' happens earlier, the name is not added, so it is tried again on a later
                    ' call.
                    AllplanProjekte = AllplanProjekte & PrjName & vbCrLf
                End If
            End If
        Catch ex As Exception
            Debug.Print("Fehler: Allplan PrjTool")
        End Try
    End Sub

    ''' <summary>
    ''' The first dot is kept as the decimal point and later dots are removed. For example,
    ''' "1.234.5" becomes "1.2345". The dot is then replaced by DezimalTrennZeichen before CDbl.
    ''' Commas in the input are left untouched.
    ''' </summary>
    Private Function NumericToDouble(ByVal nValue As String) As Double
        NumericToDouble = 0.0
        Try
            ' Blank input becomes "0", so the result is 0.
            If nValue.Trim = "" Then nValue = "0"
            Dim Pos As Integer = InStr(nValue, ".", vbTextCompare)
            If Pos > 0 Then
                nValue = Strings.Left(nValue, Pos - 1) & Chr(0) & Strings.Right(nValue, nValue.Length - Pos)
                nValue = Replace(nValue, ".", "", 1, , vbTextCompare)
                nValue = Replace(nValue, Chr(0), ".", 1, , vbTextCompare)
            End If
            ' If CDbl cannot parse the text, the exception is caught and the function returns 0.0.
            If IsNumeric(CDbl(nValue.Replace(".", DezimalTrennZeichen))) Then NumericToDouble = CDbl(nValue.Replace(".", DezimalTrennZeichen))
        Catch ex As Exception
        End Try
    End Function
End Class
