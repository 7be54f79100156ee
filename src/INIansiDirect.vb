' Reads and writes single key values of an INI file through the ANSI Windows profile functions in
' kernel32. DirectWrite and DirectRead are independent calls that each take the file path, section
' and key, and neither keeps any state between calls.
Imports System.Runtime.InteropServices

Module INIansiDirect
    '######## DASINI ###################################################
    ' Deklarationen für direkte INI-Bearbeitung
    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String,
                                         ByVal lpKeyName As String,
                                         ByVal lpString As String,
                                         ByVal lpFileName As String) As Integer

    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String,
                                       ByVal lpKeyName As String,
                                       ByVal lpDefault As String,
                                       ByVal lpReturnedString As String,
                                       ByVal nSize As Integer,
                                       ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Returns True only when the API reports success with a nonzero result; if the call itself
    ''' raises, On Error Resume Next leaves the result False.
    ''' </summary>
    Public Function DirectWrite(nFile As String, nSektion As String, nKey As String, nValue As String) As Boolean
        On Error Resume Next
        Dim nResult As Boolean = False
        nResult = (WritePrivateProfileString(nSektion, nKey, nValue, nFile) <> 0)
        Return nResult
    End Function

    Public Function DirectRead(nFile As String, nSektion As String, nKey As String,
                               Optional nDefault As String = "",
                               Optional nBufferSize As Integer = 1024) As String
        On Error Resume Next
        Dim nResult As String = nDefault
        Dim nPuffer As String
        Dim nValL As Integer
        ' A missing file returns nDefault at once, without calling the API.
        If Not IO.File.Exists(nFile) Then
            Return nResult
        End If
        nPuffer = Space(nBufferSize)
        ' The API fills the space-filled buffer and returns the count of characters copied, so
        ' Left trims the unused padding; a missing key yields nDefault.
        nValL = GetPrivateProfileString(nSektion, nKey, nDefault, nPuffer, nBufferSize, nFile)
        nResult = Left(nPuffer, nValL)
        Return nResult
    End Function
End Module
