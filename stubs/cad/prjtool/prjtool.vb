' Stand-in for the CAD program's project tool prjtool.exe (see stubs/cad/setup.sh). Projects are
' folders "<Name>.prj" in <Net>\Prj, listed in <Net>\Prj\Project.Dat.xml; the Net folder comes
' from the registry values NetDrive and NetPath of the program's InstallRoot.
'   prjtool "<name>" -getpath "<outfile>"     writes the project's folder, or an empty line
'   prjtool "<name>" -create <machine> -name  creates the project with the next number
Imports System.Xml

Module prjtool
    Function Main(ByVal args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("prjtool ""<name>"" -getpath ""<outfile>"" | prjtool ""<name>"" -create <machine> -name")
            Return 1
        End If
        Dim key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Nemetschek\Allplan\2024.0\InstallRoot")
        Dim prjDir As String = IO.Path.Combine(key.GetValue("NetDrive", "") & key.GetValue("NetPath", ""), "Prj")
        Dim datFile As String = IO.Path.Combine(prjDir, "Project.Dat.xml")
        Dim doc As New XmlDocument
        doc.Load(datFile)
        Dim found As XmlNode = Nothing
        Dim lastNumber As Long = 0
        For Each prj As XmlNode In doc.DocumentElement.ChildNodes
            If prj.Item("Name") IsNot Nothing AndAlso String.Equals(prj.Item("Name").InnerText, args(0), StringComparison.OrdinalIgnoreCase) Then found = prj
            If prj.Item("Number") IsNot Nothing Then lastNumber = Math.Max(lastNumber, CLng(prj.Item("Number").InnerText))
        Next
        Select Case args(1).ToLower
            Case "-getpath"
                IO.File.WriteAllText(args(2), If(found Is Nothing, "", IO.Path.Combine(prjDir, found.Item("Name").InnerText & ".prj")) & vbCrLf, Text.Encoding.Default)
            Case "-create"
                IO.Directory.CreateDirectory(IO.Path.Combine(prjDir, args(0) & ".prj"))
                Dim prj As XmlElement = doc.CreateElement("Project")
                prj.AppendChild(doc.CreateElement("Number")).InnerText = CStr(lastNumber + 1)
                prj.AppendChild(doc.CreateElement("Name")).InnerText = args(0)
                doc.DocumentElement.AppendChild(prj)
                doc.Save(datFile)
            Case Else
                Return 1
        End Select
        Return 0
    End Function
End Module
