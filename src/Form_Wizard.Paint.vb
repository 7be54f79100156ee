Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports Chilkat
Imports System.Security.Permissions
Imports syrora.BIMeasy.Wizard.ListViewEmbeddedControls
Imports System.Net.Mail
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class Form_Wizard
    Inherits System.Windows.Forms.Form

    Function Aufloesung() As Integer
        ' Any failure below is skipped silently, so the function returns 0 rather than throwing;
        ' callers must treat 0 as "unknown".
        On Error Resume Next
        Dim AufloesungX&
        Dim hdc As IntPtr
        Dim G As System.Drawing.Graphics
        G = Me.CreateGraphics
        ' The DC must be released before the Graphics object is disposed, and the Graphics cannot
        ' be drawn on while the DC is held.
        hdc = G.GetHdc ' Get a DC

        ' Horizontal pixels per logical inch, e.g. 96 at 100 % display scaling or 144 at 150 %.
        AufloesungX& = apiGetDeviceCaps(hdc, LOGPIXELSX)

        G.ReleaseHdc(hdc)    ' Release the DC
        G.Dispose()     ' Release the Graphics object

        Return AufloesungX
    End Function
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' A failed draw call is skipped and the remaining lines are still drawn.
        On Error Resume Next
        Dim Akzent As New Pen(Modul_Start.Specialcolor)


        Dim Schwarz As New Pen(Color.Black)

        ' The separator sits just above the button row, e.g. client height 500, button height 23
        ' and Rahmen 10 give y = 457.
        e.Graphics.DrawLine(Akzent, 0, ClientRectangle.Height - But_cancel.Height - 2 * Rahmen, Width, ClientRectangle.Height - But_cancel.Height - 2 * Rahmen)
        ' The form paints its own one-pixel black frame, using the outer Width and Height.
        e.Graphics.DrawLine(Schwarz, 0, 0, Width, 0)
        ' Height - 1 and Width - 1 are the last visible pixel row and column; drawing at Height or
        ' Width would fall outside the form.
        e.Graphics.DrawLine(Schwarz, 0, Height - 1, Width, Height - 1)
        e.Graphics.DrawLine(Schwarz, 0, 0, 0, Height - 0)
        e.Graphics.DrawLine(Schwarz, Width - 1, 0, Width - 1, Height - 0)
        Akzent.Dispose()
        Schwarz.Dispose()
    End Sub
    Private ShownLaeuft As Boolean = False
    ''' <summary>
    ''' Mono raises Shown again when the form is made visible while its Shown handler still runs,
    ''' and Form_Wizard_Shown hides and shows the form; that nested call is passed over.
    ''' </summary>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        If ShownLaeuft Then Exit Sub
        ShownLaeuft = True
        MyBase.OnShown(e)
        ShownLaeuft = False
    End Sub

End Class
