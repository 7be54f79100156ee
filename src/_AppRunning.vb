''' <summary>
''' Searches the running processes for one whose main module path matches a given file name, and can
''' then activate, close or kill the first match. IsAppRunning considers only processes that have a
''' main window, while IsAppRunningInfo considers every process and also returns the match's title,
''' path and id. Both stop at the first match and skip processes whose module cannot be read.
''' eActionState chooses the action, and the calling process itself can match.
''' </summary>
Module _AppRunning
    '######## PRÜFT, OB DER VORGANG BEREITS LÄUFT ######################
    '## Startdatei muss mit Dateinamen (inkl. Endung) übergeben werden.
    '## der eigene Prozess wird natürlich auch gefunden!!!
    ' Mit nAction wird der gefundene Prozess auch aktiviert, geschlossen oder beendet.
    Public Function IsAppRunning(sFilename As String,
                             Optional bCompareFullPath As Boolean = False,
                             Optional ByVal nAction As eActionState = eActionState.DoNothing,
                             Optional ByRef nWindowHandle As Integer = -1) As Boolean
        Dim bResult As Boolean = False
        Dim aProcess() As Process = Process.GetProcesses()
        Dim app As Process
        Dim nHandle As IntPtr
        Dim sModulPfad As String
        Dim bGefunden As Boolean
        ' Liste aller aktuell laufenden Prozesse
        For Each app In aProcess
            Try
                nHandle = app.MainWindowHandle
                ' Processes without a main window have a zero handle and are skipped.
                If CLng(nHandle) > 0 Then
                    sModulPfad = app.MainModule.FileName.ToLower
                    ' überprüfen, ob der Prozess der richtige ist
                    If bCompareFullPath Then
                        bGefunden = (sModulPfad = sFilename.ToLower)
                    Else
                        ' Without bCompareFullPath, the lowercased path must contain a backslash
                        ' plus the name after its first character, e.g. "Notepad.exe" matches
                        ' "c:\windows\notepad.exe" at index 10; as a substring test it can also
                        ' match inside a folder name.
                        bGefunden = (sModulPfad.IndexOf("\" & sFilename.ToLower) > 0)
                    End If
                    If bGefunden Then
                        Try
                            ' The handle is written back only when the caller passes a start value
                            ' of 0 or more; the default -1 leaves it untouched.
                            If (nWindowHandle > -1) Then nWindowHandle = CType(app.MainWindowHandle, Integer)
                            If nAction = eActionState.DoActivate Then
                                AppActivate(app.MainWindowTitle)
                            ElseIf nAction = eActionState.DoClose Then
                                app.CloseMainWindow()
                            ElseIf nAction = eActionState.DoKill Then
                                app.Kill()
                            End If
                            bResult = True
                            Exit For
                        Catch er As Exception
                            ' If the action throws, the result is False and the search ends, even
                            ' though a process did match.
                            bResult = False
                            Exit For
                        End Try
                    End If

                End If
            Catch ex As Exception
                ' Processes whose MainModule cannot be read raise here and are passed over, so the
                ' loop goes on to the next one.
                Debug.Print("OK IsAppRunning: access denied ")
            End Try
        Next

        Return bResult

    End Function
    Public Function IsAppRunningInfo(sFilename As String, ByRef nTitle As String, ByRef nPath As String, ByRef nProcessID As Integer,
                                 Optional bCompareFullPath As Boolean = False,
                                 Optional ByVal nAction As eActionState = eActionState.DoNothing,
                                 Optional ByRef nWindowHandle As Integer = -1) As Boolean
        Dim bResult As Boolean = False
        Dim aProcess() As Process = Process.GetProcesses()
        Dim app As Process
        Dim sModulPfad As String
        Dim bGefunden As Boolean
        ' Liste aller aktuell laufenden Prozesse
        For Each app In aProcess
            Try
                ' Unlike IsAppRunning there is no main window filter, so background processes can
                ' match too, with an empty title and a zero handle.
                sModulPfad = app.MainModule.FileName.ToLower
                ' überprüfen, ob der Prozess der richtige ist
                If bCompareFullPath Then
                    bGefunden = (sModulPfad = sFilename.ToLower)
                Else
                    bGefunden = (sModulPfad.IndexOf("\" & sFilename.ToLower) > 0)
                End If
                If bGefunden Then
                    Try
                        If (nWindowHandle > -1) Then nWindowHandle = CType(app.MainWindowHandle, Integer)
                        ' Outputs are set before the action, while the process can still be read,
                        ' and stay unchanged when nothing matches.
                        nTitle = app.MainWindowTitle
                        ' The path is returned in its original case, while the comparison used the
                        ' lowercased copy.
                        nPath = app.MainModule.FileName
                        nProcessID = app.Id
                        If nAction = eActionState.DoActivate Then
                            AppActivate(app.MainWindowTitle)
                        ElseIf nAction = eActionState.DoClose Then
                            app.CloseMainWindow()
                        ElseIf nAction = eActionState.DoKill Then
                            app.Kill()
                        End If
                        bResult = True
                        Exit For
                    Catch er As Exception
                        bResult = False
                        Exit For
                    End Try
                End If
            Catch ex As Exception
                Debug.Print("OK IsAppRunning: access denied ")
            End Try
        Next

        Return bResult

    End Function
    ''' <summary>
    ''' Action applied to a found process: CloseMainWindow only asks the window to close and does
    ''' not wait, whereas Kill ends the process at once.
    ''' </summary>
    Public Enum eActionState
        DoNothing = 0
        DoActivate = 1
        DoClose = 2
        DoKill = 3
    End Enum
End Module
