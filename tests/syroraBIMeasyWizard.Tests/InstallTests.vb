''' <summary>
''' Runs the install from page 4 to the finished copy with no server. Seite4 puts package archives
''' into PfadTmp, sets a licensed customer, opens page 4 and switches each package's row on through
''' the program's own click handler. Installieren then moves to page 5, starts copying and returns
''' the messages shown. Each test checks what the copy leaves in the folders held by the Allpl_
''' globals (package files, version INI entries, project entries, the error list or a stopped run)
''' and disposes the wizard in Finally. ZipCheck, ReplacePath and page 6 are also checked on their
''' own.
''' </summary>
Public Class InstallTests

    ''' <summary>
    ''' Page 4 behind the licence check for nKunde, with no BIMeasy package installed in the CAD
    ''' stand-in, the archives nPakete in PfadTmp as a download leaves them and their rows switched
    ''' on by the program's own toggling.
    ''' </summary>
    Private Function Seite4(ByVal nKunde As String, ParamArray nPakete() As String) As Form_Wizard
        Neu()
        For Each p As String In nPakete
            ' The archives go into PfadTmp under their own names, as a download leaves them, so
            ' the install finds them without the server.
            File.Copy("/home/bimeasy/web/" & p & ".zip", Path.Combine(PfadTmp, p & ".zip"))
        Next
        LicOK = True : LicInfo(0) = nKunde
        Chilkat.SFtp.Unlocked = True
        Dim w As Form_Wizard = WizardZeigen()
        FeldSetzen(w, "TabNr", 4)
        Aufruf(w, "Tabschaltung")
        For Each p As String In nPakete
            ' The row key is "item" plus the name from its fourth character on, e.g. "web0101"
            ' gives "item0101". The click goes to that row's picture in column 0.
            Aufruf(w, "a4_MouseClick", w.a4_LV.GetEmbeddedControl(0, w.a4_LV.Items.IndexOfKey("item" & p.Substring(3))), EventArgs.Empty)
        Next
        Return w
    End Function

    ''' <summary>
    ''' Next to page 5 and "Kopiervorgang starten"; returns the messages shown.
    ''' </summary>
    Private Function Installieren(ByVal w As Form_Wizard) As List(Of String)
        w.But_fore.PerformClick()
        ' Next runs outside MitMeldungen, so only messages raised by the copy are returned.
        Return MitMeldungen(Sub() w.A5_Kopieren.PerformClick())
    End Function

    <Fact>
    Public Sub InstallationKopiertPaketeLoeschtDelTxtUndSchreibtVersion()
        Dim w As Form_Wizard = Seite4("K1000", "web0101", "web2102")
        Try
            Dim Etc As String = Allpl_PathProgramData & "/ETC/BIMeasy/"
            Directory.CreateDirectory(Etc)
            Dim Alt As String = Guid.NewGuid.ToString
            ' The file's unique Guid text is later found under XDG_DATA_HOME/Trash/files, which
            ' shows the old file was moved to the trash, not deleted outright.
            File.WriteAllText(Etc & "alt.txt", Alt)
            Assert.Empty(Installieren(w))
            Assert.StartsWith("Regeln für BIMeasy", File.ReadAllText(Etc & "regeln.txt"))
            Assert.StartsWith("Symbolkatalog", File.ReadAllText(Allpl_PathNet & "/STD/BIMeasy/symbole.txt"))
            Assert.False(File.Exists(Etc & "alt.txt"))
            Assert.Contains(Alt, Directory.GetFiles(Environment.GetEnvironmentVariable("XDG_DATA_HOME") & "/Trash/files").Select(AddressOf File.ReadAllText))
            ' Each package's version is kept in a BIMeasy.2024 INI under its number: 0101 under
            ' ETC and 2102 under STD.
            Assert.Equal("1.2", New INIunicode(Allpl_PathProgramData & "/ETC/BIMeasy.2024").WertLesen("0101", "Version", "", 1024))
            Assert.Equal("2.05", New INIunicode(Allpl_PathNet & "/STD/BIMeasy.2024").WertLesen("2102", "Version", "", 1024))
            Assert.True(w.But_fore.Enabled)
            ' Back on page 4, version "1.2" shows as "1.2.0" and "2.05" as "2.0.5".
            w.But_back.PerformClick()
            Assert.Equal("1.2.0", w.a4_LV.Items("item0101").SubItems(2).Text)
            Assert.Equal("2.0.5", w.a4_LV.Items("item2102").SubItems(2).Text)
        Finally
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub StdVorlageWirdInPs000000EingetragenUndBeimUpdateNichtDoppelt()
        Dim w As Form_Wizard = Seite4("K1000", "web0102")
        Try
            Dim Deu As String = Allpl_PathNet & "/Std/ps000000.deu"
            File.WriteAllText(Deu, "Bestand".PadRight(50) & vbLf, Text.Encoding.Unicode)
            Assert.Empty(Installieren(w))
            ' The second click installs the same package again. The split shows the template line
            ' only once, and the trailing "" comes from the final LF.
            Assert.Empty(MitMeldungen(Sub() Aufruf(w, "A5_Kopieren_Click", w.A5_Kopieren, EventArgs.Empty)))
            Assert.Equal({"Bestand".PadRight(50), "BIMeasy Planvorlagen".PadRight(50), ""}, File.ReadAllText(Deu, Text.Encoding.Unicode).Split(ChrW(10)))
            Assert.StartsWith("Planvorlagen BIMeasy", File.ReadAllText(Allpl_PathNet & "/Std/ps000002.deu"))
            Assert.Empty(Directory.GetFiles(PfadTmp, "ps000000.*"))
        Finally
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub PrjEintragLegtProjektUeberPrjtoolAn()
        ' Customer K2000 with web2101 must add "BIMeasy Demo" to Project.Dat.xml exactly once and
        ' place readme.txt in its folder.
        Dim w As Form_Wizard = Seite4("K2000", "web2101")
        Try
            Assert.Empty(Installieren(w))
            Dim Dat As New Xml.XmlDocument
            Dat.Load(Allpl_PathNet & "/Prj/Project.Dat.xml")
            Assert.Single(Dat.SelectNodes("//Project[Name='BIMeasy Demo']").Cast(Of Xml.XmlNode))
            Assert.True(File.Exists(Allpl_PathNet & "/Prj/BIMeasy Demo.prj/readme.txt"))
        Finally
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub NichtGeschriebeneDateienStehenInDerFehlerliste()
        Dim w As Form_Wizard = Seite4("K1000", "web0101")
        Dim Etc As String = Allpl_PathProgramData & "/ETC/BIMeasy"
        Try
            ' Folders stand where the package's file and the version file are to be written.
            Directory.CreateDirectory(Etc & "/regeln.txt")
            Directory.CreateDirectory(Etc & ".2024")
            Assert.Empty(Installieren(w))
            ' Write failures go to A5_error, not to messages, so Installieren returns none. Column
            ' 1 holds the paths in write order: the package file first, then the version file.
            Dim Fehler As String() = w.A5_error.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text).ToArray
            Assert.Equal(2, Fehler.Length)
            Assert.EndsWith("regeln.txt", Fehler(0))
            Assert.EndsWith("BIMeasy.2024", Fehler(1))
        Finally
            Directory.Delete(Etc & ".2024")
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub StoppHaeltZwischenDenDateienUndBietetKopierenWiederAn()
        Dim w As Form_Wizard = Seite4("K1000", "web2102")
        Try
            ' Stop is clicked while the package's first file (etc/BIMeasy/versteckt.txt) is copied.
            AddHandler w.A5_SubLabel.TextChanged, Sub() If w.A5_SubLabel.Text <> "" Then w.A5_Stoppen.PerformClick()
            Assert.Empty(Installieren(w))
            Assert.True(File.Exists(Allpl_PathProgramData & "/ETC/BIMeasy/versteckt.txt"))
            Assert.False(File.Exists(Allpl_PathNet & "/STD/BIMeasy/symbole.txt"))
            Assert.False(File.Exists(Allpl_PathNet & "/STD/BIMeasy.2024"))
            ' After the stop, Copy is offered again, Stop is hidden and Next stays off.
            Assert.True(w.A5_Kopieren.Visible)
            Assert.False(w.A5_Stoppen.Visible)
            Assert.False(w.But_fore.Enabled)
        Finally
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ZipCheckErkenntAbgebrochenenDownload()
        Dim tmp As String = Neu()
        Dim Heil As String = Path.Combine(tmp, "web0101.zip"), Kaputt As String = Path.Combine(tmp, "web0102.zip")
        File.Copy("/home/bimeasy/web/web0101.zip", Heil)
        Dim b() As Byte = File.ReadAllBytes(Heil)
        ' The broken archive is the first half of the good one's bytes. ZipCheck returns 1 for the
        ' good archive and a negative value for the broken one.
        File.WriteAllBytes(Kaputt, b.Take(b.Length \ 2).ToArray)
        Assert.Equal(1, ZipServer.ZipCheck(Heil, "", tmp))
        Assert.True(ZipServer.ZipCheck(Kaputt, "", tmp) < 0)
    End Sub

    <Fact>
    Public Sub ReplacePath_FaelleAusDenKommentaren()
        Dim Datei As String = Path.Combine(Neu(), "datei")
        File.WriteAllText(Datei, "")
        Using w As New Form_Wizard
            ' The five entries are status, file name, target folder, relative path and full
            ' target. "c:\src" matches "C:\Src" regardless of case, and the target's trailing "\"
            ' is not doubled.
            Assert.Equal({"ok", "a.txt", "D:\Dst\Sub", "Sub\a.txt", "D:\Dst\Sub\a.txt"}, w.ReplacePath("C:\Src\Sub\a.txt", "c:\src", "D:\Dst\"))
            Dim r As Array = w.ReplacePath("Sub\a.txt", "", PfadTmp, True)
            Assert.Equal("ok", r(0))
            Assert.True(Directory.Exists(PfadTmp & "/Sub"))
            ' The target base is a file, so the status is Nothing, while r(4) still holds the
            ' combined path.
            r = w.ReplacePath("Sub\a.txt", "", Datei, True)
            Assert.Null(r(0))
            Assert.Equal(Datei & "\Sub\a.txt", r(4))
        End Using
    End Sub

    <Fact>
    Public Sub Seite6ZeigtAbschiedstextUndEndeSchliesst()
        Neu()
        LicOK = True : LicInfo(0) = "K1000"
        Dim w As Form_Wizard = WizardZeigen()
        Try
            FeldSetzen(w, "TabNr", 6)
            Aufruf(w, "Tabschaltung")
            Assert.True(w.a6_Pan.Visible)
            Assert.False(w.But_fore.Enabled)
            Assert.StartsWith("Installation abgeschlossen", w.a6_LV.Groups(0).Header)
            Dim Text As String = String.Join(" ", w.a6_LV.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
            Assert.Contains("Pakete von " & ProduktName, Text)
            ' No "%" is left on page 6, and Ende disposes the form.
            Assert.DoesNotContain("%", Text)
            Assert.Equal("Ende", w.But_cancel.Text)
            w.But_cancel.PerformClick()
            Assert.True(w.IsDisposed)
        Finally
            w.Dispose()
        End Try
    End Sub

End Class
