'Stand-in for the outside PRGB progress bar control: fills Value / MaxValue of its width from StartColor to EndColor.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class ProgressBar
    Inherits Control
    Private _value As Integer
    Private _maxValue As Integer = 100

    Public Sub New()
        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
    End Sub

    Public Property StartColor As Color = Color.RoyalBlue
    Public Property EndColor As Color = Color.DarkBlue

    Public Property MaxValue As Integer
        Get
            Return _maxValue
        End Get
        Set(ByVal v As Integer)
            _maxValue = v
            Invalidate()
        End Set
    End Property

    Public Property Value As Integer
        Get
            Return _value
        End Get
        Set(ByVal v As Integer)
            _value = v
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If _maxValue <= 0 OrElse Width <= 0 OrElse Height <= 0 Then Return
        Dim filled As Integer = CInt(Width * Math.Min(1.0, Math.Max(0.0, _value / _maxValue)))
        If filled = 0 Then Return
        Using brush As New LinearGradientBrush(New Rectangle(0, 0, Width, Height), StartColor, EndColor, LinearGradientMode.Horizontal)
            e.Graphics.FillRectangle(brush, 0, 0, filled, Height)
        End Using
    End Sub
End Class
