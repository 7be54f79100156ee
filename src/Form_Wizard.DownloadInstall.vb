Imports System.IO
Imports System.Text

Partial Public Class Form_Wizard
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each package picture that PaketeEinlesen creates gets this handler. lic_of and pas_of
    ''' pictures stay as they are. akt_on switches to akt_of and any other tag to akt_on, and then
    ''' SummeBerechnen recomputes the total and the colours.
    ''' </summary>
    Private Sub a4_MouseClick(sender As Object, e As EventArgs)
        On Error Resume Next
        ' a4_Download.Tag is "cancel" only while a download runs, so the selection cannot change
        ' mid-download. einlesen blocks changes while loading.
        If a4_Download.Tag = "cancel" Then Exit Sub
        If einlesen Then Exit Sub

        Dim aktPic As PictureBox = sender

        If aktPic.Tag.ToString.ToLower = "lic_of".ToLower Then
        ElseIf aktPic.Tag.ToString.ToLower = "pas_of".ToLower Then
        ElseIf aktPic.Tag.ToString.ToLower = "akt_on".ToLower Then
            aktPic.Image = My.Resources.Res_Icons.akt_of
            aktPic.Tag = "akt_of"
            SummeBerechnen()
        Else
            aktPic.Image = My.Resources.Res_Icons.akt_on
            aktPic.Tag = "akt_on"
            SummeBerechnen()
        End If
    End Sub

#Region "Tab4"

    ''' <summary>
    ''' One button both starts and cancels. With Tag "go" (set by SummeBerechnen) it downloads every
    ''' marked package. A click that arrives while the Tag is "cancel" takes the Else branch and
    ''' sets But_Fokus.Tag, which the loop checks after each sFTPdownload returns.
    ''' </summary>
    Private Sub a4_Download_Click(sender As Object, e As EventArgs) Handles a4_Download.Click
        On Error Resume Next
        But_Fokus.Focus()
        Sperren(True)

        If a4_Download.Tag = "go" Then
            Dim Log As String = PfadTmp & "\FTPlog.txt"
            Dim ok As Boolean = False

            ' Connecting is tried only after the unlock succeeds. If either step fails, no
            ' download starts, but the disconnect below still runs.
            ok = sFTPServer.sFTPunlock("")
            If ok = True Then
                ok = False
                ok = sFTPServer.sFTPconnect(sFTPhost, sFTPport, sFTPuser, sFTPpwd, ProxyType, ProxyHost, ProxyPort, ProxyUser, ProxyPassword, Log)
            End If

            If ok = True Then
                ' While the button is in cancel mode, its Tag also makes a4_MouseClick ignore
                ' clicks.
                a4_Download.Text = "Download abbrechen"
                a4_Download.Tag = "cancel"

                A4_PBgesamt.Reset()
                ' a4_Summe.Tag holds the total bytes still to fetch, as set by SummeBerechnen, so
                ' the overall bar counts bytes across all files.
                A4_PBgesamt.maximumValue = CSng(a4_Summe.Tag)
                A4_PBgesamt.Tag = 0
                A4_PBgesamt.AddValue(0)
                ' The overall bar stays hidden until the first row bar exists, and is then sized
                ' to match it.
                A4_PBgesamt.Visible = False
                A4_PBgesamt.BringToFront()
                Application.DoEvents()

                ' The margin shrinks as Schriftgroesse grows. For example, 1.25 gives CInt(1.6) =
                ' 2 and 2 gives 1.
                If Not Schriftgroesse = 1 Then a4_PBrow.drawMarginRectangle = CInt(2 / Schriftgroesse)

                With a4_LV
                    For m = 0 To .Items.Count - 1
                        ' Only rows in Specialcolor are fetched. SummeBerechnen gives that colour
                        ' to selected packages whose archive is not yet in PfadTmp.
                        If .Items(m).SubItems(6).ForeColor = Specialcolor Then

                            .Items(m).EnsureVisible()

                            a4_PBrow.Reset()
                            ' The row bar's range is the archive size in bytes, kept in the size
                            ' column's Tag.
                            a4_PBrow.maximumValue = CSng(.Items(m).SubItems(6).Tag)
                            a4_PBrow.AddValue(0)

                            ' One bar control is reused for every row. It sits over column 6 of
                            ' row m and is removed after the download, whatever the outcome.
                            .AddEmbeddedControl(a4_PBrow, 6, m)
                            .Refresh()

                            a4_PBrow.AddValue(0)
                            a4_PBrow.Refresh()

                            If Not A4_PBgesamt.Visible Then
                                A4_PBgesamt.Height = a4_PBrow.Height
                                ' Centres the overall bar vertically on the download button.
                                A4_PBgesamt.Top = a4_Download.Top + CInt((a4_Download.Height - A4_PBgesamt.Height) / 2)
                                A4_PBgesamt.Visible = True
                                A4_PBgesamt.BringToFront()
                                Application.DoEvents()
                            End If

                            ' The flag is reset before each file, so only a cancel during this
                            ' file stops the loop.
                            But_Fokus.Tag = "go"
                            ok = False

                            ' The remote path is sFTPdir (with its trailing slash) plus the
                            ' archive name from the row Tag, for example "web0307.zip". The local
                            ' copy gets the same name in PfadTmp.
                            ok = sFTPServer.sFTPdownload(sFTPdir() & .Items(m).Tag.ToString, PfadTmp & "\" & .Items(m).Tag.ToString, Specialcolor, a4_PBrow, A4_PBgesamt, But_Fokus, Log)

                            .RemoveEmbeddedControl(.GetEmbeddedControl(6, m))

                            ' A failed download is handled as a cancel, so no partial archive stays
                            ' behind to count as downloaded.
                            If But_Fokus.Tag = "cancel" OrElse Not ok Then
                                If File.Exists(PfadTmp & "\" & .Items(m).Tag.ToString) Then File.Delete(PfadTmp & "\" & .Items(m).Tag.ToString)
                                SummeBerechnen()
                                Sperren(False)
                                Exit For
                            Else
                                ' Green marks a finished row, the same colour SummeBerechnen gives
                                ' archives that already exist locally.
                                .Items(m).SubItems(6).ForeColor = Color.Green
                                .Refresh()
                            End If
                        End If
                    Next
                End With
            End If
            ' Also runs when unlocking or connecting failed.
            ok = sFTPServer.sFTPdisconnect(Log)
        Else
            But_Fokus.Tag = "cancel"
        End If

        ' SummeBerechnen sets a4_Download.Tag back to "go". It shows the button again only while
        ' bytes remain to fetch.
        A4_PBgesamt.Visible = False
        a4_LV.Items(0).EnsureVisible()
        SummeBerechnen()

        Sperren(False)
    End Sub

#End Region

#Region "Tab5"

    ''' <summary>
    ''' Installs each package whose picture is akt_on and whose archive is in PfadTmp. Per package
    ''' it checks the archive, recycles the paths in Del.txt, extracts entries to their target
    ''' folders, hides the files in Hide.txt and records name and version in the INI that
    ''' PaketeEinlesen later reads as installed versions. StopKopieren is checked between these
    ''' steps and for each entry.
    ''' </summary>
    Private Sub A5_Kopieren_Click(sender As Object, e As EventArgs) Handles A5_Kopieren.Click
        On Error Resume Next
        But_Fokus.Focus()
        Sperren(True)

        a5_Main.Reset()
        a5_Main.AddValue(0)
        a5_Main.maximumValue = 100
        a5_Main.colorAverage = Specialcolor
        a5_Main.colorValue = Specialcolor

        a5_Sub.Reset()
        a5_Sub.AddValue(0)
        a5_Sub.maximumValue = 100
        a5_Sub.colorAverage = Specialcolor
        a5_Sub.colorValue = Specialcolor

        A5_Kopieren.Visible = False
        A5_Stoppen.Visible = True
        StopKopieren = False
        Application.DoEvents()

        ' SettingTMP reads the downloaded package definition. SettingNET gets its Pfad per group
        ' further down.
        Dim SettingTMP As New INIunicode(PfadTmp & "\web.ini")
        Dim SettingNET As New INIunicode("")

        Dim aktPic As PictureBox
        Dim aktItemName As String
        Dim tmpName As String

        ' A first pass counts the packages to install, so the main bar runs over packages rather
        ' than rows.
        Dim max As Integer
        With a4_LV
            For m = 0 To .Items.Count - 1
                aktPic = .GetEmbeddedControl(0, m)
                If Not aktPic Is Nothing Then
                    If aktPic.Tag.ToString.ToLower = "akt_on".ToLower Then
                        If File.Exists(PfadTmp & "\" & .Items(m).Tag.ToString) Then
                            max += 1
                        End If
                    End If
                End If
            Next
        End With
        a5_Main.maximumValue = max 'Gesamtzahl zu kopierender files
        a5_Main.Tag = 0

        Dim AllplanProjekte As String = vbNewLine

        With a4_LV
            For m = 0 To .Items.Count - 1
                ' StopKopieren is set by A5_Stoppen_Click, which can run only during the
                ' Application.DoEvents calls inside this loop.
                If StopKopieren Then Exit For

                aktPic = .GetEmbeddedControl(0, m)

                If Not aktPic Is Nothing Then
                    If aktPic.Tag.ToString.ToLower = "akt_on".ToLower Then
                        If File.Exists(PfadTmp & "\" & .Items(m).Tag.ToString) Then
                            A5_MainLabel.Text = a4_LV.Items(m).Group.Header & " | " & a4_LV.Items(m).SubItems(1).Text
                            A5_MainLabel.Refresh()
                            ' a5_Main.Tag counts the packages started. For example, the bar shows
                            ' 2 of 5 while the second package is processed.
                            a5_Main.Tag = CSng(a5_Main.Tag) + 1
                            a5_Main.AddValue(CSng(a5_Main.Tag))
                            a5_Main.Refresh()


                            A5_SubLabel.Text = ""
                            A5_SubLabel.Refresh()
                            a5_Sub.Reset()
                            a5_Sub.Tag = 0
                            a5_Sub.maximumValue = 100
                            a5_Sub.AddValue(CSng(a5_Sub.Tag))
                            a5_Sub.Refresh()

                            Application.DoEvents()

                            ' Item names are "item" plus the four-digit section, so characters 5–6
                            ' are the group and 7–8 the package. For example, "item0307" gives
                            ' GruppenNr "03" and PaketNr "07".
                            aktItemName = .Items(m).Name
                            Dim aktFilepath As String = PfadTmp & "\" & .Items(m).Tag.ToString

                            'entpacken
                            Dim GruppenNr As String = Mid(aktItemName, 5, 2)
                            Dim PaketNr As String = Mid(aktItemName, 7, 2)
                            ' A negative result means the archive cannot be read. The user is told
                            ' and beenden is called.
                            Dim ZipErgebnis As Long = ZipServer.ZipCheck(aktFilepath, "", PfadTmp)
                            If ZipErgebnis < 0 Then
                                MsgBox("Archiv konnte nicht entpackt werden!", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, "Information")
                                beenden()
                            End If

                            '--- Löschdatei anlegen ---

                            If File.Exists(PfadTmp & "\Del.txt") Then File.Delete(PfadTmp & "\Del.txt")

                            ' The old Del.txt was deleted just before, so a package without one
                            ' cannot reuse the previous package's list. A negative result is an
                            ' error and 0 means the entry is absent.
                            ZipErgebnis = ZipServer.ZipExtractFile(aktFilepath, "", PfadTmp & "\Del.txt", "Del.txt".ToLower)
                            If ZipErgebnis < 0 Then
                                FehlerAnzeigen(aktItemName, "Del.txt", "errorZIP")
                            ElseIf ZipErgebnis = 0 Then
                                'nicht vorhanden
                            Else
                                Dim Papierkorb As New FileOperationAPIWrapper()
                                Dim inhalt As String = System.IO.File.ReadAllText(PfadTmp & "\Del.txt", System.Text.Encoding.Default)
                                Dim lines As String() = Split(inhalt, vbCrLf)
                                For k As Integer = 0 To UBound(lines)
                                    ' Each line is trimmed and passed through ReplaceStrings
                                    ' before the checks. Blank lines and paths that exist as
                                    ' neither file nor folder are skipped.
                                    Dim tmp As String = ReplaceStrings(lines(k).Trim, True, True)

                                    If Trim(tmp) <> "" Then
                                        If File.Exists(tmp) = True Then
                                            ' The result is not used. The Debug line prints
                                            ' whether the path still exists.
                                            Papierkorb.MoveToRecycleBin(tmp)
                                            System.Diagnostics.Debug.Print(tmp & ": " & File.Exists(tmp).ToString)
                                        ElseIf Directory.Exists(tmp) = True Then
                                            Papierkorb.MoveToRecycleBin(tmp)
                                            System.Diagnostics.Debug.Print(tmp & ": " & Directory.Exists(tmp).ToString)
                                        End If
                                    End If
                                Next
                            End If
                            If StopKopieren Then Exit For

                            ' The sub bar runs over the archive's entry count.
                            Dim tmpArray As Array = ZipServer.ZipGetFiles(aktFilepath, "")
                            If tmpArray.Length > 0 Then
                                a5_Sub.maximumValue = tmpArray.Length
                                Application.DoEvents()

                                '-------------------------- r e p l a c e ---------------------------

                                For n = 0 To UBound(tmpArray)
                                    If StopKopieren Then Exit For

                                    tmpName = tmpArray(n).ToString
                                    ' Separators become backslashes so the first segment is the
                                    ' base folder. For example, "std/ps000000.abc" gives tmpOrdner
                                    ' "std".
                                    Dim ZipPfad As String = tmpArray(n).ToString.Replace("/", "\")

                                    Dim tmpOrdner As String = ""
                                    Dim tmpBasis As String = ""

                                    a5_Sub.Tag = CSng(a5_Sub.Tag) + 1
                                    a5_Sub.AddValue(CSng(a5_Sub.Tag))
                                    a5_Sub.Refresh()

                                    ' The label shows the text in A5_SubLabel.Tag before the entry
                                    ' path, shortened to the label's width.
                                    A5_SubLabel.Text = PathShorten(A5_SubLabel.Tag.ToString & ": " & ZipPfad, A5_SubLabel.Width, A5_SubLabel.Font, LabelSize, 20)
                                    A5_SubLabel.Refresh()
                                    Application.DoEvents()

                                    ' Entries at the archive root have no folder part and are not
                                    ' copied by this loop.
                                    If InStr(ZipPfad, "\") > 0 Then
                                        'Feststellen, welche Basis
                                        Dim tmpSplit() As String = Split(ZipPfad, "\")

                                        tmpOrdner = tmpSplit(0)

                                        ' The folder is wrapped in percent signs, for example
                                        ' "%std%", and passed to ReplaceStrings. If it comes back
                                        ' unchanged, no base is known and the entry is skipped.
                                        tmpBasis = "%" & tmpOrdner & "%"
                                        tmpBasis = ReplaceStrings(tmpBasis, False, True)

                                        'Prüfungen
                                        If tmpBasis = "%" & tmpOrdner & "%" Then 'entfällt
                                            tmpBasis = ""
                                        ElseIf Strings.Right(ZipPfad, "project1.dat".Length).ToLower = "project1.dat".ToLower OrElse Strings.Right(ZipPfad, "project1.uuid".Length).ToLower = "project1.uuid".ToLower Then 'entfällt
                                            tmpBasis = ""
                                        ElseIf Strings.Left(ZipPfad, "std\bim00000.".Length).ToLower = "std\bim00000.".ToLower OrElse Strings.Left(ZipPfad, "std\ps000000.".Length).ToLower = "std\ps000000.".ToLower Then
                                            'Std-Pfad - Temp
                                            tmpBasis = PfadTmp
                                        End If

                                        If Not tmpBasis = "" Then
                                            'Spezialcheck Allplan

                                            'Allplan-Projekte aus prj\ erfassen und fehlende mit prjtool anlegen
                                            AllplanCheck(tmpOrdner, tmpSplit, AllplanProjekte)

                                            ' When element 0 is "ok", element 4 is the path the
                                            ' entry is extracted to.
                                            Dim x_Replace As Array = ReplacePath(ZipPfad, tmpOrdner, tmpBasis, True)
                                            If x_Replace(0).ToString = "ok" Then
                                                If ZipServer.ZipExtractFile(aktFilepath, "", x_Replace(4).ToString, tmpName) < 0 Then FehlerAnzeigen(aktItemName, tmpName, "errorZIP")
                                            End If

                                            '--- Struktur ablegen ---
                                            If Strings.Left(ZipPfad, "std\bim00000.".Length).ToLower = "std\bim00000.".ToLower OrElse Strings.Left(ZipPfad, "std\ps000000.".Length).ToLower = "std\ps000000.".ToLower Then
                                                'Speziellfalls STD Allplan Standardordner -ps*.*-; -bim*.*-
                                                Dim enc As Encoding = New UnicodeEncoding(False, True)
                                                Dim content As String = ""

                                                Dim pathONLY As String = ZipPfad
                                                ' Drops the leading "std\" (four characters). For
                                                ' example, "std\ps000000.abc" becomes
                                                ' "ps000000.abc".
                                                pathONLY = Strings.Right(pathONLY, pathONLY.Length - 4)
                                                'Check ini-Typ
                                                Dim typORG As String = Strings.Left(pathONLY, 8)
                                                ' typORG is the first eight characters, "ps000000".
                                                ' typNEW is everything after the dot, "abc", padded
                                                ' with spaces to 50 characters.
                                                Dim typNEW As String = Strings.Right(pathONLY, pathONLY.Length - 9)
                                                typNEW &= New String(" "c, 50 - typNEW.Length)

                                                Dim myArray() As String
                                                Dim myPosi As Integer = -1
                                                ' ps000000.deu in the Std folder lists one type per
                                                ' line in UTF-16 little-endian with a byte order
                                                ' mark. myPosi becomes the 1-based line of a match,
                                                ' compared trimmed and case-insensitively.
                                                If File.Exists(Allpl_PathNet & "\" & "Std\ps000000.deu") Then
                                                    content = File.ReadAllText(Allpl_PathNet & "\" & "Std\ps000000.deu", enc)
                                                    myArray = Split(content, vbLf)
                                                    For i As Integer = 0 To UBound(myArray)
                                                        If myArray(i).ToLower.Trim = typNEW.ToLower.Trim Then
                                                            myPosi = i + 1
                                                            Exit For
                                                        End If
                                                    Next
                                                    If myPosi = -1 Then
                                                        'anhängen
                                                        Dim objWriter As New System.IO.StreamWriter(Allpl_PathNet & "\" & "Std\ps000000.deu", False, enc)
                                                        objWriter.Write(content & typNEW & vbLf)
                                                        objWriter.Close()
                                                        objWriter = Nothing

                                                        myPosi = UBound(myArray) + 1
                                                    End If
                                                Else
                                                    'neu anlegen
                                                    Dim objWriter As New System.IO.StreamWriter(Allpl_PathNet & "\" & "Std\ps000000.deu", False, enc)
                                                    objWriter.Write(typNEW & vbLf)
                                                    objWriter.Close()
                                                    objWriter = Nothing

                                                    myPosi = 1
                                                End If

                                                Err.Clear()
                                                File.Copy(PfadTmp & "\" & pathONLY, Allpl_PathNet & "\" & "Std\" & Strings.Left(typORG, 3) & Format(myPosi, "00000") & ".deu", True)
                                                If Err.Number <> 0 Then FehlerAnzeigen(aktItemName, pathONLY, "error")
                                                File.Delete(PfadTmp & "\" & pathONLY)

                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            If StopKopieren Then Exit For

                            'Versteckte Dateien
                            If File.Exists(PfadTmp & "\Hide.txt") Then File.Delete(PfadTmp & "\Hide.txt")

                            ' Hide.txt follows the same rules as Del.txt: the old copy is removed
                            ' first, a negative result is an error and 0 means it is absent. Only
                            ' existing files are hidden, never folders.
                            ZipErgebnis = ZipServer.ZipExtractFile(aktFilepath, "", PfadTmp & "\Hide.txt", "Hide.txt".ToLower)
                            If ZipErgebnis < 0 Then
                                FehlerAnzeigen(aktItemName, "Hide.txt", "errorZIP")
                            ElseIf ZipErgebnis = 0 Then
                                'nicht vorhanden
                            Else
                                Dim myATTRIB As System.IO.FileAttributes
                                Dim inhalt As String = System.IO.File.ReadAllText(PfadTmp & "\Hide.txt", System.Text.Encoding.Default)
                                Dim lines As String() = Split(inhalt, vbCrLf)
                                For k As Integer = 0 To UBound(lines)
                                    Dim tmp As String = ReplaceStrings(lines(k).Trim, True, True)

                                    If Trim(tmp) <> "" Then
                                        If File.Exists(tmp) = True Then
                                            myATTRIB = System.IO.File.GetAttributes(tmp)
                                            ' Files already hidden are left alone. The OR keeps
                                            ' every other attribute.
                                            If Not ((myATTRIB And System.IO.FileAttributes.Hidden) = System.IO.FileAttributes.Hidden) Then
                                                System.IO.File.SetAttributes(tmp, File.GetAttributes(tmp) Or System.IO.FileAttributes.Hidden)
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            If StopKopieren Then Exit For

                            '--- web.ini ablegen ---
                            If Not CInt(GruppenNr) > 19 Then
                                SettingNET.Pfad = Allpl_PathProgramData & "\ETC\" & ProduktName & "." & ProgrammVersion
                            Else
                                SettingNET.Pfad = Allpl_PathNet & "\STD\" & ProduktName & "." & ProgrammVersion
                            End If

                            'für deinstall-Paket
                            Dim IniOK As Boolean = SettingNET.WertSchreiben("Group", (GruppenNr) & "00", SettingTMP.WertLesen((GruppenNr) & "00", "Name", "", 1024))
                            IniOK = SettingNET.WertSchreiben((GruppenNr) & PaketNr, "Name", SettingTMP.WertLesen((GruppenNr) & PaketNr, "Name", "", 1024)) And IniOK
                            IniOK = SettingNET.WertSchreiben((GruppenNr) & PaketNr, "Version", SettingTMP.WertLesen((GruppenNr) & PaketNr, "Version", "", 1024)) And IniOK
                            If Not IniOK Then FehlerAnzeigen(aktItemName, SettingNET.Pfad, "error")

                        End If
                    End If
                End If
            Next
        End With
        ' After a full run, both buttons are hidden, the bars are reset and Next is enabled. After
        ' a stop, Kopieren is shown again so the run can be restarted.
        If StopKopieren = False Then
            A5_Kopieren.Visible = False
            A5_Stoppen.Visible = False

            A5_MainLabel.Text = "Gruppe"
            A5_MainLabel.Tag = "" 'Text als Kopf für MainBar speichern
            A5_SubLabel.Text = "Datei"
            A5_SubLabel.Tag = "Kopiere" 'Text als Kopf für SubBar speichern

            a5_Main.Reset()
            a5_Main.AddValue(0)
            a5_Main.maximumValue = 100

            a5_Sub.Reset()
            a5_Sub.AddValue(0)
            a5_Sub.maximumValue = 100
            But_fore.Enabled = True
            Sperren(False)
            Application.DoEvents()
        Else
            A5_Kopieren.Visible = True
            A5_Stoppen.Visible = False

            Sperren(False)
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Only sets the flag. The copy loop notices it at its next check.
    ''' </summary>
    Private Sub A5_Stoppen_Click(sender As Object, e As EventArgs) Handles A5_Stoppen.Click
        On Error Resume Next
        StopKopieren = True
    End Sub

    ''' <summary>
    ''' Adds a row to A5_error in the group named by nFehlerTyp ("error" or "errorZIP" here). The
    ''' row shows the package item name and the message or path shortened to column 1's width. Row
    ''' names are "error" plus the new count, for example "error3".
    ''' </summary>
    Sub FehlerAnzeigen(nBereich As String, nMeldung As String, nFehlerTyp As String)
        Dim neuItem As New ListViewItem
        With neuItem
            .Group = A5_error.Groups(nFehlerTyp)
            .Name = "error" & ((A5_error.Items.Count) + 1)
            .Text = nBereich
            .UseItemStyleForSubItems = False
            .SubItems.Add(PathShorten(nMeldung, A5_error.Columns(1).Width, A5_error.Font, LabelSize, 20))
        End With
        A5_error.Items.Add(neuItem)
        A5_error.Refresh()
    End Sub
#End Region

End Class
