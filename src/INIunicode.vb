Imports System.IO
Imports System.Text

''' <summary>
''' A settings file in INI form ([Section] and Key=Value lines), written as UTF-16. Sections and
''' keys match in any case.
''' </summary>
Public Class INIunicode

    Public Property Pfad As String

    Public Sub New(ByVal nPfad As String)
        Pfad = nPfad
    End Sub

    Public Function WertLesen(ByVal nSektion As String, ByVal nKey As String, Optional ByVal nDefault As String = "", Optional ByVal nBufferSize As Integer = 1024) As String
        Return INIunicodeDirect.DirectRead(Pfad, nSektion, nKey, nDefault, nBufferSize)
    End Function

    ''' <summary>
    ''' Sets the key, adding the section or the file when they are missing. Returns False when the
    ''' file cannot be written.
    ''' </summary>
    Public Function WertSchreiben(ByVal nSektion As String, ByVal nKey As String, ByVal nValue As String) As Boolean
        Try
            Dim Zeilen As New List(Of String)
            If File.Exists(Pfad) Then Zeilen.AddRange(File.ReadAllLines(Pfad, Encoding.Default))
            Dim Sektion As Integer = INIunicodeDirect.SektionFinden(Zeilen, nSektion)
            If Sektion < 0 Then
                Zeilen.Add("[" & nSektion & "]")
                Zeilen.Add(nKey & "=" & nValue)
            Else
                Dim Einfuegen As Integer = Sektion + 1
                For i As Integer = Sektion + 1 To Zeilen.Count - 1
                    If Zeilen(i).Trim.StartsWith("[") Then Exit For
                    If INIunicodeDirect.KeyVon(Zeilen(i)) = nKey.ToLower Then
                        Zeilen(i) = nKey & "=" & nValue
                        Einfuegen = -1
                        Exit For
                    End If
                    If Zeilen(i).Trim <> "" Then Einfuegen = i + 1
                Next
                If Einfuegen > -1 Then Zeilen.Insert(Einfuegen, nKey & "=" & nValue)
            End If
            If Path.GetDirectoryName(Pfad) <> "" Then Directory.CreateDirectory(Path.GetDirectoryName(Pfad))
            File.WriteAllLines(Pfad, Zeilen, Encoding.Unicode)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class

Module INIunicodeDirect

    ''' <summary>
    ''' Reads one key; a byte order mark tells the file's encoding, else the system's code page.
    ''' Values longer than nBufferSize - 1 characters come back cut off, as from the system call.
    ''' </summary>
    Public Function DirectRead(ByVal nFile As String, ByVal nSektion As String, ByVal nKey As String,
                               Optional ByVal nDefault As String = "",
                               Optional ByVal nBufferSize As Integer = 1024) As String
        Dim nResult As String = nDefault
        Try
            If nFile = "" OrElse Not File.Exists(nFile) Then Return nResult
            Dim Zeilen As New List(Of String)(File.ReadAllLines(nFile, Encoding.Default))
            Dim Sektion As Integer = SektionFinden(Zeilen, nSektion)
            If Sektion < 0 Then Return nResult
            For i As Integer = Sektion + 1 To Zeilen.Count - 1
                If Zeilen(i).Trim.StartsWith("[") Then Exit For
                If KeyVon(Zeilen(i)) = nKey.ToLower Then
                    nResult = Zeilen(i).Substring(Zeilen(i).IndexOf("=") + 1).Trim
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
        If nBufferSize > 0 AndAlso nResult.Length > nBufferSize - 1 Then nResult = Strings.Left(nResult, nBufferSize - 1)
        Return nResult
    End Function

    Friend Function SektionFinden(ByVal Zeilen As List(Of String), ByVal nSektion As String) As Integer
        For i As Integer = 0 To Zeilen.Count - 1
            If Zeilen(i).Trim.ToLower = "[" & nSektion.Trim.ToLower & "]" Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The key of a Key=Value line in lower case, or "" for any other line.
    ''' </summary>
    Friend Function KeyVon(ByVal nZeile As String) As String
        If nZeile.IndexOf("=") < 1 Then Return ""
        Return nZeile.Substring(0, nZeile.IndexOf("=")).Trim.ToLower
    End Function

End Module
