' Stand-in for the CAD program's workgroup user tool putuser.exe (see stubs/cad/setup.sh).
'   putuser -o "<file>"   writes the workgroup's users from <Net>\Net\user.cfg to <file> in UTF-16,
'                         one line "id|iddir|pwd|username|x|path" each.
' The Net folder comes from the registry values NetDrive and NetPath of the program's InstallRoot;
' user.cfg (UTF-16) holds the users in that line form; lines starting with ";" are comments.
Module putuser
    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 OrElse args(0).ToLower <> "-o" Then
            Console.Error.WriteLine("putuser -o ""<file>""")
            Return 1
        End If
        Dim key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Nemetschek\Allplan\2024.0\InstallRoot")
        Dim userCfg As String = IO.Path.Combine(key.GetValue("NetDrive", "") & key.GetValue("NetPath", ""), "Net", "user.cfg")
        Dim users As New List(Of String)
        For Each line As String In IO.File.ReadAllLines(userCfg, Text.Encoding.Unicode)
            If line.Trim <> "" AndAlso Not line.StartsWith(";") AndAlso line.Split("|"c).Length >= 6 Then users.Add(line.Trim)
        Next
        IO.File.WriteAllLines(args(1), users, Text.Encoding.Unicode)
        Return 0
    End Function
End Module
