''' <summary>
''' The jobs on the SFTP server stand-in (127.0.0.1:2222, folder web): proxy dialog, connection
''' test, licence list, package list and download. The tests unlock the component themselves.
''' </summary>
Public Class ServerTests

    ''' <summary>
    ''' This folder is read straight from disk to compare sizes and bytes with what the wizard lists
    ''' and downloads. Its files are the ones the download test fetches over SFTP as "web/...".
    ''' </summary>
    Private Const Web As String = "/home/bimeasy/web/"

    ''' <summary>
    ''' Page 4 behind both checks (licence holder nLic), reached with "weiter" from page 3; the
    ''' installed versions 0101 1.1 (older) and 0102 2.05 (current) are in the ETC version file.
    ''' </summary>
    Private Function Seite4(ByVal nLic As String, ByVal nLG As String, ByRef nMeldungen As List(Of String)) As Form_Wizard
        ' Neu leaves the component locked, and a locked component makes the connection fail, as
        ' the test with the failed unlock shows. Unlocking comes first for that reason.
        Chilkat.SFtp.Unlocked = True
        ' These values act as if the licence check had passed. nLG goes into LG_PRG, which changes
        ' the row symbols, as the two symbol tests show.
        LicOK = True : LicInfo(0) = nLic : LG_PRG = nLG
        ' The version file is written before the wizard opens, so that page 4 finds installed
        ' versions. It is deleted as soon as the list is built, so it does not outlive this call.
        Dim Stand As New INIunicode(Etc)
        Stand.WertSchreiben("0101", "Version", "1.1")
        Stand.WertSchreiben("0102", "Version", "2.05")
        Dim w As Form_Wizard = WizardZeigen()
        ' Setting TabNr to 3 by reflection skips the first pages. The click on weiter then moves
        ' to page 4 and loads the package list from the server.
        FeldSetzen(w, "TabNr", 3)
        ' Message boxes raised while the list loads are answered and handed back through
        ' nMeldungen. Callers then assert either none or a single one.
        nMeldungen = MitMeldungen(Sub() w.But_fore.PerformClick())
        File.Delete(Etc)
        Return w
    End Function

    ''' <summary>
    ''' The version file is named after the product and the program version, under the ETC folder of
    ''' the program data path.
    ''' </summary>
    Private ReadOnly Property Etc As String
        Get
            Return Allpl_PathProgramData & "/ETC/" & ProduktName & "." & ProgrammVersion
        End Get
    End Property

    ''' <summary>
    ''' Column 0 of each row holds a PictureBox whose Tag names the row's state (akt_on, akt_of,
    ''' pas_of, lic_of). The tests read that tag to tell which packages are selected.
    ''' </summary>
    Private Function Symbol(ByVal w As Form_Wizard, ByVal nRow As Integer) As PictureBox
        Return CType(w.a4_LV.GetEmbeddedControl(0, nRow), PictureBox)
    End Function

    Private Sub Klicken(ByVal w As Form_Wizard, ByVal nRow As Integer)
        ' The protected OnMouseClick is called through reflection with a left button, as a user's
        ' click on the symbol would.
        Aufruf(Symbol(w, nRow), "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0))
    End Sub

    <Fact>
    Public Sub ProxyWirdBeimSchliessenGespeichertUndBeimStartGelesen()
        Neu()
        Dim w As Form_Wizard = WizardZeigen()
        ' The proxy dialog opens modally from But_Proxy, so this timer fills it in while
        ' PerformClick waits. The timer stops on the first dialog it finds, so the dialog is
        ' filled in once.
        Dim t As New Timer With {.Interval = 200}
        Dim Verdeckt As Boolean = False
        AddHandler t.Tick, Sub()
                               For Each p As Form_Proxy In Application.OpenForms.OfType(Of Form_Proxy).ToList
                                   t.Stop()
                                   p.Radio2.Checked = True
                                   ' Maskiert types two texts of the same length and compares how
                                   ' they are drawn. Equal pictures mean the password box hides
                                   ' its text.
                                   Verdeckt = Maskiert(p.Password)
                                   p.Host.Text = "127.0.0.1" : p.Port.Text = "1080" : p.User.Text = "max" : p.Password.Text = "geheim"
                                   ' The dialog is closed with cancel, yet the settings file must
                                   ' still hold the values afterwards. Closing therefore has to
                                   ' save the fields either way.
                                   p.But_cancel.PerformClick()
                               Next
                           End Sub
        Try
            w.But_fore.PerformClick()
            t.Start()
            w.But_Proxy.PerformClick()
            ' Mono keeps a window's enabled state in its window system layer; a click on a disabled
            ' window goes nowhere.
            Dim XplatUI As Type = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUI")
            Assert.True(Verdeckt)
            ' Once the modal dialog has closed, the wizard must take clicks again. The internal
            ' XplatUI.IsEnabled is asked through reflection with the wizard's handle.
            Assert.True(CBool(XplatUI.GetMethod("IsEnabled", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public).Invoke(Nothing, {w.Handle})))
            Dim ini As New INIunicode(iniWindows.Pfad)
            ' With Radio2 checked, ProxyType is stored as "2". The password is not among the keys
            ' read back here.
            Assert.Equal({"2", "127.0.0.1", "1080", "max"}, {"ProxyType", "ProxyHost", "ProxyPort", "ProxyUser"}.Select(Function(k) ini.WertLesen("Settings", k)).ToArray)
        Finally
            t.Dispose()
            w.Dispose()
        End Try
        ' The globals are cleared and a new wizard is opened, to show that start-up reads the
        ' proxy settings back from the settings file.
        ProxyType = 0 : ProxyHost = "" : ProxyPort = "" : ProxyUser = ""
        WizardZeigen().Dispose()
        Assert.Equal({"2", "127.0.0.1", "1080", "max"}, {ProxyType.ToString, ProxyHost, ProxyPort, ProxyUser})
    End Sub

    <Fact>
    Public Sub TestenMeldetErfolgWennWebIniKommt()
        Neu()
        Chilkat.SFtp.Unlocked = True
        Using p As New Form_Proxy
            p.Show()
            ' A working connection gives exactly one message, the success text, and leaves no
            ' test.ini behind in PfadTmp.
            Assert.Equal({"Verbindungstest erfolgreich!"}, MitMeldungen(Sub() p.But_test.PerformClick()))
            Assert.False(File.Exists(PfadTmp & "/test.ini"))
        End Using
    End Sub

    <Fact>
    Public Sub TestenGesperrtOderFalschesPasswortMeldetFehlerMitProtokoll()
        Neu()
        Using p As New Form_Proxy
            p.Show()
            Dim Log As String = PfadTmp & "/FTPlog.txt"
            ' Locked component: the unlock fails; answering No opens nothing and asks nothing more.
            Dim m As List(Of String) = MitMeldungen(Sub() p.But_test.PerformClick(), True)
            Assert.Single(m)
            Assert.Contains("fehlgeschlagen!" & vbCrLf & "Protokoll anzeigen", m(0))
            ' FTPlog.txt in PfadTmp is written even when the unlock fails, and it names the lock.
            Assert.Contains("locked", File.ReadAllText(Log))
            ' Unlocked with a wrong password: the log tells of the login and hides the user name.
            Chilkat.SFtp.Unlocked = True
            sFTPpwd = "falsch-123"
            Assert.Contains("Protokoll anzeigen", MitMeldungen(Sub() p.But_test.PerformClick(), True).Single)
            Dim Text As String = File.ReadAllText(Log)
            Assert.Contains("AuthenticatePw", Text)
            ' The log from the failed login must not contain sFTPuser anywhere.
            Assert.DoesNotContain(sFTPuser, Text)
        End Using
    End Sub

    <Fact>
    Public Sub SeiteZweiVerlassenOhneLizenzlisteLehntAb()
        Neu()
        Chilkat.SFtp.Unlocked = True
        Dim w As Form_Wizard = WizardZeigen()
        Try
            w.But_fore.PerformClick()
            w.a2_LicTrue.Checked = True
            ' The single message must say there is no connection to the FTP server. The wizard
            ' then stays on page 2 and LicStrings stays empty.
            Assert.Contains("keine Verbindung zum FTP-Server", MitMeldungen(Sub() w.But_fore.PerformClick()).Single)
            Assert.Equal(2, Feld(w, "TabNr"))
            Assert.True(w.a2_Pan.Visible)
            Assert.Empty(LicStrings)
        Finally
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub PaketlisteMitGruppenVersionenSymbolenGroessenUndSumme()
        Neu()
        Dim m As List(Of String) = Nothing
        Dim w As Form_Wizard = Seite4("K1000", "", m)
        Try
            Assert.Empty(m)
            Assert.True(w.a4_LV.Visible)
            ' Each row is flattened to group header | name | installed version | server version |
            ' symbol tag, so one comparison covers the whole list.
            Dim Zeilen = w.a4_LV.Items.Cast(Of ListViewItem).Select(Function(i) String.Join("|", i.Group.Header, i.SubItems(1).Text, i.SubItems(2).Text, i.SubItems(3).Text, Symbol(w, i.Index).Tag)).ToArray
            ' The installed 1.1 shows as 1.1.0 and 2.05 as 2.0.5, and a package that is not
            ' installed shows ---. A newer server version starts the row as akt_on and an equal
            ' one as akt_of.
            Assert.Equal({"BIMeasy Grundlagen|Regeln und Attribute|1.1.0|1.2.0|akt_on",
                          "BIMeasy Grundlagen|Planvorlagen|2.0.5|2.0.5|akt_of",
                          "BIMeasy Grundlagen|Leistungsverzeichnis|---|1.1.0|pas_of",
                          "Bürostandard|Demoprojekt|---|1.0.0|lic_of",
                          "Bürostandard|Symbole|---|2.0.5|akt_of"}, Zeilen)
            ' This gives a package's file size on the server by its number, e.g. "0101" reads
            ' web0101.zip in the Web folder.
            Dim Groesse = Function(n As String) New FileInfo(Web & "web" & n & ".zip").Length
            ' The size column keeps the byte count in its Tag and shows it in megabytes with two
            ' decimals. The small 2102 archive shows as 0.01 MB.
            Assert.Equal(Groesse("2102"), CLng(w.a4_LV.Items(4).SubItems(6).Tag))
            Assert.Equal("0.01 MB", w.a4_LV.Items(4).SubItems(6).Text)
            ' Only row 0 starts selected, so the total equals the size of the 0101 archive. weiter
            ' stays disabled until a download has finished.
            Assert.Equal(Groesse("0101"), CLng(w.a4_Summe.Tag))
            Assert.False(w.But_fore.Enabled)
            ' Toggling: a licensed package joins the total, lic_of and pas_of stay off.
            For Each r As Integer In {1, 2, 3} : Klicken(w, r) : Next
            Assert.Equal({"akt_on", "akt_on", "pas_of", "lic_of"}, {0, 1, 2, 3}.Select(Function(r) CStr(Symbol(w, r).Tag)).ToArray)
            Assert.Equal(Groesse("0101") + Groesse("0102"), CLng(w.a4_Summe.Tag))
            ' Clicking both selected rows again deselects them. With nothing selected, the
            ' download button is hidden.
            Klicken(w, 0) : Klicken(w, 1)
            Assert.False(w.a4_Download.Visible)
            Assert.False(w.But_fore.Enabled)
        Finally
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub SymboleFolgenLizenznehmerUndListenprogramm()
        Neu()
        Dim m As List(Of String) = Nothing
        Dim w As Form_Wizard = Seite4("K2000", "/lg", m)
        Try
            ' Holder K2000 with "/lg" turns row 1 to lic_of and rows 2 and 3 to akt_of. Row 0
            ' stays akt_on and row 4 stays akt_of.
            Assert.Equal({"akt_on", "lic_of", "akt_of", "akt_of", "akt_of"}, {0, 1, 2, 3, 4}.Select(Function(r) CStr(Symbol(w, r).Tag)).ToArray)
        Finally
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub MinUeberDerSetupVersionLehntPaketeAb()
        Neu()
        ' A folder of its own holds a web.ini whose Setup section asks for Min=1.1. The file is
        ' written as UTF-16 (Encoding.Unicode).
        Dim Ordner As String = "/home/bimeasy/min-" & Guid.NewGuid.ToString("N")
        Directory.CreateDirectory(Ordner)
        File.WriteAllText(Ordner & "/web.ini", "[Setup]" & vbCrLf & "Min=1.1" & vbCrLf & "[0100]" & vbCrLf & "Name=Gruppe" & vbCrLf, Text.Encoding.Unicode)
        File.Copy(Web & "web0101.zip", Ordner & "/web0101.zip")
        ' The files are handed to the bimeasy account, the same account the SFTP login uses.
        Process.Start("chown", "-R bimeasy:bimeasy " & Ordner).WaitForExit()
        ' sFTPfolder is set after Neu, because Neu resets it to "web", and Seite4 then reads this
        ' folder.
        sFTPfolder = Ordner
        Dim m As List(Of String) = Nothing
        Dim w As Form_Wizard = Nothing
        Try
            w = Seite4("K1000", "", m)
            ' The refusal shows the minimum extended to three parts, 1.1 → 1.1.0, and no rows are
            ' listed.
            Assert.Contains("nicht zulässig", m.Single)
            Assert.Contains(">= 1.1.0", m.Single)
            Assert.Equal(0, w.a4_LV.Items.Count)
            Assert.False(w.a4_LV.Visible)
        Finally
            ' The ?. is needed because Seite4 may throw before w is assigned.
            w?.Dispose()
            Directory.Delete(Ordner, True)
        End Try
    End Sub

    <Fact>
    Public Sub OhneWebIniAufDemServerKeineListe()
        Neu()
        ' The folder holds no web.ini, which must give exactly one message and no visible list.
        sFTPfolder = "fehlt"
        Dim m As List(Of String) = Nothing
        Dim w As Form_Wizard = Seite4("K1000", "", m)
        Try
            Assert.Contains("Paketdefinition konnte nicht", m.Single)
            Assert.False(w.a4_LV.Visible)
        Finally
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub DownloadMitFortschrittKommtByteGenauAn()
        Neu()
        Dim m As List(Of String) = Nothing
        Dim w As Form_Wizard = Seite4("K1000", "", m)
        Dim ZeileImLauf As Boolean = False
        Try
            ' Selecting row 1 adds 0102 to the preselected 0101, so two archives are downloaded.
            Klicken(w, 1)
            ' This records whether the row bar, while being redrawn, ever sat inside the list view
            ' with the total bar visible, i.e. whether it showed during a transfer.
            AddHandler w.a4_PBrow.Invalidated, Sub() ZeileImLauf = ZeileImLauf OrElse (w.a4_PBrow.Parent Is w.a4_LV AndAlso w.A4_PBgesamt.Visible)
            Assert.Empty(MitMeldungen(Sub() w.a4_Download.PerformClick()))
            Assert.True(ZeileImLauf)
            ' The total bar's Tag reaching the selected total means every byte was counted.
            Assert.Equal(CLng(w.a4_Summe.Tag), CLng(w.A4_PBgesamt.Tag))
            For Each n As String In {"0101", "0102"}
                Assert.Equal(File.ReadAllBytes(Web & "web" & n & ".zip"), File.ReadAllBytes(PfadTmp & "/web" & n & ".zip"))
            Next
            Assert.False(File.Exists(PfadTmp & "/web2102.zip"))
            Assert.Equal(Drawing.Color.Green, w.a4_LV.Items(1).SubItems(6).ForeColor)
            ' A finished row's size turns green and the row's embedded bar is removed from column
            ' 6.
            Assert.Null(w.a4_LV.GetEmbeddedControl(6, 1))
            Assert.False(w.a4_Download.Visible)
            Assert.True(w.But_fore.Enabled)
            ' With a row bar but no cancel box the download runs to its end.
            Assert.True(sFTPServer.sFTPconnect(sFTPhost, sFTPport, sFTPuser, sFTPpwd, 0, "", "", "", ""))
            Assert.True(sFTPServer.sFTPdownload("web/web0101.zip", PfadTmp & "/ohne.zip", Drawing.Color.Red, w.a4_PBrow, Nothing, Nothing))
            sFTPServer.sFTPdisconnect()
            Assert.Equal(File.ReadAllBytes(Web & "web0101.zip"), File.ReadAllBytes(PfadTmp & "/ohne.zip"))
        Finally
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub AbbrechenStopptDownloadUndLoeschtTeildatei()
        Neu()
        Dim m As List(Of String) = Nothing
        Dim w As Form_Wizard = Seite4("K1000", "", m)
        Try
            Klicken(w, 1)
            ' The user's click on "Download abbrechen" as soon as the total bar moves.
            Dim Geklickt As Boolean = False
            ' During a run the download button acts as cancel. The handler waits for Tag to leave
            ' 0, i.e. for the first progress, and clicks only once.
            AddHandler w.A4_PBgesamt.Invalidated, Sub()
                                                      If Geklickt OrElse CLng(w.A4_PBgesamt.Tag) = 0 Then Exit Sub
                                                      Geklickt = True
                                                      w.a4_Download.PerformClick()
                                                  End Sub
            Assert.Empty(MitMeldungen(Sub() w.a4_Download.PerformClick()))
            Assert.True(Geklickt)
            ' The "cancel" tag marks the stopped run. Partial archives are deleted, the log shows
            ' Abort, and the total is unchanged because the packages stay selected.
            Assert.Equal("cancel", w.But_Fokus.Tag)
            Assert.Empty(Directory.GetFiles(PfadTmp, "web0*.zip"))
            Assert.Contains("Abort", File.ReadAllText(PfadTmp & "/FTPlog.txt"))
            Assert.Equal("Download starten ...", w.a4_Download.Text)
            Assert.Equal(New FileInfo(Web & "web0101.zip").Length + New FileInfo(Web & "web0102.zip").Length, CLng(w.a4_Summe.Tag))
            ' The connection drops during the next transfer: the partial archive goes and the
            ' packages stay to be downloaded.
            Dim Getrennt As Boolean = False
            ' The first handler stays attached but exits because Geklickt is already True. This
            ' one drops the connection as soon as the partial web0101.zip appears.
            AddHandler w.A4_PBgesamt.Invalidated, Sub()
                                                      If Getrennt OrElse Not File.Exists(PfadTmp & "/web0101.zip") Then Exit Sub
                                                      Getrennt = True
                                                      sFTPServer.sFTPdisconnect()
                                                  End Sub
            Assert.Empty(MitMeldungen(Sub() w.a4_Download.PerformClick()))
            Assert.True(Getrennt)
            Assert.Empty(Directory.GetFiles(PfadTmp, "web0*.zip"))
            Assert.Equal("Download starten ...", w.a4_Download.Text)
            ' weiter stays disabled because the download did not complete.
            Assert.False(w.But_fore.Enabled)
        Finally
            w.Dispose()
        End Try
    End Sub

End Class
