' Stand-in for the CircularProgressBar control, which no package serves: only the members that the
' launcher's forms use. Each enabled bar is drawn as a ring, the outermost first.
Imports System.Drawing.Drawing2D

Namespace CircularProgress
    Public Class CircularProgressBar
        Inherits Control

        Public ReadOnly Property Bar1 As New Bar(Me)
        Public ReadOnly Property Bar2 As New Bar(Me)
        Public ReadOnly Property Bar3 As New Bar(Me)
        Public ReadOnly Property Bar4 As New Bar(Me)
        Public ReadOnly Property Bar5 As New Bar(Me)
        Public Property BarWidth As Integer = 6
        Public Property Seperation As Integer = 3
        Public Property DisplayPercentage As Boolean
        Public Property SmoothBars As Boolean
        Public Property Image As Image
        Public Property Info As String
        Public Property TextShadowColor As Color

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            Dim inset As Single = BarWidth / 2.0!
            For Each b As Bar In {Bar1, Bar2, Bar3, Bar4, Bar5}
                If b.Enabled Then
                    Dim ring As New RectangleF(inset, inset, Width - 2 * inset - 1, Height - 2 * inset - 1)
                    If ring.Width <= 0 OrElse ring.Height <= 0 Then Exit For
                    Using back As New Pen(b.InactiveColor, BarWidth), front As New Pen(If(b.Value >= b.Maximum, b.FinishColor, b.ActiveColor), BarWidth)
                        e.Graphics.DrawEllipse(back, ring)
                        If b.Maximum > 0 AndAlso b.Value > 0 Then e.Graphics.DrawArc(front, ring, -90, 360.0! * Math.Min(b.Value, b.Maximum) / b.Maximum)
                    End Using
                    inset += BarWidth + Seperation
                End If
            Next
            Using brush As New SolidBrush(ForeColor), format As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                e.Graphics.DrawString(Text, Font, brush, ClientRectangle, format)
            End Using
        End Sub
    End Class

    Public Class Bar
        Private ReadOnly owner As Control
        Private _value As Integer
        Private _maximum As Integer = 100

        Public Property ActiveColor As Color
        Public Property BorderColor As Color
        Public Property Enabled As Boolean
        Public Property FinishColor As Color
        Public Property InactiveColor As Color
        Public Property SmoothAmount As Integer

        Public Sub New(owner As Control)
            Me.owner = owner
        End Sub

        Public Property Value As Integer
            Get
                Return _value
            End Get
            Set(value As Integer)
                _value = value
                owner.Invalidate()
            End Set
        End Property

        Public Property Maximum As Integer
            Get
                Return _maximum
            End Get
            Set(value As Integer)
                _maximum = value
                owner.Invalidate()
            End Set
        End Property
    End Class
End Namespace
