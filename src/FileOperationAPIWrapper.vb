Imports System.IO

''' <summary>
''' Moves files and folders to the recycle bin. Where the Windows shell has none, the desktop's
''' trash folder (XDG_DATA_HOME/Trash, with its .trashinfo record) takes them.
''' </summary>
Public Class FileOperationAPIWrapper

    ''' <summary>
    ''' The result does not say which branch ran. It is True only when nothing exists at nPath
    ''' afterwards.
    ''' </summary>
    Public Function MoveToRecycleBin(ByVal nPath As String) As Boolean
        Try
            ' Only an existing directory goes to DeleteDirectory. Every other path, missing ones
            ' included, goes to DeleteFile.
            If Directory.Exists(nPath) Then
                My.Computer.FileSystem.DeleteDirectory(nPath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
            Else
                My.Computer.FileSystem.DeleteFile(nPath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
            End If
        Catch ex As Exception
            ' Any exception from the shell call leads to this fallback.
            Try
                Dim Daten As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
                If String.IsNullOrEmpty(Daten) Then Daten = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ".local/share")
                Dim Papierkorb As String = Path.Combine(Daten, "Trash")
                Directory.CreateDirectory(Path.Combine(Papierkorb, "files"))
                Directory.CreateDirectory(Path.Combine(Papierkorb, "info"))
                ' Trailing separators are trimmed so that GetFileName returns the folder's own
                ' name. For example, "/home/u/docs/" gives "docs".
                Dim Voll As String = Path.GetFullPath(nPath).TrimEnd("/"c, "\"c)
                Dim Name As String = Path.GetFileName(Voll)
                Dim Nr As Integer = 1
                ' On a name clash, "a.txt" becomes "a.txt.2", then "a.txt.3". The info record
                ' takes the same name, so file and record stay paired.
                Do While File.Exists(Path.Combine(Papierkorb, "files", Name)) OrElse Directory.Exists(Path.Combine(Papierkorb, "files", Name))
                    Nr += 1
                    Name = Path.GetFileName(Voll) & "." & Nr
                Loop
                File.WriteAllText(Path.Combine(Papierkorb, "info", Name & ".trashinfo"),
                                  "[Trash Info]" & vbLf & "Path=" & Uri.EscapeUriString(Voll) & vbLf & "DeletionDate=" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & vbLf)
                If Directory.Exists(Voll) Then
                    Directory.Move(Voll, Path.Combine(Papierkorb, "files", Name))
                Else
                    File.Move(Voll, Path.Combine(Papierkorb, "files", Name))
                End If
            Catch ex2 As Exception
                Return False
            End Try
        End Try
        ' A failed fallback has already returned False.
        Return Not (File.Exists(nPath) OrElse Directory.Exists(nPath))
    End Function

End Class
