' Replacement of the commercial SFTP component Chilkat.SFtp (assembly ChilkatDotNet4), written from
' the wizard's calls in sFTPServer.vb. It has only the members the wizard uses and
' hands the work on to SSH.NET (Renci.SshNet). UnlockComponent stays the component's licence check:
' it refuses unless a test's own call set the Shared flag Unlocked.
Imports Renci.SshNet

Namespace Chilkat

    Public Class PercentDoneEventArgs
        Inherits EventArgs

        Public Property PercentDone As Integer
    End Class

    Public Class SFtp

        ''' <summary>
        ''' Set only by a test's own call. Nothing in the program or its scripts sets it, so the
        ''' component stays locked and every method fails.
        ''' </summary>
        Public Shared Unlocked As Boolean = False

        Public Event OnPercentDone(ByVal sender As Object, ByVal args As PercentDoneEventArgs)

        Public Property LastErrorText As String = ""
        Public Property LastMethodSuccess As Boolean = False
        Public Property AbortCurrent As Boolean = False

        Public Property HttpProxyHostname As String = ""
        Public Property HttpProxyPort As Integer = 0
        Public Property HttpProxyUsername As String = ""
        Public Property HttpProxyPassword As String = ""
        Public Property SocksHostname As String = ""
        Public Property SocksPort As Integer = 0
        Public Property SocksUsername As String = ""
        Public Property SocksPassword As String = ""

        Private Client As SftpClient = Nothing
        Private Host As String = ""
        Private Port As Integer = 22
        Private OpenFiles As New Dictionary(Of String, Stream)
        Private HandleCount As Integer = 0

        ''' <summary>
        ''' Starts the log of one method call. False (and a log line) while the component is locked.
        ''' </summary>
        Private Function Begin(ByVal nMethod As String) As Boolean
            LastErrorText = nMethod & ":" & vbNewLine
            LastMethodSuccess = False
            If Not Unlocked Then Log("The component is locked: the unlock code was refused.")
            Return Unlocked
        End Function

        Private Sub Log(ByVal nText As String)
            LastErrorText &= "    " & nText & vbNewLine
        End Sub

        Private Function Done(ByVal nSuccess As Boolean) As Boolean
            LastMethodSuccess = nSuccess
            Log(If(nSuccess, "Success.", "Failed."))
            Return nSuccess
        End Function

        ''' <summary>
        ''' The code argument is ignored: the result depends only on the Shared Unlocked flag, while
        ''' Chilkat's UnlockComponent decides by the code it is given.
        ''' </summary>
        Public Function UnlockComponent(ByVal code As String) As Boolean
            If Not Begin("UnlockComponent") Then Return Done(False)
            Log("Component unlocked.")
            Return Done(True)
        End Function

        ''' <summary>
        ''' Unlike Chilkat, whose Connect opens the SSH connection, this stub only stores the host
        ''' and port and succeeds for any non-empty host. No network contact happens until
        ''' AuthenticatePw.
        ''' </summary>
        Public Function Connect(ByVal hostname As String, ByVal port As Integer) As Boolean
            If Not Begin("Connect") Then Return Done(False)
            Host = hostname
            Me.Port = port
            Log("Server " & Host & ":" & Me.Port & " (the SSH connection opens with AuthenticatePw).")
            Return Done(Host <> "")
        End Function

        ''' <summary>
        ''' The whole SSH and SFTP connection opens here, through the HTTP proxy if its hostname is
        ''' set, otherwise through SOCKS5 if that hostname is set.
        ''' </summary>
        Public Function AuthenticatePw(ByVal login As String, ByVal password As String) As Boolean
            If Not Begin("AuthenticatePw") Then Return Done(False)
            Try
                Dim auth As New PasswordAuthenticationMethod(login, password)
                Dim info As ConnectionInfo
                If HttpProxyHostname <> "" Then
                    Log("HTTP proxy " & HttpProxyHostname & ":" & HttpProxyPort)
                    info = New ConnectionInfo(Host, Port, login, ProxyTypes.Http, HttpProxyHostname, HttpProxyPort, HttpProxyUsername, HttpProxyPassword, auth)
                ElseIf SocksHostname <> "" Then
                    Log("SOCKS5 proxy " & SocksHostname & ":" & SocksPort)
                    info = New ConnectionInfo(Host, Port, login, ProxyTypes.Socks5, SocksHostname, SocksPort, SocksUsername, SocksPassword, auth)
                Else
                    info = New ConnectionInfo(Host, Port, login, auth)
                End If
                CloseClient()
                Client = New SftpClient(info)
                Log("Connecting to " & Host & ":" & Port & " as " & login)
                Client.Connect()
                Return Done(True)
            Catch ex As Exception
                Log(ex.Message)
                Client = Nothing
                Return Done(False)
            End Try
        End Function

        Public Function InitializeSftp() As Boolean
            If Not Begin("InitializeSftp") Then Return Done(False)
            ' SftpClient.Connect already started the sftp subsystem.
            If Not IsConnected Then Log("Not connected.")
            Return Done(IsConnected)
        End Function

        ''' <summary>
        ''' followLinks and isHandle are ignored, so filename is always read as a path, whereas
        ''' Chilkat reads it as a handle from OpenFile when isHandle is True.
        ''' </summary>
        Public Function GetFileSize32(ByVal filename As String, ByVal followLinks As Boolean, ByVal isHandle As Boolean) As Integer
            If Not Begin("GetFileSize32") Then
                Done(False)
                Return -1
            End If
            Try
                Dim size As Integer = CInt(Client.GetAttributes(filename).Size)
                Log(filename & ": " & size & " bytes")
                Done(True)
                Return size
            Catch ex As Exception
                Log(filename & ": " & ex.Message)
                Done(False)
                Return -1
            End Try
        End Function

        Public Function DownloadFileByName(ByVal remoteFilePath As String, ByVal localFilePath As String) As Boolean
            If Not Begin("DownloadFileByName") Then Return Done(False)
            Dim aborted As Boolean = False
            Try
                Log(remoteFilePath & " -> " & localFilePath)
                Using remote As Stream = Client.OpenRead(remoteFilePath), local As Stream = File.Create(localFilePath)
                    Dim size As Long = remote.Length
                    Dim count As Long = 0
                    Dim percent As Integer = 0
                    Dim buffer(32767) As Byte
                    Dim n As Integer = remote.Read(buffer, 0, buffer.Length)
                    Do While n > 0
                        local.Write(buffer, 0, n)
                        count += n
                        ' The event comes only when a whole percent more is done.
                        If size > 0 AndAlso count * 100 \ size > percent Then
                            percent = CInt(count * 100 \ size)
                            RaiseEvent OnPercentDone(Me, New PercentDoneEventArgs With {.PercentDone = percent})
                        End If
                        If AbortCurrent Then
                            aborted = True
                            Exit Do
                        End If
                        n = remote.Read(buffer, 0, buffer.Length)
                    Loop
                    Log(count & " bytes received")
                End Using
                If aborted Then
                    AbortCurrent = False
                    File.Delete(localFilePath)
                    Log("Aborted by AbortCurrent, partial file deleted.")
                    Return Done(False)
                End If
                Return Done(True)
            Catch ex As Exception
                Log(ex.Message)
                Return Done(False)
            End Try
        End Function

        ''' <summary>
        ''' createDisposition is ignored, and any access other than readOnly fails and returns
        ''' Nothing, while Chilkat's OpenFile also accepts write access modes.
        ''' </summary>
        Public Function OpenFile(ByVal remoteFilePath As String, ByVal access As String, ByVal createDisposition As String) As String
            If Not Begin("OpenFile") Then
                Done(False)
                Return Nothing
            End If
            Try
                If access <> "readOnly" Then Throw New NotSupportedException("Only readOnly access is replaced.")
                HandleCount += 1
                Dim handle As String = "h" & HandleCount
                OpenFiles(handle) = Client.OpenRead(remoteFilePath)
                Log(remoteFilePath & ": handle " & handle)
                Done(True)
                Return handle
            Catch ex As Exception
                Log(remoteFilePath & ": " & ex.Message)
                Done(False)
                Return Nothing
            End Try
        End Function

        Public Function ReadFileText(ByVal handle As String, ByVal numBytes As Integer, ByVal charset As String) As String
            If Not Begin("ReadFileText") Then
                Done(False)
                Return Nothing
            End If
            Try
                Dim buffer(numBytes - 1) As Byte
                Dim count As Integer = 0
                Dim n As Integer = 1
                Do While count < numBytes AndAlso n > 0
                    n = OpenFiles(handle).Read(buffer, count, numBytes - count)
                    count += n
                Loop
                Dim enc As Encoding
                Select Case charset.ToLower
                    Case "unicode" : enc = Encoding.Unicode
                    Case "utf-8" : enc = Encoding.UTF8
                    Case "ansi" : enc = Encoding.Default
                    Case Else : enc = Encoding.GetEncoding(charset)
                End Select
                ' The reader drops a byte order mark.
                Dim text As String = New StreamReader(New MemoryStream(buffer, 0, count), enc).ReadToEnd
                Log(count & " bytes read as " & charset)
                Done(True)
                Return text
            Catch ex As Exception
                Log(ex.Message)
                Done(False)
                Return Nothing
            End Try
        End Function

        Public Function CloseHandle(ByVal handle As String) As Boolean
            If Not Begin("CloseHandle") Then Return Done(False)
            Dim remote As Stream = Nothing
            If handle Is Nothing OrElse Not OpenFiles.TryGetValue(handle, remote) Then
                Log("Unknown handle " & handle)
                Return Done(False)
            End If
            OpenFiles.Remove(handle)
            Try
                remote.Dispose()
                Log("handle " & handle & " closed")
                Return Done(True)
            Catch ex As Exception
                Log(ex.Message)
                Return Done(False)
            End Try
        End Function

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return Client IsNot Nothing AndAlso Client.IsConnected
            End Get
        End Property

        Public Sub Disconnect()
            If Not Begin("Disconnect") Then
                Done(False)
                Exit Sub
            End If
            CloseClient()
            Done(True)
        End Sub

        Private Sub CloseClient()
            For Each h As Stream In OpenFiles.Values
                h.Dispose()
            Next
            OpenFiles.Clear()
            If Client IsNot Nothing Then
                Client.Dispose()
                Client = Nothing
            End If
        End Sub

    End Class

End Namespace
