' Implements the wizard's licence check and its package-selection list. LicCheck fills LicStrings
' once from a licence text file on the server, and CheckLic matches the entered serial and code
' against it, fills LicInfo and the licence rows of a3_LV, and switches But_fore. Pakete clears
' a4_LV and calls PaketeEinlesen, which downloads web.ini, checks its minimum setup version and
' adds one group per named section and one row per package zip found on the server. Each row
' carries an embedded PictureBox whose Tag holds its state. a4_LV_MouseDown toggles that state,
' and SummeBerechnen totals what still has to be downloaded. Nearly every routine runs under On
' Error Resume Next, so a failing statement is skipped and the routine goes on.
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Permissions
Imports System.Environment
Imports System.Windows.Forms.ListView
Imports syrora.BIMeasy.Wizard.ListViewEmbeddedControls
Partial Public Class Form_Wizard
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Turns a number into a three-part dotted version by splitting its string form at
    ''' DezimalTrennZeichen: the whole part, then the first and second decimal digits. For example 3
    ''' gives "3.0.0", 2.1 gives "2.1.0" and 2.15 gives "2.1.5". If the split gives more than two
    ''' parts, or an exception is caught, the result stays "0".
    ''' </summary>
    Private Function ToPointVersion(ByVal nValue As Double) As String
        Dim Point As String = "0"
        Try
            ' A limit of -1 means the string is split at every separator, not just a fixed number
            ' of them.
            Dim PointArray As String() = Split(nValue.ToString, DezimalTrennZeichen, -1, CompareMethod.Text)
            If UBound(PointArray) = 0 Then
                Point = PointArray(0) & ".0.0"
            ElseIf UBound(PointArray) = 1 Then
                If PointArray(1).Length = 1 Then
                    Point = PointArray(0) & "." & PointArray(1) & ".0"
                Else
                    ' Only two decimal digits are used, so 2.153 gives "2.1.5" and the third digit
                    ' is dropped.
                    Point = PointArray(0) & "." & Mid(PointArray(1), 1, 1) & "." & Mid(PointArray(1), 2, 1)
                End If
            End If
        Catch ex As Exception
        End Try
        Return Point
    End Function

    ''' <summary>
    ''' Word-wraps nText into lines no wider than nWidth pixels in nControlFont. Each growing prefix
    ''' is put into TextSize and TextSize.Width is read back as the width of that text. The lines
    ''' are joined with vbCrLf and then split into the returned array. Empty text gives a
    ''' one-element array holding an empty string.
    ''' </summary>
    Private Function TextToArray(ByVal nText As String, ByVal nControlFont As Font, ByVal nWidth As Integer) As String()

        On Error Resume Next

        TextSize.Font = nControlFont ' den gleichen Font verwenden
        Dim MultiLineText As String

        MultiLineText = ""

        ' Every line-break form becomes a single vbNullChar marker. vbCrLf and vbLf & vbCr are
        ' replaced first so that each pair turns into one marker, not two.
        nText = Replace(nText, vbCrLf, vbNullChar, 1, -1, CompareMethod.Text)
        nText = Replace(nText, vbLf & vbCr, vbNullChar, 1, -1, CompareMethod.Text)
        nText = Replace(nText, vbCr, vbNullChar, 1, -1, CompareMethod.Text)
        nText = Replace(nText, vbLf, vbNullChar, 1, -1, CompareMethod.Text)

