Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports System.Xml
Imports System.Diagnostics


''' <summary>
''' Reads the CAD application's registry, NetManager.xml, checked-out and workgroup files to work
''' out its folders, mode and user.
''' </summary>
Module Modul_AllplanPfade

#Region "Allgemein"

    ''' <summary>
    ''' Initialisiert die Allpl_ Pfade. Wenn NOnlyBasic FALSE ist, ist es ein vollständiger Programmaufruf
    ''' </summary>
    ''' <param name="nRegVersion"></param>'''
    ''' <param name="nOnlyBasic">TRUE: nur >> nAllpl_PathProgram UND nAllpl_PathProgramData UND nAllpl_PathNet UND nAllpl_PathUser<BR/><BR/>
    ''' FALSE: alles</param>'''
    ''' <param name="nAllpl_PathProgram">Dateipfad. Im bewussten ANSI format zurückgegeben. Programmpfade und "Sonstiges"</param>
    ''' <param name="nAllpl_PathProgramData">ProgramData Pfad</param>
    ''' <param name="nAllpl_PathNet">Wird später mit "\net" bzw. f. Workgroup "\" der  2022 net manager implementiert</param>
    ''' <param name="nAllpl_PathData">Dateipfad. Im bewussten ANSI format zurückgegeben.</param>
    ''' <param name="nAllpl_PathUser">Dateipfad. Im bewussten ANSI format zurückgegeben.</param>
    ''' <param name="nAllpl_PathPrjDat">Ist der Speicherort der erste Projektdatei <BR/><BR/>
    ''' Im nicht-Workgrouo Fall: Pfad zu den Projekten. Beispiel: nAllpl_PathPrjDat = nAllpl_PathNet & "\Prj"<BR/><BR/>
    ''' Im Workgroup Fall: Pfad zum Project - Master. Beispiel: nAllpl_PathPrjDat = nAllpl_PathNet & "\Net"</param>
    ''' <param name="nAllpl_64isBit">64 Bit?</param>
    ''' <param name="nAllpl_Admin">Im Fehlerfall wird Admin auf FALSE gesetzt. Der wert sollte dann beim Aufruf der Funktion voreingestellt auf True gesetzt werden</param>
    ''' <param name="nAllpl_Workgroup">Im Fehlerfall wird Workgroup auf FALSE gesetzt. Der wert sollte dann beim Aufruf der Funktion voreingestellt auf True gesetzt werden</param>
    ''' <param name="nAllpl_NameMachine">Im Fehlerfall wird er MachinenName auf "localhost" gesetzt. Der wert sollte dann beim Aufruf der Funktion voreingestellt entsprechend gesetzt werden</param>
    ''' <param name="nAllpl_NameUser">Im Fehlerfall wird er Username auf "Local" gesetzt. Der wert sollte dann beim Aufruf der Funktion voreingestellt entsprechend gesetzt werden</param>
    ''' <param name="nAllpl_ErrInfo">Stellt die Fehlermeldung zur Verfügung</param>
    ''' <param name="nAllpl_WorkgroupCheckedOut">Der Pfad ist dann auscheckt worden, wenn diese Variable TRUE ist</param>
    ''' <returns>
    ''' <para>Files machen manchmal Probleme. Für alle files muss daher zunächst der DOS-ANSI PATH ausgerechnet werden. Achtung these files: <BR/><BR/>
    ''' <C>@nAllpl_PathProgram</C> <BR/><BR/>
    ''' Verwenden als ANSI mit: Dim pTest as string = AnsiToOem(myTestpath): FileOpen(1, pAllpl_PathProgram, OpenMode.Output, OpenAccess.Write)<BR/><BR/>   
    ''' =================================================<BR/>
    ''' 0 == ohne erfolg, es ist was schief gelaufen<BR/>
    ''' 1 == erfüllt, ist durchgegangen
    ''' </para>
    ''' </returns>
    Public Function GetAllplanPath(nRegVersion as string, nOnlyBasic As Boolean, nReadUsr As Boolean, ByRef nAllpl_PathProgram As String,
                ByRef nAllpl_PathProgramData As String, 
                ByRef nAllpl_PathNet As String, ByRef nAllpl_PathData As String, ByRef nAllpl_PathUser As String, ByRef nAllpl_PathPrjDat As String,
                ByRef nAllpl_64isBit As Boolean, ByRef nAllpl_Admin As Boolean, ByRef nAllpl_Workgroup As Boolean, ByRef nAllpl_NameMachine As String, ByRef nAllpl_NameUser As String, ByRef nAllpl_ErrInfo As String, ByRef nAllpl_WorkgroupCheckedOut As Boolean, nTempDirForBatches As String) As Integer

        ' Result values: -1 means an exception (the Catch does not reassign it), 0 means the
        ' registry key or a required value is missing, and 1 means success. On 0 or -1, the ByRef
        ' outputs assigned later keep the caller's values.
        GetAllplanPath = - 1 
        Dim pLogInfo As String = ""
        ' Logging is opt-in. It only happens when log.txt already exists under
        ' CommonApplicationData.
        If File.Exists (Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "Nemetschek\Allplan\log.txt")) Then
            pLogInfo = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "Nemetschek\Allplan\log.txt")
            txt_WriteAll(pLogInfo, vbCrLf & nRegVersion & "-DateTime: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbCrLf, True, True)
        End If

        Try  
            ' Allpl_Pfade suchen
            Dim pReg As New INIRegistry

            ' Auslesen:
            '---------------------------------------------------------------------
            ' Allgemein
            '---------------------------------------------------------------------
            ' HKEY_LOCAL_MACHINE\SOFTWARE\Nemetschek\Allplan\2023.0\InstallRoot
            ' ProgramDrive -> D
            ' ProgramPath -> \Programdaten\Allplan\2023\Prg
            ' DataDrive -> D
            ' DataPath -> \Programdaten
            ' NetDrive -> D
            ' NetPath -> \Programdaten\Allplan\2023\Prj


            Dim pAllplInstRoot_prgDrive As String = ""
            Dim pAllplInstRoot_prgPath As String = ""
            Dim pAllplInstRoot_prgDadDrive As String = ""
            Dim pAllplInstRoot_prgDadPath As String = ""
            Dim pAllplInstRoot_netDrive As String = ""
            Dim pAllplInstRoot_netPath As String = ""
            Dim pAllplInstRoot_datDrive As String = ""
            Dim pAllplInstRoot_datPath As String = ""
            Dim pDATA As String = ""
            Dim pAllplInstRoot_AllplanDataPath as string = ""
            Dim pAllplInstRoot_sonstiges As String = ""

            ' HKEY_LOCAL_MACHINE is tried first and OTHERVIEW_LOCAL_MACHINE second. Only a non-empty
            ' ProgramDrive decides which root is used, so the other values may still be empty and
            ' are checked later.
            If pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "ProgramDrive", "") <> "" Then
                pAllplInstRoot_prgDrive = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "ProgramDrive", "")
                pAllplInstRoot_prgPath = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "ProgramPath", "")
                pAllplInstRoot_prgDadDrive = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "ProgramDataDrive", "")
                pAllplInstRoot_prgDadPath = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "ProgramDataPath", "")
                pAllplInstRoot_netDrive = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "NetDrive", "")
                pAllplInstRoot_netPath = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "NetPath", "")
                pAllplInstRoot_datDrive = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "DataDrive", "")
                pAllplInstRoot_datPath = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "DataPath", "")
                ' ProgramDataDrive and ProgramDataPath are joined here. For example, "D:" &
                ' "\Programdaten" gives "D:\Programdaten".
                pAllplInstRoot_AllplanDataPath = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "Software\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "ProgramDataDrive", "") & pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "Software\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "ProgramDataPath", "")
            ElseIf pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.OTHERVIEW_LOCAL_MACHINE, "Software\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "ProgramDrive", "") <> "" Then
                pAllplInstRoot_prgDrive = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.OTHERVIEW_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "ProgramDrive", "")
                pAllplInstRoot_prgPath = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.OTHERVIEW_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "ProgramPath", "")
                pAllplInstRoot_prgDadDrive = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.OTHERVIEW_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "ProgramDataDrive", "")
                pAllplInstRoot_prgDadPath = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.OTHERVIEW_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "ProgramDataPath", "")
                pAllplInstRoot_netDrive = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.OTHERVIEW_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "NetDrive", "")
                pAllplInstRoot_netPath = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.OTHERVIEW_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "NetPath", "")
                pAllplInstRoot_datDrive = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.OTHERVIEW_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "DataDrive", "")
                pAllplInstRoot_datPath = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.OTHERVIEW_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "DataPath", "")
                pAllplInstRoot_AllplanDataPath = pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.OTHERVIEW_LOCAL_MACHINE, "Software\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "ProgramDataDrive", "") & pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.OTHERVIEW_LOCAL_MACHINE, "Software\Nemetschek\Allplan\" & nRegVersion & ".0\InstallRoot", "ProgramDataPath", "")
            Else
                GetAllplanPath = 0
                Exit Function
            End If

            ' With no program-data folder, etc is looked up under the program folder. For example,
            ' "D:" & "\Programdaten\Allplan\2023\Prg" gives
            ' "D:\Programdaten\Allplan\2023\Prg\etc".
            If pAllplInstRoot_AllplanDataPath = "" Then
                pAllplInstRoot_sonstiges = pAllplInstRoot_prgDrive & pAllplInstRoot_prgPath & "\etc"
            Else
                pAllplInstRoot_sonstiges = pAllplInstRoot_AllplanDataPath & "\etc"
            End If

            If pLogInfo <> "" Then
                txt_WriteAll(pLogInfo, nRegVersion & "-InstallRoot|ProgramDrive: " & pAllplInstRoot_prgDrive & vbCrLf, True, True)
                txt_WriteAll(pLogInfo, nRegVersion & "-InstallRoot|ProgramPath: " & pAllplInstRoot_prgPath & vbCrLf, True, True)
                txt_WriteAll(pLogInfo, nRegVersion & "-InstallRoot|ProgramDataDrive: " & pAllplInstRoot_prgDadDrive & vbCrLf, True, True)
                txt_WriteAll(pLogInfo, nRegVersion & "-InstallRoot|ProgramDataPath: " & pAllplInstRoot_prgDadPath & vbCrLf, True, True)
                txt_WriteAll(pLogInfo, nRegVersion & "-InstallRoot|NetDrive: " & pAllplInstRoot_netDrive & vbCrLf, True, True)
                txt_WriteAll(pLogInfo, nRegVersion & "-InstallRoot|NetPath: " & pAllplInstRoot_netPath & vbCrLf, True, True)
                txt_WriteAll(pLogInfo, nRegVersion & "-InstallRoot|DataDrive: " & pAllplInstRoot_datDrive & vbCrLf, True, True)
                txt_WriteAll(pLogInfo, nRegVersion & "-InstallRoot|DataPath: " & pAllplInstRoot_datPath & vbCrLf, True, True)
                txt_WriteAll(pLogInfo, nRegVersion & "-InstallRoot|ProgramDataDrive: " & pAllplInstRoot_AllplanDataPath & vbCrLf, True, True)
                txt_WriteAll(pLogInfo, nRegVersion & "-InstallRoot|ETC: " & pAllplInstRoot_sonstiges & vbCrLf, True, True)

            End If

            ' HKEY_LOCAL_MACHINE\software\Nemetschek\Allplan\2023.0\InstallTrace
            ' NETMANAGER -> "off" oder "on"
            '---------------------------------------------------------------------
            ' Workgroup
            '---------------------------------------------------------------------

            '---------------------------------------------------------------------------------------------------------------------------
            ' SPEZIFIKATION NetManager:
            '---------------------------------------------------------------------------------------------------------------------------
            ' In der Datei NetManager.xml steht:
            '<Path>C:\Programmdaten\Allplan\Workgroup\Netz\Net</Path>
            '<Active>1</Active>
            '
            ' Strings ab "<Path>" bis vor "</Path>" sind mit "" wegzulassen
            ' Strings ab "<Active>" bis vor "</Active>" sind mit "" wegzulassen
            '
            ' Der Wert für NetDrive und NetPath wird daher nach dem Wegtrimmen neu gesetzt.
            ' Später wird er analysiert
            '
            ' WIR setzen daher folgende "Checkpunkte" im Rahmen der Funktion, die über die EINGERAHMTEN Werte steuert:
            ' Wenn DOTNET <> 4.0:
            ' 1. Versuch:
            ' nAllpl_PathNet = "" UND nAllpl_Workgroup = False
            ' Wenn DOTNET = 4.0:
            ' 1. Versuch:
            ' nAllpl_PathNet = "" UND nAllpl_Workgroup = False
            '
            ' Den Punkt check sich das Syrora zurecht.
            '---------------------------------------------------------------------------------------------------------------------------

            Dim pAllPl_WgPath As String = "" 'Workgroup-Pfad  (entweder leer bei nicht WG, oder info, wo der zu finden ist)
            Dim pAllPl_WgActive as string = "0"

            ' Wenn entweder nicht WG oder im Falle WG wir den Pfad als Info brauchen ----------------------------------------------------------------
            If CLng(nRegVersion) >= 2022 Then
                If IO.File.Exists(pAllplInstRoot_sonstiges & "\NetManager.xml") Then
                    Dim pFileContent As String
                    Dim pSectorContentA() As String
                    Dim pSectorContentB() As String
                    
                    Dim pLoadXmlUsual As Boolean = true 'Läuft das Lesen normal?
                    Try
                        ' The registry net path is kept as the workgroup path until the XML
                        ' supplies one. "0" means not active.
                        pAllPl_WgPath = pAllplInstRoot_netDrive & pAllplInstRoot_netPath
                        pAllPl_WgActive = "0"


                        'TEST XML EINLESEN
                        '-----------------
                        Dim xmlDoc As New XmlDocument
                        'Xml Datei einlesen
                        xmlDoc.PreserveWhitespace = False 'ignore spaces
                        Try
                            ' A failed Load is retried once with LoadXml on the raw file text.
                            xmlDoc.Load(pAllplInstRoot_sonstiges & "\NetManager.xml")
                        Catch ex As Exception
                            pLoadXmlUsual = false 'Dann müssen wir das Auslesen später händisch machen
                        End Try
                        
                        If pLoadXmlUsual = false then
                            ' The flag is reset to True before LoadXml on purpose. If LoadXml also
                            ' throws, the outer Catch sets it back to False and the manual split
                            ' parsing below runs.
                            pLoadXmlUsual = True
                            xmlDoc.LoadXml(File.ReadAllText(pAllplInstRoot_sonstiges & "\NetManager.xml"))
                        End If

                        ' If the node is missing, SelectSingleNode returns Nothing. The next line
                        ' then throws, and control drops into the manual parsing below.
                        Dim pPathnode As XmlNode= xmlDoc.SelectSingleNode("//AllplanNetManagerSettings/Path")
                        pAllPl_WgPath = Trim(pPathnode.InnerText)
                        
                        If Left(pAllPl_WgPath,2) = "\\" Then
                            'It's UNC
                            Dim pPos = InStr(3, pAllPl_WgPath, "\", CompareMethod.Text)
                            pPos = InStr(pPos + 1, pAllPl_WgPath, "\", CompareMethod.Text)
                            If pPos = 0 Then
                                pAllplInstRoot_netDrive = pAllPl_WgPath
                                pAllplInstRoot_netPath = "\"
                            else
                                pAllplInstRoot_netDrive = Left(pAllPl_WgPath, pPos - 1)
                                pAllplInstRoot_netPath = Right(pAllPl_WgPath, Len(pAllPl_WgPath) - pPos + 1)
                            End If
                        Elseif Mid(pAllPl_WgPath,2,2) = ":\" then
                            pAllplInstRoot_netDrive = Left(pAllPl_WgPath, 2)
                            pAllplInstRoot_netPath = Right(pAllPl_WgPath, Len(pAllPl_WgPath) - 2)
                        End If

                        If pLogInfo <> "" Then txt_WriteAll(pLogInfo, nRegVersion & "-NetManagerXML|NetDrive: " & pAllplInstRoot_netDrive & vbCrLf, True, True)
                        If pLogInfo <> "" Then txt_WriteAll(pLogInfo, nRegVersion & "-NetManagerXML|NetPath: " & pAllplInstRoot_netPath & vbCrLf, True, True)
                        
                        Dim pActivenode As XmlNode= xmlDoc.SelectSingleNode("//AllplanNetManagerSettings/Active")
                        ' Only the exact trimmed text "1" marks the net manager as active. Any
                        ' other value keeps "0".
                        If Trim(pActivenode.InnerText) = "1" Then pAllPl_WgActive = "1"
                        If pLogInfo <> "" Then txt_WriteAll(pLogInfo, nRegVersion & "-NetManagerXML|Admin: " & pAllPl_WgActive & vbCrLf, True, True)

                        pPathnode = Nothing : pActivenode = Nothing

                        xmlDoc = Nothing
                        
                    Catch  ex As Exception
                        pLoadXmlUsual = False 'Dann müssen wir das Auslesen später händisch machen
                        If pLogInfo <> "" Then txt_WriteAll(pLogInfo, "-NetManagerXML|Could not load: " & pAllplInstRoot_sonstiges & "\NetManager.xml" & vbCrLf, True, True)
                    End Try

                    
                    If pLoadXmlUsual = false then
                        Try
                            pFileContent = txt_ReadAll(pAllplInstRoot_sonstiges & "\NetManager.xml", False)
                            ' The search for the tag text ignores case. If the tag is missing,
                            ' index 1 is out of range, the Catch runs, and the net values keep
                            ' whatever was set before.
                            pSectorContentA = Split(pFileContent, "<Path>", -1, CompareMethod.Text)
                            pSectorContentB = Split(pSectorContentA(1), "</Path>", -1, CompareMethod.Text)
                            pAllPl_WgPath = Trim(pSectorContentB(0))
                            If Left(pAllPl_WgPath,2) = "\\" Then
                                'It's UNC
                                Dim pPos = InStr(3, pAllPl_WgPath, "\", CompareMethod.Text)
                                pPos = InStr(pPos + 1, pAllPl_WgPath, "\", CompareMethod.Text)
                                If pPos = 0 Then
                                    pAllplInstRoot_netDrive = pAllPl_WgPath
                                    pAllplInstRoot_netPath = "\"
                                else
                                    pAllplInstRoot_netDrive = Left(pAllPl_WgPath, pPos - 1)
                                    pAllplInstRoot_netPath = Right(pAllPl_WgPath, Len(pAllPl_WgPath) - pPos + 1)
                                End If
                            Elseif Mid(pAllPl_WgPath,2,2) = ":\" then
                                pAllplInstRoot_netDrive = Left(pAllPl_WgPath, 2)
                                pAllplInstRoot_netPath = Right(pAllPl_WgPath, Len(pAllPl_WgPath) - 2)
                            End If

                            If pLogInfo <> "" Then txt_WriteAll(pLogInfo, nRegVersion & "-NetManagerFILE|NetDrive: " & pAllplInstRoot_netDrive & vbCrLf, True, True)
                            If pLogInfo <> "" Then txt_WriteAll(pLogInfo, nRegVersion & "-NetManagerFILE|NetPath: " & pAllplInstRoot_netPath & vbCrLf, True, True)

                            ' This split runs after the Path values are already written. A failure
                            ' here keeps the new drive and path but leaves pAllPl_WgActive at
                            ' "0".
                            pSectorContentA = Split(pFileContent, "<Active>", -1, CompareMethod.Text)
                            pSectorContentB = Split(pSectorContentA(1), "</Active>", -1, CompareMethod.Text)
                            If Trim(pSectorContentB(0)) = "1" Then pAllPl_WgActive = "1"
                            If pLogInfo <> "" Then txt_WriteAll(pLogInfo, nRegVersion & "-NetManagerFILE|Admin: " & pAllPl_WgActive & vbCrLf, True, True)

                        Catch  ex As Exception
                            If pLogInfo <> "" Then txt_WriteAll(pLogInfo, "-NetManagerFILE|Could not load: " & pAllplInstRoot_sonstiges & "\NetManager.xml" & vbCrLf, True, True)

                        End Try
                    End If
                Else
                    If pLogInfo <> "" Then txt_WriteAll(pLogInfo, "File missing: " & pAllplInstRoot_sonstiges & "\NetManager.xml" & vbCrLf, True, True)

                End If
            End If


            '---------- Alle Werte checken
            If pAllplInstRoot_prgDrive = "" Or pAllplInstRoot_prgPath = "" Or pAllplInstRoot_prgDadDrive = "" Or pAllplInstRoot_prgDadPath = "" Or pAllplInstRoot_netDrive = "" Or pAllplInstRoot_netPath = "" Or pAllplInstRoot_datDrive = "" Or pAllplInstRoot_datPath = "" Then
                GetAllplanPath = 0
                If pLogInfo <> "" Then
                    If pAllplInstRoot_prgDrive = "" Then txt_WriteAll(pLogInfo, "Infos missing: ProgramDrive" & vbCrLf, True, True)
                    If pAllplInstRoot_prgPath = "" Then txt_WriteAll(pLogInfo, "Infos missing: ProgramPath" & vbCrLf, True, True)
                    If pAllplInstRoot_prgDadDrive = "" Then txt_WriteAll(pLogInfo, "Infos missing: ProgramDataDrive" & vbCrLf, True, True)
                    If pAllplInstRoot_prgDadPath = "" Then txt_WriteAll(pLogInfo, "Infos missing: ProgramDataPath" & vbCrLf, True, True)
                    If pAllplInstRoot_netDrive = "" Then txt_WriteAll(pLogInfo, "Infos missing: NetDrive" & vbCrLf, True, True)
                    If pAllplInstRoot_netPath = "" Then txt_WriteAll(pLogInfo, "Infos missing: NetPath" & vbCrLf, True, True)
                    If pAllplInstRoot_datDrive = "" Then txt_WriteAll(pLogInfo, "Infos missing: DataDrive" & vbCrLf, True, True)
                    If pAllplInstRoot_datPath = "" Then txt_WriteAll(pLogInfo, "Infos missing: DataPath" & vbCrLf, True, True)
                End If
                Exit Function
            End If

            ' Ausgabe:
            nAllpl_PathProgram = pAllplInstRoot_prgDrive & pAllplInstRoot_prgPath
            ' Going one level up turns "...\2023\Prg" into "...\2023", because the code below
            ' appends "\PRG" itself.
            nAllpl_PathProgram = Directory.GetParent(nAllpl_PathProgram).FullName 'Wir springen ein level nach oben

            nAllpl_PathProgramData = pAllplInstRoot_prgDadDrive & pAllplInstRoot_prgDadPath
            nAllpl_PathNet = pAllplInstRoot_netDrive & pAllplInstRoot_netPath


            ' Backslash am ende entfernen
            nAllpl_PathProgram = nAllpl_PathProgram.TrimEnd(New Char() {"\"c})
            nAllpl_PathProgramData = nAllpl_PathProgramData.TrimEnd(New Char() {"\"c})
            ' Trimming removes the separator left by a bare UNC drive. For example, "\\srv\share"
            ' & "\" becomes "\\srv\share".
            nAllpl_PathNet = nAllpl_PathNet.TrimEnd(New Char() {"\"c})

            If pLogInfo <> "" Then
                txt_WriteAll(pLogInfo, nRegVersion & "-syrora|Allpl_PathProgram: " & nAllpl_PathProgram & vbCrLf, True, True)
                txt_WriteAll(pLogInfo, nRegVersion & "-syrora|Allpl_PathProgramData: " & nAllpl_PathProgramData & vbCrLf, True, True)
                txt_WriteAll(pLogInfo, nRegVersion & "-syrora|Allpl_PathNet: " & nAllpl_PathNet & vbCrLf, True, True)
            End If

            ' Falls CheckedOut, dann reinladen
            Dim pCheckedOutFilePath as string = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\Nemetschek\Allplan\" & nRegVersion & "\CheckedOut.dat"

            If File.Exists(pCheckedOutFilePath) Then
                ' The file is read as UTF-16 and only the first line is used. An empty file makes
                ' lines(0) throw, which ends in the outer Catch with a result of -1.
                Dim lines As String() = File.ReadAllLines (pCheckedOutFilePath, System.Text.Encoding.Unicode)
                Dim pCheckedOutPath as string = lines(0)
                pCheckedOutPath = pCheckedOutPath.Trim

                If Left(pCheckedOutPath, 2) = "\\" Then
                    ' Example: "\\srv\share\dir" becomes the parts "srv", "share", "dir". The
                    ' server is queried over WMI, and the matching share's local Path plus the
                    ' remaining parts becomes nAllpl_PathNet.
                    pCheckedOutPath = Right(pCheckedOutPath, pCheckedOutPath.Length - 2)
                    Dim pPathParts () as string = Split(pCheckedOutPath, "\", , CompareMethod.Text)

                    Try
                        ' GetObject and the members used below are late-bound, so this file relies
                        ' on Option Strict Off.
                        Dim objWMIService = GetObject("winmgmts://" & pPathParts(0) & "/root/cimv2")
                        Dim colServiceList = objWMIService.ExecQuery("Select * from Win32_Share")

                        For Each objService In colServiceList
                            ' Share names are compared trimmed and case-insensitive. If no share
                            ' matches, nAllpl_PathNet keeps its earlier value and
                            ' nAllpl_WorkgroupCheckedOut is not set.
                            If objService.Name.ToString.Trim.ToLower = pPathParts(1).Trim.ToLower Then
                                nAllpl_PathNet = objService.Path.ToString
                                For ix = 2 to UBound (pPathParts)
                                    nAllpl_PathNet = nAllpl_PathNet & "\" & pPathParts(ix).Trim
                                Next
                                ' This flag is only ever set to True here. The caller's value is
                                ' kept otherwise.
                                nAllpl_WorkgroupCheckedOut = True
                                Exit For
                            End If
                        Next

                    Catch ex As Exception
                        txt_WriteAll(pLogInfo, nRegVersion & "-CheckOutFile: objWMIService not working" & vbCrLf, True, True)
                    End Try

                    txt_WriteAll(pLogInfo, nRegVersion & "-CheckOut (True): " & nAllpl_PathNet & vbCrLf, True, True)
                Else
                    ' A non-UNC first line replaces the net path as written.
                    nAllpl_PathNet = pCheckedOutPath 
                    txt_WriteAll(pLogInfo, nRegVersion & "-CheckOutFile: No UNC Format (" & nAllpl_PathNet & ")" & vbCrLf, True, True)
                End If
            Else
                If pLogInfo <> "" Then txt_WriteAll(pLogInfo, nRegVersion & "-CheckOut (False): Do not exist" & vbCrLf, True, True)

            End If

            nAllpl_PathData = pAllplInstRoot_datDrive & pAllplInstRoot_datPath
            nAllpl_PathUser = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\Nemetschek\Allplan\" & nRegVersion & "\Usr\Local" ' Default
            ' This default is built after any checked-out override of nAllpl_PathNet.
            nAllpl_PathPrjDat = nAllpl_PathNet & "\Prj" ' Default

            ' These defaults are what nOnlyBasic returns, along with the non-workgroup case.
            nAllpl_64isBit = True
            nAllpl_Admin = True
            nAllpl_NameMachine = "localhost" ' Default
            nAllpl_NameUser = "Local" ' Default
            nAllpl_Workgroup = False  ' Default

            ' Achtung. Window7 - In unserem Fall arbeitet der wechselweise, darum ist nAllpl_PathProgram nur intervall berechenbar. Warum???
            ' Wir scheinen Transformationsprobleme zu haben
            If IO.File.Exists (nAllpl_PathProgram & "\PRG\NemAll_AllplanComServer10.dll") Then
                Dim p64bit As Integer = GetPEArchitecture(nAllpl_PathProgram & "\PRG\NemAll_AllplanComServer10.dll")
                ' 0 (header not readable) keeps the default.
                If p64bit = 64 Then nAllpl_64isBit = True Else If p64bit = 32 Then nAllpl_64isBit = False
            End If

            '=============================================================
            '---- Noch nicht alle Werte wurden ermittelt ------------
            '=============================================================
            If nOnlyBasic = True Then
                GetAllplanPath = 1
                If pLogInfo <> "" Then
                    txt_WriteAll(pLogInfo, nRegVersion & "-syroraBASIC|Allpl_PathData: " & nAllpl_PathData & vbCrLf, True, True)
                    txt_WriteAll(pLogInfo, nRegVersion & "-syroraBASIC|Allpl_PathUser: " & nAllpl_PathUser & vbCrLf, True, True)
                    txt_WriteAll(pLogInfo, nRegVersion & "-syroraBASIC|Allpl_PathPrjDat: " & nAllpl_PathPrjDat & vbCrLf, True, True)
                    txt_WriteAll(pLogInfo, nRegVersion & "-syroraBASIC|Allpl_64isBit: " & nAllpl_64isBit & vbCrLf, True, True)
                    txt_WriteAll(pLogInfo, nRegVersion & "-syroraBASIC|Allpl_Admin: " & nAllpl_Admin & vbCrLf, True, True)
                    txt_WriteAll(pLogInfo, nRegVersion & "-syroraBASIC|Allpl_NameMachine: " & nAllpl_NameMachine & vbCrLf, True, True)
                    txt_WriteAll(pLogInfo, nRegVersion & "-syroraBASIC|Allpl_NameUser: " & nAllpl_NameUser & vbCrLf, True, True)
                    txt_WriteAll(pLogInfo, nRegVersion & "-syroraBASIC|Allpl_Workgroup: " & nAllpl_Workgroup & vbCrLf, True, True)
                End If
                Exit Function
            End If

            ' Das \NET prüfen. Wenn es nicht vorhanden ist, denn KANN er nicht in NETZWERKARBEITUNG sein:
            If Directory.Exists(nAllpl_PathNet & "\Net") Then  'Für den Fall, dass es ein UNC Servername ist - damit es das ist, muss das Netzlaufwerk voerher gemapped sein

                ' Netzwerkarbeitung?
                '------------------------------------------------------
                ' 2022 haben wir neue Regeln
                If CLng(nRegVersion) >= 2022 Then
                    ' From 2022 on, the Active flag from NetManager.xml decides. Older versions
                    ' use the InstallTrace NETMANAGER value "on" from either root, compared
                    ' case-insensitively.
                    If pAllPl_WgActive = "1" Then
                        nAllpl_Workgroup = True
                    Else
                        nAllpl_Workgroup = False
                    End If        
                        
                Else
                    'Die alte Version
                     If pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallTrace", "NETMANAGER", "").ToLower = "on" OrElse pReg.QueryValue(INIRegistry.ERegistryPossibleRoots.OTHERVIEW_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & nRegVersion & ".0\InstallTrace", "NETMANAGER", "").ToLower = "on" Then
                        nAllpl_Workgroup = True
                    Else
                        nAllpl_Workgroup = False
                    End If
                End If
                        

                If nAllpl_Workgroup Then
                    ' Both data.cfg and user.cfg must exist. Otherwise nAllpl_PathPrjDat stays at
                    ' \Prj and the user stays "Local".
                    If IO.File.Exists(nAllpl_PathNet & "\Net\data.cfg") Then
                        If IO.File.Exists(nAllpl_PathNet & "\Net\user.cfg") Then
                            nAllpl_PathPrjDat = nAllpl_PathNet & "\Net"
                            Dim pReaderData As New System.IO.StreamReader(nAllpl_PathPrjDat & "\data.cfg", System.Text.Encoding.Unicode)
                            pDATA = pReaderData.ReadToEnd
                            pReaderData.Close()

                            ' The machine name is the text before the first backslash in data.cfg.
                            ' Without a backslash it stays "localhost".
                            For x As Integer = 1 To Len(pDATA)
                                If Mid(pDATA, x, 1) = "\" Then
                                    nAllpl_NameMachine = Left(pDATA, x - 1).Trim ' Eigentlich nur Vorsorge, da der Punkt grds. der Name des Masters sein sollte :-). Denn der PCname des Masters muss immer identisch mit Masternamen sein!               
                                    Exit For
                                End If
                            Next

                            ' Check User - Es wird die erste ACTIV eingetragene UserID übertragen
                            If nReadUsr = True Then
                                pDATA = AllplanUserListeCoded(nRegVersion, nAllpl_PathProgram, nAllpl_PathPrjDat, True, nTempDirForBatches)
                                ' Once the user list is read, admin must be granted by field 2
                                ' being "1". Without nReadUsr, admin stays True.
                                nAllpl_Admin = False 'Wir gehen von false aus. Admin muss sich erarbeitet werden - Name default ist Local
                                ' Fields come in the order AllplanUserListeCoded joins them: pID,
                                ' pIDDir, pPWD, pUserName, pNot1, pPath, pActiv. An empty result
                                ' splits to one element and leaves the defaults.
                                Dim pUserFelder() As String = Split(pDATA, "|", , CompareMethod.Text)
                                If pUserFelder.Length >= 5 Then
                                    nAllpl_NameUser = pUserFelder(1)
                                    nAllpl_PathUser = pUserFelder(5)
                                    If pUserFelder(2) = "1" Then nAllpl_Admin = True
                                End If
                            End If

                        End If
                    End If
                End If
            End If

            GetAllplanPath = 1
        Catch ex As Exception
            ' Only the error text is set here. The result stays -1.
            nAllpl_ErrInfo = AllplanDefaultError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Checkt die Bit Architektur der PE-32 Datei. PE Achtung.
    ''' </summary>
    ''' <param name="pFilePath"></param>
    ''' <returns></returns>
    Private Function GetPEArchitecture(ByVal pFilePath As String) As Int32
        GetPEArchitecture = 0
        Dim pPeHeader As UInt16 = 0
        Dim pFileStream As FileStream = Nothing

        Try
            pFileStream = New FileStream(pFilePath, FileMode.Open, FileAccess.Read)
            Dim pBinareader As BinaryReader = New BinaryReader(pFileStream)

            ' 23117 is 0x5A4D, which is the two bytes "MZ" read as a little-endian UInt16. Any
            ' other start returns 0.
            If (pBinareader.ReadUInt16() <> 23117) Then  'Check the MZ signature
                Return GetPEArchitecture  '"The specified file is not a valid application."
            End If

            ' The first read consumed 2 bytes, so skipping 58 more lands at offset 60, where the
            ' PE format stores the 4-byte file offset of the PE header. The next line jumps there
            ' from the start of the file.
            pFileStream.Seek(58, SeekOrigin.Current)
            pFileStream.Seek(pBinareader.ReadUInt32(), SeekOrigin.Begin)

            ' 17744 is 0x4550, which is "PE" followed by two zero bytes read as a little-endian
            ' UInt32.
            If (pBinareader.ReadUInt32() <> 17744) Then  'Check for PE Header (Not the MZ Header) Magic PE0000
                Return GetPEArchitecture  '"Invalid Image." 'Komischer Fehler. Er überspringt diese DLL ist aber eine PE!
            End If

            ' The 20 bytes skipped here are the COFF file header. The UInt16 read next is the
            ' Magic field of the optional header.
            pFileStream.Seek(20, SeekOrigin.Current) 'Skip the rest of IMAGE_FILE_HEADER structure

            pPeHeader = pBinareader.ReadUInt16()

        Catch ex As Exception

        Finally
            ' The DLL is released on every way out, the early returns included.
            If pFileStream IsNot Nothing Then pFileStream.Close()
        End Try


        ' 267 is 0x10B (PE32) and 523 is 0x20B (PE32+). A missing or unreadable file, or any
        ' exception, leaves pPeHeader at 0 and the result at 0.
        If pPeHeader = 267 Then
            Return 32 ' PE32
        ElseIf pPeHeader = 523 Then
            Return 64 ' PE32+
        Else
            Return GetPEArchitecture
        End If



    End Function

    ''' <summary>
    ''' This function runs putuser.exe to write user.txt into the temp folder and parses it. It
    ''' returns either the single active record or all records joined by vbNullChar, and deletes
    ''' user.txt when done.
    ''' </summary>
    Private Function AllplanUserListeCoded(nRegVersion As String, nAllpl_PathProgram As String, nAllpl_PathPrjDat As String, nShowOnlyActiveUser As Boolean, nTempDirforBatches As String) As String
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Listet alle vorhandenen User

        On Error Resume Next

        AllplanUserListeCoded = ""
        Dim pDATA As String = ""

        ' Under On Error Resume Next, a failed delete leaves the old file in place. The existence
        ' check below then skips putuser entirely, and the function returns "".
        If IO.File.Exists(nTempDirforBatches & "\user.txt") Then IO.File.Delete(nTempDirforBatches & "\user.txt")

        If File.Exists(nTempDirforBatches & "\user.txt") = False Then  'Nur wenn der file nicht existiert - als falghelfer
            If File.Exists(nAllpl_PathProgram & "\PRG\putuser.exe") Then
                Dim processStartInfo As ProcessStartInfo = New ProcessStartInfo()
                processStartInfo.FileName = nAllpl_PathProgram & "\PRG\putuser.exe"
                processStartInfo.Arguments = "-o " & ControlChars.Quote & nTempDirforBatches & "\user.txt" & ControlChars.Quote
                processStartInfo.WindowStyle = ProcessWindowStyle.Hidden

                Dim putuserProzess As Process = Process.Start(processStartInfo)
                ' The extra 0.25 s wait, with UI events pumped, runs before the output file is
                ' checked.
                putuserProzess.WaitForExit()
                AllplanWait(0.25)

                If IO.File.Exists(nTempDirforBatches & "\user.txt") Then
                    'Vorab listet sicher alle Pfade vorhandenen (auch UNC)
                    Dim pPfadListe As ArrayList = New ArrayList()
                    ' Non-empty, trimmed data.cfg lines serve as the prefix list for completing
                    ' drive-only user paths.
                    ' pDATA is emptied before each read, so a file that cannot be opened or read
                    ' ends the loop instead of keeping the last line forever.
                    Dim fsPATH As New System.IO.StreamReader(nAllpl_PathPrjDat & "\data.cfg", System.Text.Encoding.Unicode)
                    pDATA = Nothing
                    pDATA = fsPATH.ReadLine()
                    Do Until pDATA Is Nothing
                        If pDATA.Trim <> "" Then pPfadListe.Add(pDATA.Trim)
                        pDATA = Nothing
                        pDATA = fsPATH.ReadLine()
                    Loop
                    fsPATH.Close()


                    Dim fs As New System.IO.StreamReader(nTempDirforBatches & "\user.txt", System.Text.Encoding.Unicode)
                    pDATA = Nothing
                    pDATA = fs.ReadLine()
                    Do Until pDATA Is Nothing
                        If pDATA.Trim <> "" Then
                            ' Appending "|0" gives a six-field line a seventh field pActiv = "0".
                            ' A line that already has seven fields keeps its own value at index 6.
                            ' Lines with fewer than six fields fail the UBound check and are
                            ' skipped.
                            Dim pPutuser() As String = Split(pDATA.Trim & "|0", "|", , CompareMethod.Text)

                            If UBound(pPutuser) >= 6 Then
                                Dim pID As String = pPutuser(0).Trim
                                Dim pIDDir As String = pPutuser(1).Trim
                                Dim pPWD As String = pPutuser(2).Trim
                                Dim pUserName As String = pPutuser(3).Trim
                                Dim pNot1 As String = pPutuser(4).Trim
                                Dim pPath As String = pPutuser(5).Trim
                                Dim pActiv As String = pPutuser(6).Trim

                                ' Userpfade sind oft fehlerhaft und müssen gefixt werden
                                ' Nur username isollaiert verwenden
                                If InStr("xxx" & pUserName & "xxx", "\", CompareMethod.Text) > 0 Then
                                    For l = pUserName.Length To 1 Step -1
                                        If Mid(pUserName, l, 1) = "\" Then
                                            pUserName = Right(pUserName, pUserName.Length - l).Trim
                                            Exit For
                                        End If
                                    Next
                                End If

                                ' Den Pfad des Usernamens checken: Wenn LOCAL - gültig, wenn NET dannn mit \USR\USERNAME ergänzen ....
                                If pPath.ToLower = "local".ToLower Then
                                    ' A "Local" path is expanded to the Documents folder only for
                                    ' the current Windows user. Other users keep the literal text
                                    ' "Local".
                                    If pUserName.ToLower = System.Environment.UserName.Trim.ToLower Then 'Nur als nicht Admin den Pfad fixen. Als admin wird der aktuelle User nach local behandelt
                                        pPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\Nemetschek\Allplan\" & nRegVersion & "\Usr\Local"
                                    End If
                                Else
                                    ' Prüfen, ob bereits \Usr\idname eingetragen ist ... Wenn ja ok, wenn nein, ergänzen                             
                                    If Right(pPath, ("\Usr\" & pIDDir).Length).ToLower = ("\Usr\" & pIDDir).ToLower Then
                                        'alles ok. 
                                        pPath = pPath
                                    Else
                                        ' Als erster default wird der prj-path um \usr\idname ergänzt. Wenn aber \usr\ bereits im Pfad vorhanden ist, dann ist das Ergänzen natürlich kontraproduktiv
                                        If InStr(1, pPath, "\", CompareMethod.Text) > 0 Then
                                            ' Wir glauben, dass das raus soll
                                            pPath = pPath & "\Usr\" & pIDDir
                                        Else
                                            ' pPath := Nur D: z. B.: D:\Programdaten\Allplan\Workgroup ist oft nicht in der user.xml vorhanden. Wir ergnänzen diesen Ordner (Kompatibilität). D: -> D:\Programdaten\Allplan\Workgroup
                                            'D:\Programdaten\Allplan\Workgroup\Netz\Net\Prj =>> D:\Programdaten\Allplan\Workgroup\Netz\Net\Usr\WORKGROUPADMIN
                                            For i = 0 To pPfadListe.Count - 1
                                                ' A path with no backslash, such as "D:", is matched
                                                ' as a prefix against the data.cfg lines. Example:
                                                ' "D:" with the line "D:\Work\Net" and ID "ADM"
                                                ' gives "\\D:\Work\Net\Usr\ADM".
                                                If Left(pPfadListe.Item(i).ToString, pPath.Length).ToLower = pPath.ToLower Then
                                                    'Dort wurde der Mapping nach \\ umgewandelt

                                                    pPath = "\\" & pPath & Right(pPfadListe.Item(i).ToString, pPfadListe.Item(i).ToString.Length - pPath.Length).Trim & "\Usr\" & pIDDir
                                                    Exit For
                                                End If

                                            Next


                                        End If
                                    End If
                                End If

                                ' The current Windows user is always forced active. With
                                ' nShowOnlyActiveUser, the first active line in user.txt wins
                                ' because of Exit Do.
                                If pUserName.ToLower = System.Environment.UserName.Trim.ToLower Then
                                    pActiv = "1"
                                End If

                                If nShowOnlyActiveUser Then
                                    If pActiv = "1" Then
                                        AllplanUserListeCoded = pID & "|" & pIDDir & "|" & pPWD & "|" & pUserName & "|" & pNot1 & "|" & pPath & "|" & pActiv
                                        Exit Do
                                    End If
                                Else
                                    If AllplanUserListeCoded = "" Then
                                        AllplanUserListeCoded = pID & "|" & pIDDir & "|" & pPWD & "|" & pUserName & "|" & pNot1 & "|" & pPath & "|" & pActiv
                                    Else
                                        ' Records are separated by vbNullChar. userinfo.txt turns
                                        ' these into line breaks.
                                        AllplanUserListeCoded = AllplanUserListeCoded & vbNullChar & pID & "|" & pIDDir & "|" & pPWD & "|" & pUserName & "|" & pNot1 & "|" & pPath & "|" & pActiv
                                    End If
                                End If
                            End If
                        End If
                        pDATA = Nothing
                        pDATA = fs.ReadLine()
                    Loop
                    fs.Close()

                    If AllplanUserListeCoded = "" Then
                        ' If no record was produced, this fallback record is returned. It has six
                        ' fields, and field 2 is "1", so the caller treats the current user as
                        ' admin.
                        AllplanUserListeCoded = "0|sysadm|1|" & System.Environment.UserName.Trim & "||" & System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\Nemetschek\Allplan\" & nRegVersion & "\Usr\Local"
                    End If
                End If

                If IO.File.Exists(nTempDirforBatches & "\user.txt") Then IO.File.Delete(nTempDirforBatches & "\user.txt")
                If IO.File.Exists(nTempDirforBatches & "\userinfo.txt") Then IO.File.Delete(nTempDirforBatches & "\userinfo.txt")

                txt_WriteAll(nTempDirforBatches & "\userinfo.txt", "===putuser====" & vbCrLf, False, True)
                txt_WriteAll(nTempDirforBatches & "\userinfo.txt", Replace(AllplanUserListeCoded, vbNullChar, vbCrLf, 1, -1, CompareMethod.Text), True, True)
            End If
        End If
    End Function

    Friend Sub AllplanWait(nSeconds As Double)
        ''''''''''''''''''''''''''''''''''''''''''
        ' Abwarten einer zeit
        Dim waitEndTime As DateTime
        waitEndTime = Now.AddSeconds(nSeconds)

        ' The wait runs in 100 ms sleeps, so it can overrun by up to one step. DoEvents lets
        ' queued UI events run during the wait, so event handlers can re-enter while this code is
        ' waiting.
        While (waitEndTime - Now).TotalMilliseconds > 0
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        End While

    End Sub


#Region "ERROR"

    Private Function AllplanDefaultError(ex As Exception) As String
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Initialisierung des Default Errors---------------
        On Error Resume Next
        AllplanDefaultError = ""

        ' Liefert die Programmcodezeile, wo der Fehler aufgetreten ist
        Dim st As StackTrace = New StackTrace(ex, True)
        Dim sf As StackFrame() = st.GetFrames()

        Dim frame As StackFrame
        For Each frame In sf
            ' No Exit For is used, so the last frame with line info wins. Without line info the
            ' result stays "".
            If (frame.GetFileLineNumber() > 0) Then
                AllplanDefaultError = vbCrLf & vbCrLf & "Code: " & vbTab & Path.GetFileName(frame.GetFileName()) & vbCrLf &
                                      "Line: " & vbTab & CStr(frame.GetFileLineNumber()) & vbCrLf & ex.Message
            End If
        Next

    End Function

#End Region


#End Region


End Module
