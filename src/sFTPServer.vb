' Wraps one shared Chilkat SFtp object in module functions that unlock the component, connect
' through an optional HTTP or SOCKS proxy, read a file size, download a file, read a remote file
' into a string and disconnect. Each function returns its outcome and can pass the component's
' last error text through sFTPlog, which masks the unlock code, to txt_WriteAll for a log file.
' All calls share the one connection, so unlock and connect must run before the transfer
' functions. sFTPdownload stores progress bars and a cancel box in module fields, and the progress
' event handler reads those fields while the transfer runs. The file also holds a ListView
' subclass that keeps child controls laid over chosen cells, and an extension that sets a
' ListView's non-public DoubleBuffered property.
Imports System.IO
Imports System.ComponentModel
Imports Chilkat

Module sFTPServer
    ''' <summary>
    ''' The single connection used by every function here; WithEvents routes its progress events to
    ''' sftp_OnPercentDone.
    ''' </summary>
    Private WithEvents sFTP As New Chilkat.SFtp
    ''' <summary>
    ''' Text box whose Tag is polled for "cancel" during a transfer; set by sFTPdownload and kept
    ''' until the next download.
    ''' </summary>
    Private CancelButton As TextBox = Nothing
    Private ProgressDetail As ProgressBarEX = Nothing
    Private ProgressAll As ProgressBarEX = Nothing
    ''' <summary>
    ''' Value of the overall bar when the current file began, so this file's progress is added on
    ''' top of it.
    ''' </summary>
    Private ProgressAllValue As Long = 0
    ''' <summary>
    ''' Shared result flag that every public function resets at its start, so each call overwrites
    ''' the last one's value.
    ''' </summary>
    Private nSuccess As Boolean = False
    Private nValue As Long = 0

    ''' <summary>
    ''' Matches the ResolveEventHandler signature. For any name starting with "ChilkatDotNet" it
    ''' loads ChilkatDotNet4.dll from the first folder that has it, in this order: startup path,
    ''' PfadTmp, PfadSystem. Returning Nothing lets resolution fail as usual.
    ''' </summary>
    Public Function sFTPeventHandler(ByVal sender As Object, ByVal args As System.ResolveEventArgs) As System.Reflection.Assembly
        If args.Name.StartsWith("ChilkatDotNet") Then
            If File.Exists(Application.StartupPath & "\ChilkatDotNet4.dll") Then
                Return System.Reflection.Assembly.LoadFile(Application.StartupPath & "\ChilkatDotNet4.dll")
            ElseIf File.Exists(PfadTmp & "\ChilkatDotNet4.dll") Then
                Return System.Reflection.Assembly.LoadFile(PfadTmp & "\ChilkatDotNet4.dll")
            ElseIf File.Exists(PfadSystem & "\ChilkatDotNet4.dll") Then
                Return System.Reflection.Assembly.LoadFile(PfadSystem & "\ChilkatDotNet4.dll")
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Function sFTPunlock(Optional ByVal nLogFile As String = "") As Boolean
        nSuccess = False

        Try
            ' The log file is deleted before unlocking; a failed delete is ignored and the unlock
            ' still runs.
            If nLogFile.Trim <> "" AndAlso File.Exists(nLogFile) Then
                File.Delete(nLogFile)
            End If
        Catch ex As Exception

        End Try

        Try
            Try
                ' An exception leaves nSuccess False. The Finally returns it either way and logs
                ' the error text with the unlock code masked.
                nSuccess = sFTP.UnlockComponent("UNLOCKPREFIX.UNLOCKID_UNLOCKKEY")
            Catch ex As Exception

            End Try

        Finally

            sFTPunlock = nSuccess

            If nLogFile.Trim <> "" Then
                txt_WriteAll(nLogFile, sFTPlog(sFTP.LastErrorText), True, True)
            End If

        End Try

    End Function

    Public Function sFTPconnect(ByVal sftp_Hostname As String, ByVal sftp_Port As Integer, ByVal sftp_Username As String, ByVal sftp_Password As String, _
                                ByVal ProxyType As Integer, _
                                ByVal Proxy_Hostname As String, ByVal Proxy_Port As String, ByVal Proxy_Username As String, ByVal Proxy_Password As String, _
                                Optional ByVal nLogFile As String = "") As Boolean
        nSuccess = False

        Try
            Try
                ' Every proxy setting is reset on each call, to empty hosts and ports 3128 and
                ' 1080, so a proxy from an earlier connection does not carry over.
                sFTP.HttpProxyHostname = ""
                sFTP.HttpProxyPort = 3128
                sFTP.HttpProxyUsername = ""
                sFTP.HttpProxyPassword = ""
                sFTP.SocksHostname = ""
                sFTP.SocksPort = 1080
                sFTP.SocksUsername = ""
                sFTP.SocksPassword = ""
                ' ProxyType 1 selects HTTP and 2 selects SOCKS; any other value connects directly.
                ' Blank fields keep the reset values. For example, port " 8080 " becomes 8080, but
                ' "abc" keeps 3128 or 1080.
                If ProxyType = 1 Then
                    If Proxy_Hostname.Trim <> "" Then
                        sFTP.HttpProxyHostname = Proxy_Hostname.Trim
                    End If
                    If Proxy_Port.Trim <> "" AndAlso IsNumeric(Proxy_Port.Trim) Then
                        sFTP.HttpProxyPort = CInt(Proxy_Port.Trim)
                    End If
                    If Proxy_Username.Trim <> "" Then
                        sFTP.HttpProxyUsername = Proxy_Username.Trim
                    End If
                    If Proxy_Password.Trim <> "" Then
                        sFTP.HttpProxyPassword = Proxy_Password.Trim
                    End If
                ElseIf ProxyType = 2 Then
                    If Proxy_Hostname.Trim <> "" Then
                        sFTP.SocksHostname = Proxy_Hostname.Trim
                    End If
                    If Proxy_Port.Trim <> "" AndAlso IsNumeric(Proxy_Port.Trim) Then
                        sFTP.SocksPort = CInt(Proxy_Port.Trim)
                    End If
                    If Proxy_Username.Trim <> "" Then
                        sFTP.SocksUsername = Proxy_Username.Trim
                    End If
                    If Proxy_Password.Trim <> "" Then
                        sFTP.SocksPassword = Proxy_Password.Trim
                    End If
                End If

                Try
                    ' Connect, password authentication and SFTP initialisation run in that order.
                    ' Each runs only if the one before succeeded, and nSuccess is cleared first so
                    ' an exception leaves False.
                    nSuccess = sFTP.Connect(sftp_Hostname.Trim, sftp_Port)
                Catch ex As Exception

                End Try
                If nSuccess = True Then
                    nSuccess = False
                    Try
                        nSuccess = sFTP.AuthenticatePw(sftp_Username.Trim, sftp_Password.Trim)
                    Catch ex As Exception

                    End Try
                End If
                If nSuccess = True Then
                    nSuccess = False

                    ' We'll need to initialize the SFTP subsystem for this SSH connection.
                    Try
                        nSuccess = sFTP.InitializeSftp()
                    Catch ex As Exception

                    End Try
                End If

            Catch ex As Exception

            End Try
        Finally

            sFTPconnect = nSuccess

            If nLogFile.Trim <> "" Then
                Dim nLog As String = sFTPlog(sFTP.LastErrorText)
                ' User name and password are masked in the log. The empty check matters because
                ' String.Replace throws on an empty search string.
                If sftp_Username <> "" Then nLog = nLog.Replace(sftp_Username, "*")
                If sftp_Password <> "" Then nLog = nLog.Replace(sftp_Password, "*")
                txt_WriteAll(nLogFile, nLog, True, True)
            End If

        End Try

    End Function

    Public Function sFTPsize(ByVal RemoteFilePath As String, Optional ByVal nLogFile As String = "") As Integer
        Dim nResult As Integer = -1

        Try
            ' Any exception returns -1, which sFTPtoString treats as "file not available".
            nResult = sFTP.GetFileSize32(RemoteFilePath, False, False)
        Catch ex As Exception

        Finally
            sFTPsize = nResult

            If nLogFile.Trim <> "" Then
                txt_WriteAll(nLogFile, sFTPlog(sFTP.LastErrorText), True, True)
            End If
        End Try

    End Function

    Public Function sFTPdownload(ByVal RemoteFilePath As String, ByVal LocalFilePath As String, ByVal nProgressColor As Color, ByVal nProgressDetail As ProgressBarEX, ByVal nProgressAll As ProgressBarEX, ByVal nCancelButton As TextBox, Optional ByVal nLogFile As String = "") As Boolean
        nSuccess = False

        Try
            ' The controls go into module fields because sftp_OnPercentDone has no other way to
            ' reach them. Both bars get the same colour.
            CancelButton = nCancelButton

            ProgressDetail = nProgressDetail
            If Not IsNothing(nProgressDetail) Then
                ProgressDetail.colorAverage = nProgressColor
                ProgressDetail.colorValue = nProgressColor
            End If

            ProgressAll = nProgressAll
            If Not IsNothing(nProgressAll) Then
                ProgressAll.colorAverage = nProgressColor
                ProgressAll.colorValue = nProgressColor
            End If

            If Not IsNothing(ProgressAll) Then
                ' A Tag of Nothing converts to 0. A non-numeric Tag throws into the Catch below,
                ' and ProgressAllValue then keeps its value from the previous download.
                ProgressAllValue = CLng(nProgressAll.Tag)
            Else
                ProgressAllValue = 0
            End If

        Catch ex As Exception
        End Try

        Try
            Try

                Try
                    ' The local target is removed before the download; if removal fails, the
                    ' download is still attempted.
                    If File.Exists(LocalFilePath) Then
                        File.Delete(LocalFilePath)
                    End If
                Catch ex As Exception
                End Try

                nSuccess = sFTP.DownloadFileByName(RemoteFilePath, LocalFilePath)

            Catch ex As Exception

            End Try
        Catch ex As Exception

        Finally

            sFTPdownload = nSuccess

            If nLogFile.Trim <> "" Then
                txt_WriteAll(nLogFile, sFTPlog(sFTP.LastErrorText), True, True)
            End If

        End Try
    End Function

    ''' <summary>
    ''' On success nString gets the whole remote file decoded with Charset; on failure it is left as
    ''' "". Success of each step is judged by LastMethodSuccess, not by exceptions.
    ''' </summary>
    Public Function sFTPtoString(ByRef nString As String, ByVal RemoteFilePath As String, Optional ByVal Charset As String = "unicode") As Boolean
        nSuccess = False
        nString = ""

        Dim nHandle As String = ""
        Dim nSize As Integer = 0
        Dim nStringNew As String = ""

        Try
            ' The size comes first because ReadFileText needs a byte count; it is called without a
            ' log file, so nothing is logged here.
            nSize = sFTPsize(RemoteFilePath)
            If nSize > -1 Then
                nSuccess = True
            End If

            If nSuccess = True Then
                nSuccess = False
                Try
                    ' The handle stays "" unless OpenFile returns one, and the Finally closes it
                    ' only when it is set.
                    nHandle = sFTP.OpenFile(RemoteFilePath, "readOnly", "openExisting")
                Catch ex As Exception
                Finally
                    If sFTP.LastMethodSuccess <> True Then
                        Debug.WriteLine(sFTP.LastErrorText)
                    Else
                        nSuccess = True
                    End If
                End Try
            End If

            If nSuccess = True Then
                nSuccess = False
                Try
                    nStringNew = sFTP.ReadFileText(nHandle, nSize, Charset)
                Catch ex As Exception
                Finally
                    If sFTP.LastMethodSuccess <> True Then
                        Debug.WriteLine(sFTP.LastErrorText)
                    Else
                        nSuccess = True
                    End If
                End Try
            End If

        Catch ex As Exception

        Finally
            ' The remote file is closed again, whatever the read gave.
            If nHandle <> "" Then sFTP.CloseHandle(nHandle)
            ' Non-empty text is also required. A 0-byte file has size 0 (> -1), opens and reads
            ' "", so the call still returns False.
            If nStringNew <> "" AndAlso nSuccess = True Then
                sFTPtoString = True
                nString = nStringNew
            Else
                sFTPtoString = False
            End If
        End Try

    End Function

    Public Function sFTPdisconnect(Optional ByVal nLogFile As String = "") As Boolean
        nSuccess = False

        Try
            ' When not connected, the call returns False at once without writing the log. If
            ' IsConnected throws, the disconnect is attempted anyway.
            If Not sFTP.IsConnected Then
                sFTPdisconnect = False
                Exit Function
            End If
        Catch ex As Exception
        End Try

        Try
            Try
                Try
                    sFTP.Disconnect()
                Catch ex As Exception
                Finally
                    If sFTP.LastMethodSuccess <> True Then
                        Debug.WriteLine(sFTP.LastErrorText)
                    Else
                        nSuccess = True
                    End If
                End Try
            Catch ex As Exception

            End Try

        Finally
            sFTPdisconnect = nSuccess

            If nLogFile.Trim <> "" Then
                txt_WriteAll(nLogFile, sFTPlog(sFTP.LastErrorText), True, True)
            End If

        End Try

    End Function

    Private Sub sftp_OnPercentDone(ByVal sender As Object, ByVal args As PercentDoneEventArgs) Handles sFTP.OnPercentDone
        ' Errors here are swallowed so a UI problem cannot break the transfer. A missing cancel box
        ' or one without a tag never aborts.
        On Error Resume Next
        If Not IsNothing(ProgressDetail) Then
            ' Converts percent to bar units: with maximumValue 500 and 40 percent, nValue is 5 *
            ' 40 = 200.
            nValue = (ProgressDetail.maximumValue / 100) * args.PercentDone
            ProgressDetail.AddValue(nValue)
            If Not IsNothing(ProgressAll) Then
                ' The overall bar's Tag carries the running total. If ProgressAllValue is 1000,
                ' the bar gets 1200, and the next file starts from that Tag.
                ProgressAll.Tag = ProgressAllValue + nValue
                ProgressAll.AddValue(ProgressAll.Tag)
            End If
            ' Lets the form repaint and handle input during the blocking transfer, so a cancel
            ' entered in the box can set its Tag.
            Application.DoEvents()

            ' Cancel is only checked when a detail bar was given. Setting AbortCurrent asks the
            ' component to stop the running transfer.
            If Not IsNothing(CancelButton) AndAlso CStr(CancelButton.Tag) = "cancel" Then
                sFTP.AbortCurrent = True
            End If
        End If
    End Sub

    Private Function sFTPlog(ByVal nString As String) As String

        sFTPlog = nString

        ' The full unlock code is replaced first, then its pieces from longest to shortest, so a
        ' shorter match cannot split a longer one. Matching ignores case.
        sFTPlog = Replace(sFTPlog, "UNLOCKPREFIX.UNLOCKID_UNLOCKKEY", "*", , , CompareMethod.Text)

        sFTPlog = Replace(sFTPlog, "UNLOCKPREFIX.", "*", , , CompareMethod.Text)
        sFTPlog = Replace(sFTPlog, "UNLOCKPREFIX", "*", , , CompareMethod.Text)
        sFTPlog = Replace(sFTPlog, "UNLOCKID_", "*", , , CompareMethod.Text)
        sFTPlog = Replace(sFTPlog, "UNLOCKID", "*", , , CompareMethod.Text)
        sFTPlog = Replace(sFTPlog, "UNLOCKKEY", "*", , , CompareMethod.Text)

        ' Drops the unlock success line, including its four-space indent and line break, so
        ' successful unlocks leave no trace in the log.
        sFTPlog = Replace(sFTPlog, "    Component successfully unlocked using purchased unlock code." & vbNewLine, "", , , CompareMethod.Text)

    End Function


End Module

Namespace ListViewEmbeddedControls

''' <summary>
''' ListView that overlays ordinary controls on cells, keeping them placed on paint, resize, column
''' width change and scroll bar moves.
''' </summary>
Friend Class ListViewEx
    Inherits System.Windows.Forms.ListView

    ''' <summary>
    ''' A control laid over the cell (column, row). It is a child of the list, so its own events
    ''' reach the handlers the forms attach.
    ''' </summary>
    Private Structure EmbeddedControl
        ''' <summary>
        ''' The control is held by reference, so the same instance is both the list's child and the
        ''' entry here.
        ''' </summary>
        Dim Control As Control
        Dim Column As Integer
        Dim Row As Integer
    End Structure

    ''' <summary>
    ''' One entry per embedded control; AddEmbeddedControl keeps one cell per control.
    ''' </summary>
    Private EmbeddedControls As New List(Of EmbeddedControl)
    ''' <summary>
    ''' Windows message number of WM_PAINT; WndProc re-places the controls on each repaint.
    ''' </summary>
    Private Const WM_PAINT As Integer = &HF

    ''' <summary>
    ''' Designer form of the constructor; it registers the list with the container so it is disposed
    ''' with it.
    ''' </summary>
    Public Sub New(ByVal container As IContainer)
        MyClass.New()
        If container IsNot Nothing Then
            container.Add(Me)
        End If
    End Sub

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
        ' Where the list scrolls through child scroll bars (Mono), their moves place the controls.
        ' Mono keeps these bars out of Controls, in its fields h_scroll and v_scroll.
        For Each nName As String In {"h_scroll", "v_scroll"}
            ' Reads a non-public field of ListView by name. Where the field does not exist,
            ' GetField gives Nothing, the ?. yields Nothing, and no handler is attached.
            Dim nBar As ScrollBar = TryCast(GetType(ListView).GetField(nName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)?.GetValue(Me), ScrollBar)
            If nBar IsNot Nothing Then AddHandler nBar.ValueChanged, AddressOf Scrolled
        Next
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If (disposing AndAlso (Not (Me.components) Is Nothing)) Then
                Me.components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
    End Sub

    Public Sub AddEmbeddedControl(ByVal nControl As Control, ByVal nColumn As Integer, ByVal nRow As Integer)
        ' A control moved to another cell is taken off its old one first.
        RemoveEmbeddedControl(nControl)
        ' Adding to Controls makes the control a child of the list, so its bounds are in the
        ' list's client coordinates, the same as the item bounds.
        EmbeddedControls.Add(New EmbeddedControl With {.Control = nControl, .Column = nColumn, .Row = nRow})
        Me.Controls.Add(nControl)
        PlaceControls()
    End Sub

    Public Function GetEmbeddedControl(ByVal nColumn As Integer, ByVal nRow As Integer) As Control
        For Each ec As EmbeddedControl In EmbeddedControls
            ' Returns the first control registered for the cell, or Nothing if none is.
            If ec.Column = nColumn AndAlso ec.Row = nRow Then Return ec.Control
        Next
        Return Nothing
    End Function

    Public Sub RemoveEmbeddedControl(ByVal nControl As Control)
        ' Walks backwards so RemoveAt does not shift an entry that has not been checked yet.
        For i As Integer = EmbeddedControls.Count - 1 To 0 Step -1
            If EmbeddedControls(i).Control Is nControl Then
                EmbeddedControls.RemoveAt(i)
                Me.Controls.Remove(nControl)
            End If
        Next
    End Sub

    Public Sub RemoveAllEmbeddedControls()
        For Each ec As EmbeddedControl In EmbeddedControls
            ' Controls are only detached from the list, not disposed; the caller still owns them.
            Me.Controls.Remove(ec.Control)
        Next
        EmbeddedControls.Clear()
    End Sub

    ''' <summary>
    ''' Puts every embedded control over its cell: the row's bounds, from its left edge plus the
    ''' widths of the columns before. A row or column that does not exist hides its control.
    ''' </summary>
    Private Sub PlaceControls()
        For Each ec As EmbeddedControl In EmbeddedControls
            ' Checked each pass, so a control whose row was removed hides, and reappears once the
            ' row exists again.
            If ec.Row < Items.Count AndAlso ec.Column < Columns.Count Then
                Dim nRowBounds As Rectangle = Items(ec.Row).Bounds
                Dim nLeft As Integer = nRowBounds.Left
                ' The column's left edge is the row's left plus the widths of the earlier columns.
                ' With widths 100 and 80, column 2 starts at row left + 180.
                For c As Integer = 0 To ec.Column - 1
                    nLeft += Columns(c).Width
                Next
                Dim nCell As New Rectangle(nLeft, nRowBounds.Top, Columns(ec.Column).Width, nRowBounds.Height)
                ' Bounds are set only when they differ, so an unchanged control is not moved again
                ' on every paint.
                If ec.Control.Bounds <> nCell Then ec.Control.Bounds = nCell
                ec.Control.Visible = True
            Else
                ec.Control.Visible = False
            End If
        Next
    End Sub

    Private Sub Scrolled(sender As Object, e As EventArgs)
        PlaceControls()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Placing the controls before the list paints keeps them on their rows after scrolling,
        ' which repaints the list.
        If m.Msg = WM_PAINT Then PlaceControls()
        MyBase.WndProc(m)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        PlaceControls()
    End Sub

    Protected Overrides Sub OnColumnWidthChanged(e As ColumnWidthChangedEventArgs)
        MyBase.OnColumnWidthChanged(e)
        PlaceControls()
    End Sub

    ''' <summary>
    ''' Mono stacks the list's own item area over controls added while the list was hidden; a
    ''' layout pass of the shown list puts the controls back on top.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        ' BeginUpdate and EndUpdate cause the layout pass on the shown list; with no embedded
        ' controls it is skipped.
        If Visible AndAlso EmbeddedControls.Count > 0 Then
            BeginUpdate()
            EndUpdate()
        End If
    End Sub

End Class

End Namespace

Module ExtensionMethods

    <System.Runtime.CompilerServices.Extension()>
    Public Sub DoubleBuffered(ByVal nListView As Windows.Forms.ListView, ByVal setting As Boolean)
        ' DoubleBuffered is Protected on Control, so reflection on the runtime type is the only
        ' way to set it from outside.
        Dim pi As System.Reflection.PropertyInfo = nListView.[GetType]().GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        pi.SetValue(nListView, setting, Nothing)
    End Sub

End Module
