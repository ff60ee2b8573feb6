Option Strict On
Public Class LabelX
    Private _dpiFactor As Single = 1.0F
    Private _showTopLine As Boolean = False
    Private _showScrollArrows As Boolean = True

    Private _top As Integer = 0
    Private _lastTop As Integer = 0
    Private _lastMouseY As Integer = 0
    Private _lastTextHeight As Integer = 0

    Private WithEvents _invalidateTimer As New Windows.Forms.Timer

    Public Property ShowTopLine() As Boolean
        Get
            Return Me._showTopLine
        End Get
        Set(ByVal value As Boolean)
            Me._showTopLine = value
            Me.InvalidateSmart()
        End Set
    End Property

    Public Property ShowScrollArrows() As Boolean
        Get
            Return Me._showScrollArrows
        End Get
        Set(ByVal value As Boolean)
            Me._showScrollArrows = value
            Me.InvalidateSmart()
        End Set
    End Property

    Public Sub New()
        Me.InitializeComponent()
        ' This scale is relative to 192 DPI. For example, 96 DPI gives 0.5.
        Me._dpiFactor = Me.AutoScaleDimensions.Height / 192.0F
        Me._invalidateTimer.Interval = 10
    End Sub

    ''' <summary>
    ''' Requests only switch the timer on. Several calls before it ticks produce one repaint about
    ''' 10 ms later.
    ''' </summary>
    Public Sub InvalidateSmart()
        Me._invalidateTimer.Enabled = True
    End Sub
    Private Sub InvalidateTimer_Tick() Handles _invalidateTimer.Tick
        Me._invalidateTimer.Enabled = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        'Do nothing (removes flicker with InvalidateSmart and custom control)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' The drag is measured from the press point, not from the previous move.
        Me._lastTop = Me._top
        Me._lastMouseY = e.Y
        Me.InvalidateSmart()
    End Sub
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        Me.SetScrollPosition(e.Y)
    End Sub
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        Me.SetScrollPosition(e.Y)
    End Sub
    Private Sub SetScrollPosition(ByVal y As Integer)
        ' Offset is the top at press plus the drag distance. For example, with a top of -10 at
        ' press, a press at y 100 and a current y of 60, the offset is -50. It is then clamped to
        ' at most 0.
        Me._top = Me._lastTop - (Me._lastMouseY - y)
        If Me._top > 0 Then
            Me._top = 0
        ElseIf Me._top < -(Me._lastTextHeight - Me.Height) Then
            Me._top = -(Me._lastTextHeight - Me.Height)
        End If
        Me.InvalidateSmart()
    End Sub
End Class
