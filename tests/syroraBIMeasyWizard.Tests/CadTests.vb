Imports System.Text

''' <summary>
''' The CAD program's folders as GetAllplanPath reads them from the stand-in of the run folder
''' (its files are changed for a branch and restored), the start-up checks, page 3 with the
''' licence entry, ReplaceStrings and the settings report.
''' </summary>
Public Class CadTests

    ''' <summary>
    ''' The expected folders below are built by plain concatenation on this absolute path, so they
    ''' match only if the read keeps the same separators, e.g. Cad &amp; "/Net\Prj" with both "/"
    ''' and "\".
    ''' </summary>
    Private ReadOnly Cad As String = Path.Combine(Path.GetFullPath(RunDir), "cad")
    ''' <summary>
    ''' Tests that rewrite this file first keep its old text and write it back in Finally, so later
    ''' tests read the original settings.
    ''' </summary>
    Private ReadOnly NetManager As String = Path.Combine(Cad, "ProgramData/ETC/NetManager.xml")

    ''' <summary>
    ''' GetAllplanPath into the globals, as PfadeLesen calls it, with its result.
    ''' </summary>
    Private Function Lesen(Optional ByVal Version As String = Nothing) As Integer
        ' The tests read the results from the Allpl_ globals after this call. If(Version,
        ' ProgrammVersion) lets a test ask for another version, while Nothing reads the program's
        ' own.
        Return GetAllplanPath(If(Version, ProgrammVersion), False, True, Allpl_PathProgram, Allpl_PathProgramData, Allpl_PathNet, Allpl_PathData, Allpl_PathUser, Allpl_PathPrjDat,
                              Allpl_64isBit, Allpl_Admin, Allpl_Workgroup, Allpl_NameMachine, Allpl_NameUser, Allpl_ErrInfo, Allpl_WorkgroupCheckedOut, PfadTmp)
    End Function

    Private Sub Seite3(ByVal w As Form_Wizard)
        ' The licence globals are set before the page switch, so page 3 is built for a licensed
        ' customer.
        LicOK = True : LicInfo(0) = "K1000"
        FeldSetzen(w, "TabNr", 3)
        Aufruf(w, "Tabschaltung")
    End Sub

    <Fact>
    Public Sub GetAllplanPath_LiestOrdnerDesPlatzhalters()
        Neu()
        ' A result of 1 means the folders were read. The project data folder is the Net folder
        ' plus "\Prj", and Project.Dat.xml must be there because prjtool reads that file.
        Assert.Equal(1, Lesen())
        Assert.Equal({Cad & "/Program", Cad & "/ProgramData", Cad & "/Net", Cad & "/Data", Cad & "/Net\Prj"},
                     {Allpl_PathProgram, Allpl_PathProgramData, Allpl_PathNet, Allpl_PathData, Allpl_PathPrjDat})
        Assert.True(File.Exists(Allpl_PathPrjDat & "\Project.Dat.xml"))
        Assert.False(Allpl_Workgroup)
        ' A version without registry key gives 0 and leaves the folders alone.
        Assert.Equal(0, Lesen("2019"))
        Assert.Equal(Cad & "/Program", Allpl_PathProgram)
    End Sub

    <Fact>
    Public Sub GetAllplanPath_NetManagerXmlLegtAblageFest()
        Neu()
        Dim Alt As String = File.ReadAllText(NetManager)
        Try
            ' With well-formed XML the Path element becomes the Net folder, and Active 0 keeps the
            ' workgroup off (compare the workgroup test, which sets Active 1).
            File.WriteAllText(NetManager, "<?xml version=""1.0""?><AllplanNetManagerSettings><Path>\\srv\daten\Net</Path><Active>0</Active></AllplanNetManagerSettings>")
            Assert.Equal(1, Lesen())
            Assert.Equal("\\srv\daten\Net", Allpl_PathNet)
            ' No valid XML: the tags are cut out of the text.
            File.WriteAllText(NetManager, "<Path>Z:\Netz\Net</Path><Active>0</Active>")
            Assert.Equal(1, Lesen())
            ' The text-cut path is checked through the derived folder: "Z:\Netz\Net" plus "\Prj".
            Assert.Equal("Z:\Netz\Net\Prj", Allpl_PathPrjDat)
        Finally
            File.WriteAllText(NetManager, Alt)
        End Try
    End Sub

    <Fact>
    Public Sub GetAllplanPath_CheckedOutDatErsetztAblage()
        Neu()
        Dim Basis As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Nemetschek")
        ' Angelegt records whether this test creates the base folder, so Finally deletes the whole
        ' tree only in that case and never a folder that was there before.
        Dim Angelegt As Boolean = Not Directory.Exists(Basis)
        Dim Datei As String = Path.Combine(Basis, "Allplan", ProgrammVersion, "CheckedOut.dat")
        Directory.CreateDirectory(Path.GetDirectoryName(Datei))
        Try
            ' The file is UTF-16 with a trailing line break, and the expected
            ' "/tmp/ausgecheckt/Net\Prj" shows the break is dropped before "\Prj" is added.
            File.WriteAllText(Datei, "/tmp/ausgecheckt/Net" & vbCrLf, Encoding.Unicode)
            Assert.Equal(1, Lesen())
            Assert.Equal("/tmp/ausgecheckt/Net\Prj", Allpl_PathPrjDat)
            ' A UNC share is looked up over WMI, which is missing here: the folder stays.
            File.WriteAllText(Datei, "\\srv\daten\Net", Encoding.Unicode)
            Assert.Equal(1, Lesen())
            Assert.Equal(Cad & "/Net", Allpl_PathNet)
            Assert.False(Allpl_WorkgroupCheckedOut)
        Finally
            File.Delete(Datei)
            If Angelegt Then Directory.Delete(Basis, True)
        End Try
    End Sub

    <Fact>
    Public Sub GetAllplanPath_ArbeitsgruppeMitBenutzerVonPutuser()
        Neu()
        Dim Alt As String = File.ReadAllText(NetManager)
        ' The user.cfg written here is the file putuser reads from <Net>\Net, so the user list
        ' reaches the wizard through putuser -o.
        Dim Cfg As String = Path.Combine(Cad, "Net/Net/")
        Dim Ich As String = Environment.UserName
        Dim w As Form_Wizard = Nothing
        Try
            ' Only Active is changed to 1, which switches the read to the workgroup branch.
            File.WriteAllText(NetManager, Alt.Replace("<Active>0</Active>", "<Active>1</Active>"))
            ' The machine name expected later, "master", is the first part of this data.cfg line.
            File.WriteAllText(Cfg & "data.cfg", "master\daten\Net" & vbCrLf, Encoding.Unicode)
            ' Two users in putuser's six-field form. The second carries Environment.UserName, so
            ' its row gives Allpl_NameUser and, from its sixth field, Allpl_PathUser.
            File.WriteAllText(Cfg & "user.cfg", "1|planer|1|planer|0|\\master\daten\Net\Usr\planer" & vbCrLf &
                              "2|" & Ich & "|0|" & Ich & "|0|\\master\daten\Net\Usr\" & Ich & vbCrLf, Encoding.Unicode)
            ' PfadeLesen runs instead of Lesen so the whole read the program uses at start-up is
            ' exercised.
            PfadeLesen()
            Assert.True(Allpl_Workgroup)
            ' In a workgroup the project data folder is Net\Net, not Net\Prj.
            Assert.Equal(Cad & "/Net\Net", Allpl_PathPrjDat)
            Assert.Equal({"master", Ich, "\\master\daten\Net\Usr\" & Ich}, {Allpl_NameMachine, Allpl_NameUser, Allpl_PathUser})
            Assert.False(Allpl_Admin)
            w = WizardZeigen()
            ' The z04 row on page 3 reports the workgroup as "Ja".
            Assert.Equal("Ja", w.a3_LV.Items("z04").SubItems(2).Text)
        Finally
            File.WriteAllText(NetManager, Alt)
            File.Delete(Cfg & "data.cfg")
            File.Delete(Cfg & "user.cfg")
            If w IsNot Nothing Then w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub VerwaisteSperrdateienWerdenOhneWarnungEntfernt()
        Neu()
        ' Both lock names in Net/Prj, one with and one without the leading "N", are expected to be
        ' deleted while the wizard shows, without any message.
        Dim Sperren As String() = {Path.Combine(Cad, "Net/Prj/N0001.lck"), Path.Combine(Cad, "Net/Prj/0002.lck")}
        For Each s As String In Sperren
            File.WriteAllText(s, "")
        Next
        Dim w As Form_Wizard = Nothing
        Try
            Assert.Empty(MitMeldungen(Sub() w = WizardZeigen()))
            Assert.True(w.Visible)
            Assert.False(Sperren.Any(Function(s) File.Exists(s)))
        Finally
            For Each s As String In Sperren
                File.Delete(s)
            Next
            If w IsNot Nothing Then w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub AusgecheckterRechnerWirdGemeldet()
        Neu()
        ' The flags are set straight after Neu without a read, so only the start-up check sees a
        ' checked-out workgroup.
        Allpl_Workgroup = True : Allpl_WorkgroupCheckedOut = True
        Dim w As Form_Wizard = Nothing
        Try
            ' Exactly one message is expected, and the wizard is shown anyway.
            Assert.Contains("ausgecheckt", MitMeldungen(Sub() w = WizardZeigen()).Single)
            Assert.True(w.Visible)
            Assert.Equal("Ja (ausgecheckt)", w.a3_LV.Items("z04").SubItems(2).Text)
        Finally
            Allpl_WorkgroupCheckedOut = False
            If w IsNot Nothing Then w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Seite3ZeigtOrdnerMitSymbolenUndWebKnopf()
        Neu()
        ' The long suffix makes the Net path too wide for column 2, so row 2 must be shortened to
        ' the root, "\...\" and the last two parts.
        Allpl_PathNet &= "\ein\sehr\langer\Unterordner\der\nicht\in\die\Spalte\der\Seite\passt\Net"
        LG_PRG = "" : LG_DATA = "" : LG_AE = "" : LG_GAEB = ""
        Dim w As Form_Wizard = WizardZeigen()
        Try
            Seite3(w)
            Assert.True(w.a3_Pan.Visible)
            For r As Integer = 0 To 2
                Dim Zelle As ListViewItem.ListViewSubItem = w.a3_LV.Items(r).SubItems(2)
                ' Each of rows 0 to 2 has an icon in column 1 that carries the cell's Tag and
                ' starts where column 0 ends.
                Dim Symbol As Control = w.a3_LV.GetEmbeddedControl(1, r)
                Assert.Equal(Zelle.Tag, Symbol.Tag)
                Assert.Equal(w.a3_LV.Columns(0).Width, Symbol.Left)
                Assert.True(Symbol.Visible)
            Next
            Assert.Equal(Allpl_PathProgram & "\PRG", w.a3_LV.Items(0).SubItems(2).Text)
            Dim Kurz As String = w.a3_LV.Items(2).SubItems(2).Text
            Assert.StartsWith(Cad & "/Net\...\", Kurz)
            Assert.EndsWith("\passt\Net", Kurz)
            Assert.True(TextRenderer.MeasureText(Kurz, w.a3_LV.Font).Width < w.a3_LV.Columns(2).Width)
            Assert.Equal("Nein", w.a3_LV.Items("z04").SubItems(2).Text)
            ' Row 5 has no icon.
            Assert.Null(w.a3_LV.GetEmbeddedControl(1, 5))
            Assert.True(w.a3_LGweb.Visible)
        Finally
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub FalscheOderLeereEingabeWirdAbgelehnt()
        Neu()
        ' A serial with an empty code: no entry can match it.
        LicStrings.Add("S-100", vbTab & "K1000")
        Dim w As Form_Wizard = WizardZeigen()
        Try
            Seite3(w)
            ' Four inputs: a wrong code, an empty serial, an empty code and an unknown serial.
            ' Each one must clear LicOK, disable Next and empty rows 12 to 15.
            For Each Eingabe As String() In New String()() {({"S-100", "falsch"}), ({"", "falsch"}), ({"S-100", ""}), ({"S-999", "x"})}
                ' LicOK and rows 12 to 15 are set again before each input, so the assertions prove
                ' that this input cleared them and not an earlier one.
                LicOK = True
                For r As Integer = 12 To 15
                    w.a3_LV.Items(r).SubItems(2).Text = "alt"
                Next
                w.a3_SN.Text = Eingabe(0) : w.a3_FC.Text = Eingabe(1)
                Assert.False(LicOK)
                Assert.False(w.But_fore.Enabled)
                Assert.True(Enumerable.Range(12, 4).All(Function(r) w.a3_LV.Items(r).SubItems(2).Text = ""))
            Next
            ' A rejected input writes no LicenseID to the INI.
            Assert.Equal("", iniWindows.WertLesen("Settings", "LicenseID", "", 1024))
            Assert.True(Maskiert(w.a3_FC))
            Assert.False(Maskiert(w.a3_SN))
            ' Hovering PWDview removes the mask (PasswordChar 0), and leaving it restores "*".
            Aufruf(w.PWDview, "OnMouseEnter", EventArgs.Empty)
            Assert.Equal(ChrW(0), w.a3_FC.PasswordChar)
            Aufruf(w.PWDview, "OnMouseLeave", EventArgs.Empty)
            Assert.Equal("*"c, w.a3_FC.PasswordChar)
        Finally
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ReplaceStrings_NamenOderOrdnerInJederSchreibweise()
        Neu()
        ' Placeholders in mixed case. With names only (True, False), %produktname% is replaced.
        ' With folders only, %PRG% and %Std% become program\PRG and Net\STD. %Unbekannt% stays in
        ' both.
        Dim Text As String = "%produktname%|%PRG%|std\%Std%|%Unbekannt%"
        Assert.Equal(ProduktName & "|%PRG%|std\%Std%|%Unbekannt%", ReplaceStrings(Text, True, False))
        Assert.Equal("%produktname%|" & Allpl_PathProgram & "\PRG|std\" & Allpl_PathNet & "\STD|%Unbekannt%", ReplaceStrings(Text, False, True))
    End Sub

    <Fact>
    Public Sub FirmennameSchreibtEinstellungsbericht()
        Neu()
        Dim w As Form_Wizard = WizardZeigen()
        Try
            ' Clicking Adr1 writes Settings.txt in PfadTmp.
            Aufruf(w.Adr1, "OnClick", EventArgs.Empty)
            Dim Datei As String = Path.Combine(PfadTmp, "Settings.txt")
            ' FF FE is the UTF-16 little-endian byte order mark.
            Assert.Equal(New Byte() {&HFF, &HFE}, File.ReadAllBytes(Datei).Take(2))
            ' Each line is split at its first colon into a name and a trimmed value. ToDictionary
            ' throws on a repeated name, so this also checks that each name appears once.
            Dim Werte As Dictionary(Of String, String) = File.ReadAllLines(Datei, Encoding.Unicode).Where(Function(z) z <> "").
                ToDictionary(Function(z) z.Substring(0, z.IndexOf(":")), Function(z) z.Substring(z.IndexOf(":") + 1).Trim)
            Assert.Equal(37, Werte.Count)
            For Each Name As String In {"ProgrammVersion", "HerstellerName", "ProduktName", "ProduktKurz", "ProgrammName", "ProgrammKurz", "ApplicationData",
                    "CommonDesktopDirectory", "CommonDocuments", "ProgramFiles", "ProgramFilesX86", "System", "SystemX86", "Windows",
                    "PRG", "HOT", "MENU", "ETC", "STD", "PRJ", "lgPRG", "lgVORL", "lgATTRIB", "lgGAEB"}
                ' & "" turns a Nothing result into "" so it can equal an empty value in the
                ' report.
                Assert.Equal(ReplaceStrings("%" & Name & "%", True, True) & "", Werte("%" & Name & "%"))
            Next
            Assert.Equal({ProduktName, Allpl_PathNet & "\STD"}, {Werte("%ProduktName%"), Werte("%STD%")})
            ' The 13 Allpl_ entries are compared with the globals; the Booleans are compared as
            ' their ToString text, "True" or "False".
            Assert.Equal({ProgrammVersion, Allpl_PathProgram, Allpl_PathProgramData, Allpl_PathNet, Allpl_PathData, Allpl_PathUser, Allpl_PathPrjDat,
                          Allpl_64isBit.ToString, Allpl_Admin.ToString, Allpl_Workgroup.ToString, Allpl_WorkgroupCheckedOut.ToString, Allpl_NameMachine, Allpl_NameUser},
                         {"Version", "PathProgram", "PathProgramData", "PathNet", "PathData", "PathUser", "PathPrjDat", "64isBit", "Admin", "Workgroup",
                          "WorkgroupCheckedOut", "NameMachine", "NameUser"}.Select(Function(n) Werte("Allpl_" & n)))
        Finally
            w.Dispose()
        End Try
    End Sub

End Class
