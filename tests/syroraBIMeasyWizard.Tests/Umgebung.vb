Imports System.Reflection

''' <summary>
''' What the tests share: the stand-ins' run folder (BIMEASY_RUN, set up by tests/run.sh), fresh
''' globals for each test, reflection on the wizard's private members and answers to message boxes.
''' </summary>
Module Umgebung

    Public ReadOnly RunDir As String = If(Environment.GetEnvironmentVariable("BIMEASY_RUN"), "/tmp/bimeasy-run")

    ''' <summary>
    ''' Points the globals at a new temporary folder and settings file and at the server stand-in,
    ''' and reads the CAD stand-in's folders as Sub Main does, with no package installed in them.
    ''' Returns the temporary folder.
    ''' </summary>
    Public Function Neu() As String
        Dim tmp As String = Path.Combine(Path.GetTempPath(), "bimeasy-test-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(tmp)
        PfadTmp = tmp
        iniWindows = New INIunicode(Path.Combine(tmp, "settings.ini"))
        sFTPhost = "127.0.0.1" : sFTPport = 2222 : sFTPuser = "bimeasy" : sFTPpwd = "bimeasy-sftp" : sFTPfolder = "web"
        ProxyType = 0 : ProxyHost = "" : ProxyPort = "" : ProxyUser = "" : ProxyPassword = ""
        LicStrings.Clear() : LicOK = False
        For i As Integer = 0 To UBound(LicInfo) : LicInfo(i) = "" : Next
        Chilkat.SFtp.Unlocked = False
        PfadeLesen()
        For Each d As String In {Allpl_PathProgramData & "/ETC/" & ProduktName, Allpl_PathNet & "/STD/" & ProduktName}
            If Directory.Exists(d) Then Directory.Delete(d, True)
            File.Delete(d & "." & ProgrammVersion)
        Next
        Return tmp
    End Function

    Public Function Feld(ByVal o As Object, ByVal Name As String) As Object
        Return o.GetType.GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(o)
    End Function

    Public Sub FeldSetzen(ByVal o As Object, ByVal Name As String, ByVal Wert As Object)
        o.GetType.GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(o, Wert)
    End Sub

    Public Function Aufruf(ByVal o As Object, ByVal Name As String, ParamArray Args() As Object) As Object
        Return o.GetType.GetMethod(Name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(o, Args)
    End Function

    ''' <summary>
    ''' Runs nAktion while a timer answers every message box with its first button (OK or Yes, or
    ''' nNein: No). Returns the texts of the boxes answered.
    ''' </summary>
    Public Function MitMeldungen(ByVal nAktion As Action, Optional ByVal nNein As Boolean = False) As List(Of String)
        Dim Texte As New List(Of String)
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                                   If f.GetType.Name.Contains("MessageBox") Then
                                       Texte.Add(MeldungsText(f))
                                       f.DialogResult = If(nNein, DialogResult.No, If(f.Controls.OfType(Of Button).Any(Function(b) b.DialogResult = DialogResult.Yes), DialogResult.Yes, DialogResult.OK))
                                       f.Close()
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            nAktion()
        Finally
            t.Stop()
            t.Dispose()
        End Try
        Return Texte
    End Function

    ''' <summary>
    ''' The message of a message box form: the longest text among its string fields.
    ''' </summary>
    Private Function MeldungsText(ByVal f As Form) As String
        Dim Text As String = f.Text
        For Each fi As FieldInfo In f.GetType.GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
            If fi.FieldType Is GetType(String) Then
                Dim s As String = CStr(fi.GetValue(f))
                If s IsNot Nothing AndAlso s.Length > Text.Length Then Text = s
            End If
        Next
        Return Text
    End Function

    ''' <summary>
    ''' Whether the text box hides what is typed: two texts of the same length then look the same.
    ''' </summary>
    Public Function Maskiert(ByVal t As TextBox) As Boolean
        Dim Bilder As New List(Of String)
        For Each s As String In {"abcdef", "WXYZ12"}
            t.Text = s
            Using b As New Drawing.Bitmap(t.Width, t.Height), m As New MemoryStream
                t.DrawToBitmap(b, New Drawing.Rectangle(0, 0, t.Width, t.Height))
                b.Save(m, Drawing.Imaging.ImageFormat.Png)
                Bilder.Add(Convert.ToBase64String(m.ToArray))
            End Using
        Next
        Return Bilder(0) = Bilder(1)
    End Function

    ''' <summary>
    ''' A wizard as Sub Main opens it: Load builds the pages, Shown runs the start-up checks.
    ''' </summary>
    Public Function WizardZeigen() As Form_Wizard
        Dim w As New Form_Wizard
        w.Show()
        Application.DoEvents()
        Return w
    End Function

End Module
