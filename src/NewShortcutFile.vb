''' <summary>
''' Builds a Windows .lnk shortcut through the Windows Script Host COM library, but only when the
''' target file exists. The function returns the shortcut's full path, or an empty string if the
''' target is missing, the file was not written, or any exception is thrown.
''' </summary>
Module NewShortcutFile
    Function MakeShortcut(ByVal nShortcutDirectory As String,
                          ByVal nShortcutName As String,
                          ByVal nTargetFile As String,
                          Optional ByVal nWorkDirectory As String = "",
                          Optional ByVal nDescription As String = "",
                          Optional ByVal nWindowStyle As Integer = 1, 'alt. Styles: 3=Maximized 7=Minimized
                          Optional ByVal nIconIndex As Integer = 0,
                          Optional ByVal nHotKey As String = "") As String
        'This function will return the path/filename of the shortcut (if successful)
        MakeShortcut = ""
        Try
            If IO.File.Exists(nTargetFile) Then
                ' A shortcut with the same name is deleted first, so the new one starts from blank
                ' properties and does not pick up an old description or hotkey, which are only set
                ' below when non-empty.
                If IO.File.Exists(nShortcutDirectory & "\" & nShortcutName & ".lnk") Then
                    IO.File.Delete(nShortcutDirectory & "\" & nShortcutName & ".lnk")
                End If
                If IO.Directory.Exists(nShortcutDirectory) = False Then
                    IO.Directory.CreateDirectory(nShortcutDirectory)
                End If
                'This is very important, a Shortcut is worthless if it has no working directory.
                If nWorkDirectory = "" Then nWorkDirectory = IO.Path.GetDirectoryName(nTargetFile)
                Dim wsh As New IWshRuntimeLibrary.WshShell
                Dim sc As IWshRuntimeLibrary.IWshShortcut
                sc = wsh.CreateShortcut(nShortcutDirectory & "\" & nShortcutName & ".lnk")
                With sc
                    .TargetPath = nTargetFile
                    .WorkingDirectory = nWorkDirectory
                    .WindowStyle = nWindowStyle 'to create a shortcut to minimized program is 7
                    ' IconLocation takes the form "path,index", so an nIconIndex of 2 gives
                    ' "target.exe,2".
                    .IconLocation = nTargetFile & "," & nIconIndex
                    If nDescription <> "" Then .Description = nDescription
                    If nHotKey <> "" Then .Hotkey = nHotKey
                    .Save()
                End With
                ' Success is judged by the .lnk file existing after Save, not by Save returning.
                If IO.File.Exists(nShortcutDirectory & "\" & nShortcutName & ".lnk") Then
                    MakeShortcut = nShortcutDirectory & "\" & nShortcutName & ".lnk"
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
End Module
