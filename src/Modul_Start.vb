Imports System.IO
Imports System.Text

Module Modul_Start

    Public Schriftgroesse As Double = 1.0
    ''' <summary>
    ''' The bars' and highlights' colour, as the designer files set it.
    ''' </summary>
    Public Specialcolor As Color = Color.FromArgb(255, 139, 0)

    ''' <summary>
    ''' The CAD program's version this wizard installs for; it names its registry key, the licence
    ''' list on the server and the installed-version files.
    ''' </summary>
    Public ProgrammVersion As String = "2024"
    Public ProgrammName As String = "BIMeasy Wizard"
    Public ProgrammKurz As String = "BIMeasyWizard"
    Public ProduktName As String = "BIMeasy"
    Public ProduktKurz As String = "BIMEASY"
    Public HerstellerName As String = "syrora"

    Public PfadTmp As String = Path.Combine(Path.GetTempPath(), ProgrammKurz)
    Public PfadSystem As String = Environment.GetFolderPath(Environment.SpecialFolder.System)
    ''' <summary>
    ''' The settings file: [Settings] holds the server (sFTP*), the proxy (Proxy*) and the licence
    ''' entry.
    ''' </summary>
    Public iniWindows As New INIunicode(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), HerstellerName, ProgrammKurz & ".ini"))

    Public ProxyType As Integer = 0
    Public ProxyHost As String = ""
    Public ProxyPort As String = ""
    Public ProxyUser As String = ""
    Public ProxyPassword As String = ""

    Public sFTPhost As String = "sftp.vendor.example"
    Public sFTPport As Integer = 22
    Public sFTPuser As String = ""
    Public sFTPpwd As String = ""
    Public sFTPfolder As String = ""

    ''' <summary>
    ''' Serial number to the rest of its line in the licence list; LicInfo holds the matched
    ''' licence: 0 holder id, 1 serial, 2 code, 3 to 5 licensee lines, 6 type and count.
    ''' </summary>
    Public LicStrings As New Dictionary(Of String, String)
    Public LicInfo() As String = {"", "", "", "", "", "", ""}
    Public LicOK As Boolean = False

    Public Allpl_Version As String = ""
    Public Allpl_Handle As Integer = 0
    Public Allpl_PathProgram As String = ""
    Public Allpl_PathProgramData As String = ""
    Public Allpl_PathNet As String = ""
    Public Allpl_PathData As String = ""
    Public Allpl_PathUser As String = ""
    Public Allpl_PathPrjDat As String = ""
    Public Allpl_64isBit As Boolean = True
    Public Allpl_Admin As Boolean = False
    Public Allpl_Workgroup As Boolean = False
    Public Allpl_WorkgroupCheckedOut As Boolean = False
    Public Allpl_NameMachine As String = ""
    Public Allpl_NameUser As String = ""
    Public Allpl_ErrInfo As String = ""

    ''' <summary>
    ''' The list tool's folders, from its installation record HKLM\SOFTWARE\syrora\ListenGenerator
    ''' (values PRG, DATA, AE, GAEB, Version); empty when it is not installed.
    ''' </summary>
    Public LG_PRG As String = ""
    Public LG_DATA As String = ""
    Public LG_AE As String = ""
    Public LG_GAEB As String = ""
    Public LG_Version As String = ""

    Public Sub Main()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf sFTPServer.sFTPeventHandler
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Directory.CreateDirectory(PfadTmp)
        If File.Exists(Path.Combine(Application.StartupPath, "Help.pdf")) Then File.Copy(Path.Combine(Application.StartupPath, "Help.pdf"), Path.Combine(PfadTmp, "Help.pdf"), True)

        sFTPhost = iniWindows.WertLesen("Settings", "sFTPhost", sFTPhost, 1024)
        Dim ts As String = iniWindows.WertLesen("Settings", "sFTPport", "", 1024)
        If IsNumeric(ts) Then sFTPport = CInt(ts)
        sFTPuser = iniWindows.WertLesen("Settings", "sFTPuser", sFTPuser, 1024)
        sFTPpwd = iniWindows.WertLesen("Settings", "sFTPpwd", sFTPpwd, 1024)
        sFTPfolder = iniWindows.WertLesen("Settings", "sFTPfolder", sFTPfolder, 1024)

        PfadeLesen()

        Application.Run(New Form_Wizard)
    End Sub

    ''' <summary>
    ''' Fills the CAD program's folders (Allpl_*) and the list tool's (LG_*).
    ''' </summary>
    Public Sub PfadeLesen()
        Allpl_Version = ProgrammVersion
        GetAllplanPath(ProgrammVersion, False, True, Allpl_PathProgram, Allpl_PathProgramData, Allpl_PathNet, Allpl_PathData, Allpl_PathUser, Allpl_PathPrjDat,
                       Allpl_64isBit, Allpl_Admin, Allpl_Workgroup, Allpl_NameMachine, Allpl_NameUser, Allpl_ErrInfo, Allpl_WorkgroupCheckedOut, PfadTmp)

        Dim Reg As New INIRegistry
        Dim Schluessel As String = "SOFTWARE\" & HerstellerName & "\ListenGenerator"
        Try
            LG_PRG = Reg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, Schluessel, "PRG", "")
            LG_DATA = Reg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, Schluessel, "DATA", "")
            LG_AE = Reg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, Schluessel, "AE", "")
            LG_GAEB = Reg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, Schluessel, "GAEB", "")
            LG_Version = Reg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, Schluessel, "Version", "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Replaces %Name% placeholders in any case: with nNamen the program's names, with nOrdner the
    ''' special folders and the CAD program's and list tool's folders. An unknown %X% stays.
    ''' </summary>
    Public Function ReplaceStrings(ByVal nText As String, ByVal nNamen As Boolean, ByVal nOrdner As Boolean) As String
        Dim Werte As New List(Of KeyValuePair(Of String, String))
        If nNamen Then
            Werte.Add(New KeyValuePair(Of String, String)("ProgrammVersion", ProgrammVersion))
            Werte.Add(New KeyValuePair(Of String, String)("HerstellerName", HerstellerName))
            Werte.Add(New KeyValuePair(Of String, String)("ProduktName", ProduktName))
            Werte.Add(New KeyValuePair(Of String, String)("ProduktKurz", ProduktKurz))
            Werte.Add(New KeyValuePair(Of String, String)("ProgrammName", ProgrammName))
            Werte.Add(New KeyValuePair(Of String, String)("ProgrammKurz", ProgrammKurz))
        End If
        If nOrdner Then
            For Each Ordner As Environment.SpecialFolder In {Environment.SpecialFolder.ApplicationData, Environment.SpecialFolder.CommonDesktopDirectory,
                    Environment.SpecialFolder.CommonDocuments, Environment.SpecialFolder.ProgramFiles, Environment.SpecialFolder.ProgramFilesX86,
                    Environment.SpecialFolder.System, Environment.SpecialFolder.SystemX86, Environment.SpecialFolder.Windows}
                Werte.Add(New KeyValuePair(Of String, String)(Ordner.ToString, Environment.GetFolderPath(Ordner)))
            Next
            Werte.Add(New KeyValuePair(Of String, String)("PRG", Allpl_PathProgram & "\PRG"))
            Werte.Add(New KeyValuePair(Of String, String)("HOT", Allpl_PathProgram & "\HOT"))
            Werte.Add(New KeyValuePair(Of String, String)("MENU", Allpl_PathProgram & "\MENU"))
            Werte.Add(New KeyValuePair(Of String, String)("ETC", Allpl_PathProgramData & "\ETC"))
            Werte.Add(New KeyValuePair(Of String, String)("STD", Allpl_PathNet & "\STD"))
            Werte.Add(New KeyValuePair(Of String, String)("PRJ", Allpl_PathNet & "\Prj"))
            Werte.Add(New KeyValuePair(Of String, String)("lgPRG", LG_PRG))
            Werte.Add(New KeyValuePair(Of String, String)("lgVORL", LG_DATA))
            Werte.Add(New KeyValuePair(Of String, String)("lgATTRIB", LG_AE))
            Werte.Add(New KeyValuePair(Of String, String)("lgGAEB", LG_GAEB))
        End If
        ReplaceStrings = nText
        For Each Wert As KeyValuePair(Of String, String) In Werte
            ReplaceStrings = Replace(ReplaceStrings, "%" & Wert.Key & "%", Wert.Value, 1, -1, CompareMethod.Text)
        Next
    End Function

    ''' <summary>
    ''' Shortens a path to fit nWidth less nRand pixels, measured with the AutoSize label nLabel:
    ''' folders after the first part give way to "..." from the left, e.g. "C:\A\B\C\d.txt" becomes
    ''' "C:\...\C\d.txt"; if even "first\...\last" is too wide, the end is cut.
    ''' </summary>
    Public Function PathShorten(ByVal nPath As String, ByVal nWidth As Integer, ByVal nFont As Font, ByVal nLabel As Label, ByVal nRand As Integer) As String
        PathShorten = nPath
        If nPath = "" Then Exit Function
        nLabel.Font = nFont
        nLabel.Text = nPath
        If nLabel.Width <= nWidth - nRand Then Exit Function
        Dim Teile As New List(Of String)(Split(nPath, "\"))
        Do While Teile.Count > 2
            Teile.RemoveAt(1)
            PathShorten = Teile(0) & "\...\" & String.Join("\", Teile.GetRange(1, Teile.Count - 1))
            nLabel.Text = PathShorten
            If nLabel.Width <= nWidth - nRand Then Exit Function
        Loop
        Do While PathShorten.Length > 4
            PathShorten = Strings.Left(PathShorten, PathShorten.Length - 4) & "..."
            nLabel.Text = PathShorten
            If nLabel.Width <= nWidth - nRand Then Exit Function
        Loop
    End Function

    ''' <summary>
    ''' Waits nSeconds while the forms keep answering.
    ''' </summary>
    Public Sub ZeitWarten(ByVal nSeconds As Double)
        AllplanWait(nSeconds)
    End Sub

    ''' <summary>
    ''' Ends the wizard at once.
    ''' </summary>
    Public Sub beenden()
        End
    End Sub

    ''' <summary>
    ''' Writes or appends nText, as UTF-16 when nUnicode is set, otherwise in the system's code page.
    ''' Returns False when the file cannot be written.
    ''' </summary>
    Public Function txt_WriteAll(ByVal nFile As String, ByVal nText As String, ByVal nAppend As Boolean, ByVal nUnicode As Boolean) As Boolean
        Try
            Using w As New StreamWriter(nFile, nAppend, If(nUnicode, Encoding.Unicode, Encoding.Default))
                w.Write(nText)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads a whole text file (a byte order mark wins over nUnicode); "" when it cannot be read.
    ''' </summary>
    Public Function txt_ReadAll(ByVal nFile As String, ByVal nUnicode As Boolean) As String
        Try
            Return File.ReadAllText(nFile, If(nUnicode, Encoding.Unicode, Encoding.Default))
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Module
