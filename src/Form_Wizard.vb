' Partial Windows Forms class that declares the wizard's controls and a few form-wide fields, and
' handles construction and disposal. Most controls are grouped by prefixes a1_ to a6_, each group
' with its own Panel. Shared Back, Forward, Cancel and Help buttons sit alongside them, and a
' BackgroundWorker is declared with the controls. The constructor must call InitializeComponent
' before any of these controls are used, and Dispose releases the component container before the
' base form.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form_Wizard
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets handlers for these controls be attached with Handles clauses, so renaming a
    ''' field also breaks any Handles clause that names it.
    ''' </summary>
    Friend WithEvents a1_Pan As Panel
    Friend WithEvents FormClose As PictureBox
    Friend WithEvents But_fore As Button
    Friend WithEvents But_cancel As Button
    Friend WithEvents But_back As Button
    Friend WithEvents But_help As Button
    Friend WithEvents But_Fokus As TextBox

    Friend WithEvents Adr1 As Label
    Friend WithEvents Adr2 As Label
    Friend WithEvents Adr3 As Label
    Friend WithEvents Adr4 As Label
    Friend WithEvents Adr11 As Label
    Friend WithEvents Adr12 As Label
    Friend WithEvents Adr31 As Label

    Friend WithEvents a2_Pan As System.Windows.Forms.Panel
    Friend WithEvents a2_LicFalse As System.Windows.Forms.RadioButton
    Friend WithEvents a2_LicTrue As System.Windows.Forms.RadioButton
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents a3_Pan As System.Windows.Forms.Panel
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    ''' <summary>
    ''' ListViewEx instances come from the ListViewEmbeddedControls namespace rather than the
    ''' standard ListView.
    ''' </summary>
    Friend WithEvents a3_LV As ListViewEmbeddedControls.ListViewEx
    Friend WithEvents a2_LV As ListViewEmbeddedControls.ListViewEx
    Friend WithEvents a1_LV As ListViewEmbeddedControls.ListViewEx
    Friend WithEvents FormHeader As Label
    Friend WithEvents a4_Pan As Panel
    Friend WithEvents a4_LV As ListViewEmbeddedControls.ListViewEx
    Friend WithEvents a2_Linie As PictureBox
    Friend WithEvents a4_Linie As PictureBox
    Friend WithEvents FTPBackground As System.ComponentModel.BackgroundWorker
    Friend WithEvents a4_Download As Button
    Friend WithEvents a4_Summe As Label
    Friend WithEvents a5_Pan As Panel
    Friend WithEvents A4_PBgesamt As ProgressBarEX
    Friend WithEvents a4_PBrow As ProgressBarEX
    Friend WithEvents a3_SN_HG As Panel
    Friend WithEvents a5_Sub As ProgressBarEX
    Friend WithEvents a5_Main As ProgressBarEX
    Friend WithEvents A5_Kopieren As Button
    Friend WithEvents A5_SubLabel As Label
    Friend WithEvents A5_MainLabel As Label
    Friend WithEvents a3_SN As TextBox
    Friend WithEvents a6_Pan As Panel
    Friend WithEvents A5_error As ListViewEmbeddedControls.ListViewEx
    Friend WithEvents a6_LV As ListViewEmbeddedControls.ListViewEx
    Friend WithEvents UninstallFiles As ListBox
    Friend WithEvents A4_Changer As PictureBox
    Friend WithEvents But_Proxy As Button
    Friend WithEvents Adr21 As Label
    Friend WithEvents LabelSize As Label
    Friend WithEvents a3_FC_HG As Panel
    Friend WithEvents a3_FC As TextBox
    Friend WithEvents Info As Label
    Friend WithEvents PWDview As PictureBox
    Friend WithEvents TextSize As Label
    Friend WithEvents A5_Stoppen As Button
    Friend WithEvents a3_LGweb As Button

    ''' <summary>
    ''' GetDeviceCaps index that requests horizontal logical pixels per inch for a device context.
    ''' </summary>
    Private Const LOGPIXELSX As Integer = 88
    Private einlesen As Boolean = True
    Private Rahmen As Integer = 10
    Private TabNr As Integer = 1
    Private nStartPos As Point
    Private nDragPos As Point
    Private nKopf As Boolean
    ''' <summary>
    ''' Read once when the form instance is created, so a culture change after that is not
    ''' reflected.
    ''' </summary>
    Private DezimalTrennZeichen As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    ''' <summary>
    ''' Public and starting False, so code outside the form can set it while the form is open.
    ''' </summary>
    Public StopKopieren As Boolean = False

    ''' <summary>
    ''' Retrieves information about the specified device.
    ''' </summary>
    ''' <param name="hdc">Handle of the device context being queried.</param>
    ''' <param name="iIndex">Capability being queried.</param>
    ''' <returns>The requested information. If iIndex is invalid, the return value is zero.</returns>
    Private Declare Ansi Function apiGetDeviceCaps Lib "gdi32.dll" Alias "GetDeviceCaps" (ByVal hdc As IntPtr, ByVal iIndex As Integer) As Integer

    ''' <summary>
    ''' InitializeComponent must run first, because every WithEvents field above stays Nothing until
    ''' it does.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally ensures the base form is disposed even if disposing the component container
        ' throws.
        Try
            ' When disposing is False the call comes from finalization, so managed components are
            ' left alone.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
