Imports System.Drawing.Drawing2D

''' <summary>
''' A flat progress bar: the value is drawn against maximumValue. Callers pass running totals to
''' AddValue, so each call sets the value shown; the average rectangle outlines the mean of the
''' values added since Reset.
''' </summary>
Public Class ProgressBarEX
    Inherits UserControl

    Public Property colorAverage As Color = Color.Orange
    Public Property colorBorder As Color = Color.Silver
    Public Property colorValue As Color = Color.Orange
    Public Property drawAverageRectangle As Boolean = True
    Public Property drawBorder As Boolean = True
    Public Property drawKantenglaettung As SmoothingMode = SmoothingMode.None
    ''' <summary>
    ''' Inset in pixels on every side between the client area and the bars; OnPaint treats a
    ''' negative value as 0.
    ''' </summary>
    Public Property drawMarginRectangle As Integer = 0
    Public Property drawValueFilled As Boolean = True
    Public Property drawVertical As Boolean = False
    ''' <summary>
    ''' Full scale for both bars. Anteil clamps to 0..1, so with 100, a value of 150 fills the bar.
    ''' A zero or negative maximum draws nothing instead of dividing by zero.
    ''' </summary>
    Public Property maximumValue As Single = 100.0F

    Private nValue As Single = 0
    ''' <summary>
    ''' The sum and count of every value added since Reset; OnPaint draws the average outline at
    ''' nSumme / nAnzahl.
    ''' </summary>
    Private nSumme As Double = 0
    Private nAnzahl As Integer = 0

    Public Sub New()
        ' ResizeRedraw repaints the whole control on resize, so the bars rescale to the new size.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
    End Sub

    Public Sub Reset()
        nValue = 0
        nSumme = 0
        nAnzahl = 0
        Invalidate()
    End Sub

    ''' <summary>
    ''' For example, calls with 20, 40 and 90 show a bar at 90 and put the average outline at 50.
    ''' </summary>
    Public Sub AddValue(ByVal Value As Single)
        nValue = Value
        nSumme += Value
        nAnzahl += 1
        Invalidate()
    End Sub

    ''' <summary>
    ''' The share of the inner rectangle that a value covers, from 0 to 1.
    ''' </summary>
    Private Function Anteil(ByVal Value As Double) As Double
        If maximumValue <= 0 Then Return 0
        Return Math.Max(0, Math.Min(1, Value / maximumValue))
    End Function

    Private Function Balken(ByVal Innen As Rectangle, ByVal Value As Double) As Rectangle
        If drawVertical Then
            ' Vertical bars grow up from the bottom edge: an inner height of 80 at share 0.25
            ' gives h = 20, starting at Bottom - 20.
            Dim h As Integer = CInt(Innen.Height * Anteil(Value))
            Return New Rectangle(Innen.Left, Innen.Bottom - h, Innen.Width, h)
        End If
        Return New Rectangle(Innen.Left, Innen.Top, CInt(Innen.Width * Anteil(Value)), Innen.Height)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = drawKantenglaettung
        Dim Innen As Rectangle = ClientRectangle
        Innen.Inflate(-Math.Max(0, drawMarginRectangle), -Math.Max(0, drawMarginRectangle))
        ' The border takes one pixel, so the inner area shrinks by one more pixel on each side
        ' only when the border is drawn.
        If drawBorder Then Innen.Inflate(-1, -1)
        ' A margin of half the control's size or more leaves no inner area, and then only the
        ' border is painted.
        If Innen.Width > 0 AndAlso Innen.Height > 0 Then
            Dim Wert As Rectangle = Balken(Innen, nValue)
            If drawValueFilled Then
                Using b As New SolidBrush(colorValue)
                    e.Graphics.FillRectangle(b, Wert)
                End Using
            ElseIf Wert.Width > 0 AndAlso Wert.Height > 0 Then
                Using p As New Pen(colorValue)
                    ' DrawRectangle covers Width + 1 by Height + 1 pixels, so 1 is subtracted to
                    ' keep the outline inside the bar.
                    e.Graphics.DrawRectangle(p, Wert.X, Wert.Y, Wert.Width - 1, Wert.Height - 1)
                End Using
            End If
            ' The nAnzahl check avoids dividing by zero after Reset or before the first AddValue.
            If drawAverageRectangle AndAlso nAnzahl > 0 Then
                Dim Mittel As Rectangle = Balken(Innen, nSumme / nAnzahl)
                If Mittel.Width > 0 AndAlso Mittel.Height > 0 Then
                    Using p As New Pen(colorAverage)
                        e.Graphics.DrawRectangle(p, Mittel.X, Mittel.Y, Mittel.Width - 1, Mittel.Height - 1)
                    End Using
                End If
            End If
        End If
        If drawBorder Then
            Using p As New Pen(colorBorder)
                e.Graphics.DrawRectangle(p, 0, 0, Width - 1, Height - 1)
            End Using
        End If
    End Sub

End Class