' The scan starts again from the first character after each line is cut off, and LastSpace is
' reset for the new line.
SplitNeu:

        Dim LastSpace As Integer
        LastSpace = 0

        Dim CText As String

        For i = 1 To nText.Length
            CText = Mid(nText, i, 1)
            ' A break marker ends the line at once. The line is the text up to and including the
            ' marker, and the rest is scanned again.
            If CText = vbNullChar Then
                If MultiLineText = "" Then
                    MultiLineText = Strings.Left(nText, i)
                Else
                    MultiLineText = MultiLineText & vbCrLf & Strings.Left(nText, i)
                End If

                'vorderes abschneiden
                nText = Strings.Right(nText, nText.Length - i)
                GoTo SplitNeu
            End If

            ' Keeps the position of the latest space so that an overflowing line can break at a
            ' word boundary.
            If CText = " " Then LastSpace = i

            TextSize.Text = Strings.Left(nText, i)
            If TextSize.Width > nWidth Then
                If LastSpace = 0 Then
                    ' A word wider than the line has no space to break at: it is cut before the
                    ' character that overflows (at least one character stays), and a space is put
                    ' in there for the cut below to drop.
                    LastSpace = Math.Max(i - 1, 1) + 1
                    nText = Strings.Left(nText, LastSpace - 1) & " " & Strings.Mid(nText, LastSpace)
                End If
                ' The line is the text before the last space. For example, if "ab cd" overflows at
                ' "d" with LastSpace = 3, the line is "ab" and "cd" is carried over.
                If MultiLineText = "" Then
                    MultiLineText = Strings.Left(nText, LastSpace - 1)
                Else
                    MultiLineText = MultiLineText & vbCrLf & Strings.Left(nText, LastSpace - 1)
                End If

                'vorderes abschneiden
                nText = Strings.Right(nText, nText.Length - LastSpace)
                GoTo SplitNeu
            End If
        Next

        ' What is left after the last break that fitted is the last line.
        If nText <> "" Then
            If MultiLineText = "" Then
                MultiLineText = nText
            Else
                MultiLineText = MultiLineText & vbCrLf & nText
            End If
        End If

        TextToArray = Split(MultiLineText, vbCrLf, -1, CompareMethod.Text)

    End Function

    ''' <summary>
    ''' Makes sure the folder ends with a slash, so file names can be appended. For example,
    ''' "upd" becomes "upd/" and "upd/" is left as it is.
    ''' </summary>
    Private Function sFTPdir() As String
        On Error Resume Next
        sFTPdir = sFTPfolder
        If sFTPdir.EndsWith("/") Then
            sFTPdir = sFTPdir
        Else
            sFTPdir = sFTPdir & "/"
        End If
    End Function

    ''' <summary>
    ''' Any selection in a1_LV is cleared as soon as it is made, so the list only displays and never
    ''' shows a highlighted row.
    ''' </summary>
    Private Sub a1_LV_SelectedIndexChanged(sender As Object, e As EventArgs) Handles a1_LV.SelectedIndexChanged

        On Error Resume Next

        If a1_LV.SelectedItems.Count = 0 Then Exit Sub

        a1_LV.SelectedItems(0).Selected = False

    End Sub

    ''' <summary>
    ''' Same as a1_LV: a selection is undone at once.
    ''' </summary>
    Private Sub a2_LV_SelectedIndexChanged(sender As Object, e As EventArgs) Handles a2_LV.SelectedIndexChanged

        On Error Resume Next
        If a2_LV.SelectedItems.Count = 0 Then Exit Sub

        a2_LV.SelectedItems(0).Selected = False

    End Sub

    ''' <summary>
    ''' Both radio buttons share this handler, and But_fore is enabled only while a2_LicTrue is
    ''' checked. While einlesen is set, changes made by code leave the button alone.
    ''' </summary>
    Private Sub a2_Lic_CheckedChanged(sender As Object, e As EventArgs) Handles a2_LicTrue.CheckedChanged, a2_LicFalse.CheckedChanged

        On Error Resume Next

        If einlesen Then Exit Sub

        But_fore.Enabled = a2_LicTrue.Checked

    End Sub

    Private Sub a3_LV_SelectedIndexChanged(sender As Object, e As EventArgs) Handles a3_LV.SelectedIndexChanged

        On Error Resume Next

        If a3_LV.SelectedItems.Count = 0 Then Exit Sub

        a3_LV.SelectedItems(0).Selected = False

    End Sub

    ''' <summary>
    ''' The sender is late-bound, and its Tag is taken as a folder path. The folder is opened in the
    ''' shell only when it exists.
    ''' </summary>
    Private Sub a3_Folder_MouseClick(sender As Object, e As MouseEventArgs)
        On Error Resume Next

        If Directory.Exists(sender.tag.ToString) Then
            Process.Start(sender.tag.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Every edit of either the serial or the code field reruns the full licence match.
    ''' </summary>
    Private Sub a3_Lic_TextChanged(sender As Object, e As EventArgs) Handles a3_SN.TextChanged, a3_FC.TextChanged

        On Error Resume Next

        Call CheckLic()

    End Sub

    ''' <summary>
    ''' LicStrings maps a serial to tab-separated fields. Field 0 must equal the entered code. Field
    ''' 1 goes to LicInfo(0) and fields 2–4 go to LicInfo(3)–LicInfo(5). Fields 5 and 6 (type and
    ''' count) are combined into LicInfo(6). A missing trailing field leaves the matching LicInfo
    ''' entry as it was. On a match the serial is saved as Settings/LicenseID.
    ''' </summary>
    Sub CheckLic()

        On Error Resume Next

        If einlesen Then Exit Sub

        ' LicOK is reset first, so any path that does not reach the full match ends with the
        ' licence rejected.
        LicOK = False

        Dim LicText As String = "Lizenz"
        Dim TempLicTyp As String = ""
        Dim TempLicAnzahl As String = ""

        If a3_SN.Text.Trim <> "" AndAlso a3_FC.Text.Trim <> "" Then
            If LicStrings.ContainsKey(a3_SN.Text.Trim) Then
                Dim LicInfo2 As String() = Split(LicStrings(a3_SN.Text.Trim), vbTab, -1, CompareMethod.Text)
                If LicInfo2(0).Trim = a3_FC.Text.Trim Then
                    LicInfo(0) = LicInfo2(1).Trim
                    LicInfo(1) = a3_SN.Text.Trim
                    LicInfo(2) = LicInfo2(0).Trim
                    ' A field is read only when the split produced that index, so short licence
                    ' entries don't raise an error.
                    If Not UBound(LicInfo2) < 2 Then LicInfo(3) = LicInfo2(2).Trim
                    If Not UBound(LicInfo2) < 3 Then LicInfo(4) = LicInfo2(3).Trim
                    If Not UBound(LicInfo2) < 4 Then LicInfo(5) = LicInfo2(4).Trim
                    If Not UBound(LicInfo2) < 5 Then TempLicTyp = LicInfo2(5).Trim
                    If Not UBound(LicInfo2) < 6 Then TempLicAnzahl = LicInfo2(6).Trim
                    ' Chooses the row label from the fields that are present. For example, type
                    ' "A" with count "3" gives "Lizenz-Typ, -Anzahl" and "A, 3". Type alone gives
                    ' "Lizenz-Typ", and count alone gives "Lizenz-Anzahl".
                    If TempLicTyp <> "" AndAlso TempLicAnzahl <> "" Then
                        LicText = "Lizenz-Typ, -Anzahl"
                        LicInfo(6) = TempLicTyp & ", " & TempLicAnzahl
                    Else
                        If TempLicTyp <> "" Then
                            LicText = "Lizenz-Typ"
                            LicInfo(6) = TempLicTyp
                        Else
                            If TempLicAnzahl <> "" Then
                                LicText = "Lizenz-Anzahl"
                                LicInfo(6) = TempLicAnzahl
                            End If
                        End If
                    End If

                    iniWindows.WertSchreiben("Settings", "LicenseID", a3_SN.Text.Trim)
                    LicOK = True
                End If
            End If
        End If

        ' Rows 12–15 of a3_LV are fixed slots, and their sub-item 2 holds the value. Each write is
        ' guarded so unchanged text is not set again.
        If LicOK Then
            If a3_LV.Items(12).Text <> LicText Then a3_LV.Items(12).Text = LicText
            If a3_LV.Items(12).SubItems(2).Text <> LicInfo(6) Then a3_LV.Items(12).SubItems(2).Text = LicInfo(6)
            If a3_LV.Items(13).Text <> "Lizenznehmer" Then a3_LV.Items(13).Text = "Lizenznehmer"
            If a3_LV.Items(13).SubItems(2).Text <> LicInfo(3) Then a3_LV.Items(13).SubItems(2).Text = LicInfo(3)
            If a3_LV.Items(14).SubItems(2).Text <> LicInfo(4) Then a3_LV.Items(14).SubItems(2).Text = LicInfo(4)
            If a3_LV.Items(15).SubItems(2).Text <> LicInfo(5) Then a3_LV.Items(15).SubItems(2).Text = LicInfo(5)
            If But_fore.Enabled = False Then
                But_fore.Enabled = True
            End If
        Else
            If a3_LV.Items(12).Text <> "" Then a3_LV.Items(12).Text = ""
            If a3_LV.Items(12).SubItems(2).Text <> "" Then a3_LV.Items(12).SubItems(2).Text = ""
            If a3_LV.Items(13).Text <> "" Then a3_LV.Items(13).Text = ""
            If a3_LV.Items(13).SubItems(2).Text <> "" Then a3_LV.Items(13).SubItems(2).Text = ""
            If a3_LV.Items(14).SubItems(2).Text <> "" Then a3_LV.Items(14).SubItems(2).Text = ""
            If a3_LV.Items(15).SubItems(2).Text <> "" Then a3_LV.Items(15).SubItems(2).Text = ""
            If But_fore.Enabled = True Then
                But_fore.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hovering over PWDview shows the code in plain text by clearing PasswordChar, and MouseLeave
    ''' puts "*" back. The early exit stops MouseEnter and MouseHover from refreshing again once the
    ''' code is already visible.
    ''' </summary>
    Private Sub PWDview_MouseEnter(sender As Object, e As EventArgs) Handles PWDview.MouseEnter
        On Error Resume Next
        If a3_FC.PasswordChar = ChrW(0) Then Exit Sub
        a3_FC.PasswordChar = ChrW(0)
        a3_FC.Refresh()
    End Sub

    Private Sub PWDview_MouseHover(sender As Object, e As EventArgs) Handles PWDview.MouseHover
        On Error Resume Next
        If a3_FC.PasswordChar = ChrW(0) Then Exit Sub
        a3_FC.PasswordChar = ChrW(0)
        a3_FC.Refresh()
    End Sub

    Private Sub PWDview_MouseLeave(sender As Object, e As EventArgs) Handles PWDview.MouseLeave
        On Error Resume Next
        If a3_FC.PasswordChar = "*"c Then Exit Sub
        a3_FC.PasswordChar = "*"c
        a3_FC.Refresh()
    End Sub

    ''' <summary>
    ''' Contacts the server only while LicStrings is empty, so the list is loaded once and later
    ''' calls return True straight away. It returns False only when the list is still empty after
    ''' the attempt. The form is locked with Sperren for the duration.
    ''' </summary>
    Private Function LicCheck() As Boolean

        On Error Resume Next

        LicCheck = True

        If LicStrings.Count = 0 Then
            Info.Text = "Verbindung zum FTP-Server wird geprüft ..."
            Info.Visible = True
            Cursor = Cursors.WaitCursor
            Call Sperren(True)

            Dim err As Boolean = False

            ' err holds success here: each step runs only when the step before it returned True.
            err = sFTPunlock("")
            If err Then
                err = False
                err = sFTPconnect(sFTPhost, sFTPport, sFTPuser, sFTPpwd, ProxyType, ProxyHost, ProxyPort, ProxyUser, ProxyPassword, "")
            End If

            If err Then

                Dim temp_str As String

                err = False

                temp_str = ""
                ' Reads the file named after ProgrammVersion, with ".txt", from the server folder,
                ' as Unicode, into temp_str.
                err = sFTPtoString(temp_str, sFTPdir() & ProgrammVersion & ".txt", "unicode")

                If err AndAlso temp_str <> "" Then

                    Dim s_array() As String
                    s_array = Split(temp_str, vbCrLf, -1, CompareMethod.Text)

                    ' Starting at index 1 skips the first line of the file.
                    For i = 1 To UBound(s_array)

                        If s_array(i).Trim <> "" Then
                            ' The key is the text before the first tab and the value is everything
                            ' after it. For example, "123<tab>X<tab>Y" gives key "123" and value
                            ' "X<tab>Y", which CheckLic splits later. For a duplicate key, the
                            ' first entry wins.
                            Dim li_nr As String = Strings.Left(s_array(i), InStr(s_array(i), vbTab, CompareMethod.Text) - 1).Trim
                            Dim li_cd As String = Strings.Right(s_array(i), s_array(i).Length - li_nr.Length - 1).Trim
                            If LicStrings.ContainsKey(li_nr) = False Then
                                LicStrings.Add(li_nr, li_cd)
                            End If
                        End If

                    Next

                End If

            End If

            ' The disconnect runs whether or not the earlier steps succeeded.
            Debug.Print(sFTPdisconnect("").ToString)

            Info.Visible = False
            Cursor = Cursors.Default
            Call Sperren(False)
            If LicStrings.Count = 0 Then
                MsgBox("Es konnte keine Verbindung zum FTP-Server hergestellt werden!" & vbCrLf & "Bitte überprüfen Sie Ihre Internetverbindung" & vbCrLf & "bzw, konfigurieren Sie den Proxy-Server!", vbInformation, ProgrammName)
                LicCheck = False
            End If

        End If

    End Function

    ''' <summary>
    ''' Opens the product's web page in the default browser, with ProduktKurz as the query string.
    ''' </summary>
    Private Sub a3_LGweb_MouseClick(sender As Object, e As MouseEventArgs) Handles a3_LGweb.MouseClick

        On Error Resume Next

        Process.Start("https://www.vendor.example/menu/software/software.shtml?" & ProduktKurz)

    End Sub

    ''' <summary>
    ''' Hover styling: darker text and a border while the pointer is over the button, undone in
    ''' MouseLeave.
    ''' </summary>
    Private Sub a3_LGweb_MouseEnter(sender As Object, e As EventArgs) Handles a3_LGweb.MouseEnter

        On Error Resume Next

        With a3_LGweb
            .ForeColor = Color.Black
            .FlatAppearance.BorderSize = 1
        End With

    End Sub

    Private Sub a3_LGweb_MouseLeave(sender As Object, e As EventArgs) Handles a3_LGweb.MouseLeave

        On Error Resume Next

        With a3_LGweb
            .ForeColor = Color.Gray
            .FlatAppearance.BorderSize = 0
        End With

    End Sub

    ''' <summary>
    ''' A press anywhere on a row toggles that row's icon between akt_on and akt_of. Rows tagged
    ''' lic_of or pas_of are locked and cannot be toggled. Both sides are lower-cased, so the tag
    ''' comparison ignores case. The totals are recalculated after every toggle.
    ''' </summary>
    Private Sub a4_LV_MouseDown(sender As Object, e As MouseEventArgs) Handles a4_LV.MouseDown

        On Error Resume Next

        Dim nLV As ListViewEx = TryCast(sender, ListViewEx)
        Dim hitTestInfo As ListViewHitTestInfo = nLV.HitTest(e.Location)
        Dim nItem As ListViewItem = hitTestInfo.Item
        If IsNothing(nItem) Then Exit Sub

        Dim nPic As PictureBox = a4_LV.GetEmbeddedControl(0, nItem.Index)
        If nPic.Tag.ToString.ToLower = "lic_of".ToLower Then Exit Sub
        If nPic.Tag.ToString.ToLower = "pas_of".ToLower Then Exit Sub
        If nPic.Tag.ToString.ToLower = "akt_on".ToLower Then
            nPic.Image = My.Resources.Res_Icons.akt_of
            nPic.Tag = "akt_of"
        Else
            nPic.Image = My.Resources.Res_Icons.akt_on
            nPic.Tag = "akt_on"
        End If

        Call SummeBerechnen()

    End Sub

    ''' <summary>
    ''' Hides the list and download controls, then removes the old embedded controls, groups and
    ''' rows before rebuilding them. The list is shown again only if at least one row was added, so
    ''' both 0 and -1 leave it hidden.
    ''' </summary>
    Private Sub Pakete()

        On Error Resume Next

        Dim result As Integer = -1

        a4_LV.Visible = False
        a4_Linie.Visible = False
        a4_Download.Visible = False
        a4_Summe.Visible = False
        A4_PBgesamt.Visible = False
        a4_Pan.Visible = True

        Info.Text = "Verbindung mit FTP-Server herstellen ..."
        Info.Visible = True
        Cursor = Cursors.WaitCursor
        Call Sperren(True)

        a4_LV.RemoveAllEmbeddedControls()
        a4_LV.Groups.Clear()
        a4_LV.Items.Clear()

        result = PaketeEinlesen()

        If result > 0 Then
            Call SummeBerechnen()
            a4_Linie.Visible = True
            a4_LV.Visible = True
        End If

        Info.Visible = False
        Cursor = Cursors.Default
        Call Sperren(False)

    End Sub

    ''' <summary>
    ''' Returns -1 when web.ini is missing or the setup is too old; otherwise it returns the number
    ''' of rows added, which can be 0.
    ''' </summary>
    Private Function PaketeEinlesen() As Integer

        On Error Resume Next

        PaketeEinlesen = -1

        Dim err As Boolean = False

        err = sFTPunlock("")
        If err Then
            err = False
            err = sFTPconnect(sFTPhost, sFTPport, sFTPuser, sFTPpwd, ProxyType, ProxyHost, ProxyPort, ProxyUser, ProxyPassword, "")
        End If

        If err Then
            err = False
            err = sFTPdownload(sFTPdir() & "web.ini", PfadTmp & "\web.ini",
                                Specialcolor, Nothing, Nothing, Nothing, "")
        End If

        ' Success is judged by whether web.ini exists in PfadTmp, not by the result of the
        ' download call.
        If Not File.Exists(PfadTmp & "\web.ini") Then
            err = sFTPdisconnect("")
            MsgBox("Paketdefinition konnte nicht vom Server kopiert werden!", vbInformation, ProgrammName)
            PaketeEinlesen = -1
            Exit Function
        End If

        ' Compares Setup/Min with the number in Adr21.Tag. For example, a Min of 2.15 against a
        ' Tag of 2.1 is refused, and the message shows "2.1.5".
        Dim min_dou As Double = NumericToDouble(INIunicodeDirect.DirectRead(PfadTmp & "\web.ini",
                                                                   "Setup", "Min", "", 1024))
        If min_dou > CDbl(Adr21.Tag) Then
            err = sFTPdisconnect("")
            MsgBox("Pakete sind für dieses Setup nicht zulässig!" & vbCrLf &
                   "Bitte verwenden Sie ein Setup mit der Versionsnummer >= " & ToPointVersion(min_dou), vbInformation, ProgrammName)
            PaketeEinlesen = -1
            Exit Function
        End If

        Dim web_ini As New INIunicode((PfadTmp & "\web.ini"))
        Dim kun_ini As New INIunicode("")

        Dim nm_str As String = ""
        Dim si_int As Integer = 0
        Dim ver_str As String = ""
        Dim ver_dou As Double = 0
        Dim lic_str As String = ""
        Dim lg_prg_chk As Boolean = False
        Dim lg_gaeb_chk As Boolean = False
        Dim app_ver_str As String = ""
        Dim app_ver_dou As Double = 0
        Dim arr() As String
        ' There are 30 group sections, named i*100 in four digits: "0000", "0100" and so on up to
        ' "2900". A group's name fills arr(i), or an empty string when the section has no Name.
        ReDim arr(29)

        For i = 0 To UBound(arr)
            nm_str = web_ini.WertLesen(Format(i * 100, "0000"), "Name", "", 1024).Trim
            If nm_str <> "" Then
                arr(i) = nm_str
            Else
                arr(i) = ""
            End If
        Next

        Info.Text = "Paketversionen ermitteln ..."
        Info.Refresh()

        PaketeEinlesen = 0

        With a4_LV
            .SuspendLayout()
            For i = 0 To UBound(arr)

                If arr(i) <> "" Then

                    Info.Text = "Paketversion " & arr(i) & " ..."
                    Info.Refresh()

                    Dim ListGroup As New ListViewGroup("", HorizontalAlignment.Left)
                    With ListGroup
                        .Name = "grp" & CStr(i)
                        .Header = arr(i)
                        .Tag = CStr(i)
                    End With
                    a4_LV.Groups.Add(ListGroup)

                    ' Installed versions are read from the ProgramData ETC ini for groups 0–19 and
                    ' from the network STD ini for groups 20–29.
                    If i <= 19 Then
                        kun_ini.Pfad = Allpl_PathProgramData & "\ETC\" & ProduktName & "." & ProgrammVersion
                    Else
                        kun_ini.Pfad = Allpl_PathNet & "\STD\" & ProduktName & "." & ProgrammVersion
                    End If

                    ' Each group holds up to 99 packages in sections i*100+j, so group 3, package
                    ' 7 is "0307". Sections without a Name are skipped.
                    For j = 1 To 99
                        nm_str = web_ini.WertLesen(Format(i * 100 + j, "0000"), "Name", "", 1024).Trim
                        If nm_str <> "" Then
                            ver_str = web_ini.WertLesen(Format(i * 100 + j, "0000"), "Version", "", 1024).Trim
                            ver_dou = NumericToDouble(ver_str)
                            lic_str = web_ini.WertLesen(Format(i * 100 + j, "0000"), "License", "", 1024).Trim
                            ' Padding the list with commas lets the search for ",X," match only
                            ' whole entries. For example, "A,B" becomes ",,,A,B,,," and LicInfo(0)
                            ' = "B" matches ",B,".
                            lic_str = "," & "," & "," & lic_str & "," & "," & ","
                            If web_ini.WertLesen(Format(i * 100 + j, "0000"), "LG", "", 1024).Trim.ToLower = "check" Then
                                lg_prg_chk = True
                            Else
                                lg_prg_chk = False
                            End If
                            If web_ini.WertLesen(Format(i * 100 + j, "0000"), "GAEB", "", 1024).Trim.ToLower = "check" Then
                                lg_gaeb_chk = True
                            Else
                                lg_gaeb_chk = False
                            End If
                            app_ver_str = kun_ini.WertLesen(Format(i * 100 + j, "0000"), "Version", "", 1024).Trim
                            app_ver_dou = NumericToDouble(app_ver_str)
                        Else
                            Continue For
                        End If

                        ' A size of -1 or less skips the package, so no row is made for a zip the
                        ' server does not report.
                        si_int = sFTPsize(sFTPdir() & "web" & Format(i * 100 + j, "0000") & ".zip", "")

                        If si_int <= -1 Then Continue For

                        ' Tag holds the zip file name, which SummeBerechnen looks for in PfadTmp.
                        ' The sub-items are: 1 name, 2 installed version, 3 available version, 4
                        ' and 5 empty, and 6 size, with the byte count in its Tag.
                        ' UseItemStyleForSubItems is False so each sub-item keeps its own colour.
                        Dim ListItem As New ListViewItem
                        With ListItem
                            .Name = "item" & Format(i * 100 + j, "0000")
                            .UseItemStyleForSubItems = False
                            .Group = ListGroup
                            .Tag = "web" & Format(i * 100 + j, "0000") & ".zip"

                            Dim SubX = .SubItems.Add(.Name & ".1") 'Bezeichnung
                            SubX.Text = nm_str

                            SubX = .SubItems.Add(.Name & ".2") 'Gerätestand
                            ' An installed version of 0 means no entry in the local ini, shown as
                            ' "---".
                            If app_ver_dou = 0 Then
                                SubX.Text = "---"
                                SubX.Tag = "0"
                                SubX.ForeColor = Color.Silver
                            Else
                                SubX.Text = ToPointVersion(app_ver_dou)
                                SubX.Tag = app_ver_dou
                                SubX.ForeColor = Color.Silver
                            End If

                            SubX = .SubItems.Add(.Name & ".3") 'aktuell verfügbar
                            SubX.Text = ToPointVersion(ver_dou)
                            SubX.Tag = ver_dou
                            SubX.ForeColor = Color.Black

                            SubX = .SubItems.Add(.Name & ".4") 'Fuzzy

                            SubX.Text = ""
                            SubX.Tag = ""

                            SubX = .SubItems.Add(.Name & ".5") 'LG
                            SubX.Text = ""
                            SubX.Tag = ""

                            SubX = .SubItems.Add(.Name & ".6") 'Grösse
                            ' Bytes are converted to MB with a floor of 0.01. For example,
                            ' 3,670,016 bytes shows "3.50 MB".
                            Dim grösse As Double = si_int / 1024 / 1024
                            If grösse < 0.01 Then grösse = 0.01
                            SubX.Text = Format(grösse, "#,##0.00") & " MB"
                            SubX.Tag = si_int
                            SubX.ForeColor = Color.Silver

                        End With
                        a4_LV.Items.Add(ListItem)
                        PaketeEinlesen += 1

                        Dim nPic As New PictureBox
                        ' Unlicensed packages get the adm_of image with tag lic_of. Packages
                        ' flagged "check" for LG or GAEB get pas_of when LG_PRG or LG_GAEB is
                        ' empty. Otherwise an update is preselected (akt_on) only when an
                        ' installed version is older than the available one. For example, 2.1
                        ' against 2.15 gives akt_on, and not-installed or up-to-date gives akt_of.
                        If InStr(lic_str, "," & LicInfo(0).Trim & ",", CompareMethod.Text) > 0 Then

                            If lg_prg_chk AndAlso LG_PRG = "" Then
                                nPic.Image = My.Resources.Res_Icons.pas_of
                                nPic.Tag = "pas_of"
                            ElseIf lg_gaeb_chk AndAlso LG_GAEB = "" Then
                                nPic.Image = My.Resources.Res_Icons.pas_of
                                nPic.Tag = "pas_of"
                            Else
                                If app_ver_dou = 0 OrElse app_ver_dou >= ver_dou Then
                                    nPic.Image = My.Resources.Res_Icons.akt_of
                                    nPic.Tag = "akt_of"
                                Else
                                    nPic.Image = My.Resources.Res_Icons.akt_on
                                    nPic.Tag = "akt_on"
                                End If
                            End If
                        Else
                            nPic.Image = My.Resources.Res_Icons.adm_of
                            nPic.Tag = "lic_of"
                        End If

                        AddHandler nPic.MouseClick, AddressOf Me.a4_MouseClick
                        ' The picture goes into column 0 of the row just added, found as the last
                        ' index.
                        a4_LV.AddEmbeddedControl(nPic, 0, a4_LV.Items.Count - 1)

                    Next

                End If

            Next
            .ResumeLayout()
        End With

        err = sFTPdisconnect("")

    End Function

    ''' <summary>
    ''' Walks every row and colours the size column. Silver means not selected, green means selected
    ''' with its zip already in PfadTmp, and Specialcolor means selected but still to download. Only
    ''' the Specialcolor rows add their numeric Tag byte count to the total.
    ''' </summary>
    Sub SummeBerechnen()
        On Error Resume Next

        Dim GesamtGröße As Long = 0

        Dim AktualisierungMöglich As Boolean = False

        a4_Download.Tag = "go"

        With a4_LV
            For i As Integer = 0 To .Items.Count - 1
                .Items(i).SubItems(6).ForeColor = Color.Silver
                Dim nPic As PictureBox = a4_LV.GetEmbeddedControl(0, i)
                If nPic IsNot Nothing Then
                    If nPic.Tag.ToString.ToLower = "akt_on".ToLower Then
                        AktualisierungMöglich = True
                        If File.Exists(PfadTmp & "\" & .Items(i).Tag.ToString) Then
                            .Items(i).SubItems(6).ForeColor = Color.Green
                        Else
                            ' The IsNumeric guard keeps a non-numeric Tag out of the total.
                            If IsNumeric(.Items(i).SubItems(6).Tag.ToString) Then GesamtGröße += CLng(.Items(i).SubItems(6).Tag.ToString)
                            .Items(i).SubItems(6).ForeColor = Specialcolor
                        End If
                    End If
                End If
            Next
        End With

        ' While anything remains to download, the download button and total are shown and But_fore
        ' stays disabled.
        If GesamtGröße > 0 Then
            a4_Download.Text = "Download starten ..."
            a4_Download.Visible = True
            a4_Summe.Visible = True
            Dim grösse As Double = GesamtGröße / 1024 / 1024
            If grösse < 0.01 Then grösse = 0.01
            a4_Summe.Text = Format(grösse, "#,##0.00") & " MB"
            a4_Summe.Tag = GesamtGröße
            But_fore.Enabled = False
        Else

            ' With nothing to download, But_fore is enabled only if at least one row is selected,
            ' which means every selected zip is already present.
            a4_Download.Visible = False
            a4_Summe.Visible = False
            But_fore.Enabled = AktualisierungMöglich
        End If

    End Sub

End Class
