Public Class Form_Extract
    Private Declare Function apiGetDeviceCaps Lib "gdi32.dll" Alias "GetDeviceCaps" (ByVal hdc As IntPtr, ByVal iIndex As Integer) As Integer
    ''' <summary>
    ''' Index that asks GetDeviceCaps for the screen's horizontal logical pixels per inch.
    ''' </summary>
    Const LOGPIXELSX = 88

    Private Sub Form_Extract_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Schriftgroesse = 1   'Orinalgröße vorgeben
        ' Scale factor from screen DPI: 96 gives 1 and no change, while 120 gives 96/120 = 0.8, so
        ' fonts become 9 × 0.8 = 7.2.
        Schriftgroesse = 96 / Aufloesung()
        If Schriftgroesse <> 1 Then   'Änderung nötig ?
            Me.Font = New Font("Microsoft Sans Serif", 9 * Schriftgroesse)
            Label1.Font = New Font("Microsoft Sans Serif", 9 * Schriftgroesse)
        End If
        ' HG is sized to cover the whole form.
        HG.Left = 0
        HG.Top = 0
        HG.Width = Me.Width
        HG.Height = Me.Height

        ' From here on, failing assignments are skipped.
        On Error Resume Next

        Me.Text = ProgrammName
        InfoPB.colorAverage = Specialcolor
        InfoPB.colorValue = Specialcolor
        SubPB.colorAverage = Specialcolor
        SubPB.colorValue = Specialcolor


    End Sub

    Function Aufloesung() As Integer

        On Error Resume Next
        Dim grfx As Graphics = CreateGraphics()  'Grafikobjekt
        Dim hdc As System.IntPtr = grfx.GetHdc   'Zeichenfläche
        Dim aufloesungx As Integer = apiGetDeviceCaps(hdc, LOGPIXELSX)
        ' The device context is released before the Graphics object is disposed.
        grfx.ReleaseHdc(hdc)
        grfx.Dispose()
        Return aufloesungx
    End Function

End Class
