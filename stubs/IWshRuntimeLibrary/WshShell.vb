' Stand-in for the Windows Script Host's shell-link COM interop (IWshRuntimeLibrary): there is no
' COM here. Save writes a plain key=value text file, not a real .lnk file.
Namespace IWshRuntimeLibrary

    Public Class WshShell
        Public Function CreateShortcut(ByVal PathLink As String) As IWshShortcut
            Return New IWshShortcut(PathLink)
        End Function
    End Class

    Public Class IWshShortcut
        Private ReadOnly FullName As String
        Public Property TargetPath As String = ""
        Public Property WorkingDirectory As String = ""
        Public Property WindowStyle As Integer = 1
        Public Property IconLocation As String = ""
        Public Property Description As String = ""
        Public Property Hotkey As String = ""

        Friend Sub New(ByVal PathLink As String)
            FullName = PathLink
        End Sub

        Public Sub Save()
            IO.File.WriteAllText(FullName,
                "; Shell link written by the IWshRuntimeLibrary stand-in (plain text, not a real .lnk)" & vbCrLf &
                "[Shortcut]" & vbCrLf &
                "TargetPath=" & TargetPath & vbCrLf &
                "WorkingDirectory=" & WorkingDirectory & vbCrLf &
                "WindowStyle=" & WindowStyle & vbCrLf &
                "IconLocation=" & IconLocation & vbCrLf &
                "Description=" & Description & vbCrLf &
                "Hotkey=" & Hotkey & vbCrLf)
        End Sub
    End Class

End Namespace
