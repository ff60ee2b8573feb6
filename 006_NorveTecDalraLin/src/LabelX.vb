' Shows word-wrapped text that the user scrolls by dragging with the mouse. Repaints go through
' InvalidateSmart, which starts a short timer whose tick calls Invalidate, so calls that come
' close together end in one repaint. OnPaint draws into an offscreen bitmap and records the text
' height, and SetScrollPosition uses that height to keep _top between zero and the point where the
' bottom of the text meets the bottom of the control.
Option Strict On
Public Class LabelX
    Private _dpiFactor As Single = 1.0F
    Private _showTopLine As Boolean = False
    Private _showScrollArrows As Boolean = True

    ''' <summary>
    ''' Vertical offset of the text in pixels; SetScrollPosition keeps it at zero or below.
    ''' </summary>
    Private _top As Integer = 0
    ''' <summary>
    ''' _lastTop and _lastMouseY hold the offset and pointer Y from the last mouse press; dragging
    ''' is measured from them.
    ''' </summary>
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
        ' The AutoScaleDimensions height over 192; a height of 96 gives 0.5, so OnPaint uses a
        ' margin of 2 and an arrow size of 6.
        Me._dpiFactor = Me.AutoScaleDimensions.Height / 192.0F
        Me._invalidateTimer.Interval = 10
    End Sub

    Public Sub InvalidateSmart()
        ' Enabling a timer that is already running does not restart it, so repeated calls within
        ' the interval still give one Invalidate.
        Me._invalidateTimer.Enabled = True
    End Sub
    Private Sub InvalidateTimer_Tick() Handles _invalidateTimer.Tick
        Me._invalidateTimer.Enabled = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        'Do nothing (removes flicker with InvalidateSmart and custom control)
    End Sub

    ''' <summary>
    ''' Word-wrapped text from _top down, under an optional line along the top edge. When the text
    ''' is taller than the control, arrows at the right show which way it can still be dragged.
    ''' _lastTextHeight keeps the text height, never less than the control height, for the drag
    ''' bounds.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim margin As Integer = CInt(4 * Me._dpiFactor)
        Dim arrowSize As Integer = CInt(12 * Me._dpiFactor)
        Dim textLeft As Integer = margin
        ' At factor 1 and width 200, a margin of 4 gives 192, or 176 when the arrows are shown;
        ' the floor of 1 keeps the width positive on a very narrow control.
        Dim textWidth As Integer = Me.Width - 2 * margin
        If Me._showScrollArrows Then textWidth -= arrowSize + margin
        If textWidth < 1 Then textWidth = 1
        Using buffer As New Bitmap(Math.Max(1, Me.Width), Math.Max(1, Me.Height)), g As Graphics = Graphics.FromImage(buffer), _
              bg As New SolidBrush(Me.BackColor), fg As New SolidBrush(Me.ForeColor), linePen As New Pen(Me.ForeColor)
            g.FillRectangle(bg, 0, 0, buffer.Width, buffer.Height)
            Dim textTop As Integer = margin
            If Me._showTopLine Then
                g.DrawLine(linePen, margin, 0, Me.Width - margin, 0)
                textTop += 1
            End If
            Dim textHeight As Integer = CInt(Math.Ceiling(g.MeasureString(Me.Text, Me.Font, textWidth).Height)) + textTop + margin
            ' Kept at least the control height, so the drag bound is never above zero and short
            ' text cannot be scrolled.
            Me._lastTextHeight = Math.Max(textHeight, Me.Height)
            g.DrawString(Me.Text, Me.Font, fg, New RectangleF(textLeft, Me._top + textTop, textWidth, textHeight))
            ' With height 100 and text height 250, _top may run from 0 to -150; at -50 both arrows
            ' show.
            If Me._showScrollArrows AndAlso textHeight > Me.Height Then
                Dim arrowLeft As Integer = Me.Width - margin - arrowSize
                If Me._top < 0 Then
                    g.FillPolygon(fg, New Point() {New Point(arrowLeft, margin + arrowSize), New Point(arrowLeft + arrowSize, margin + arrowSize), New Point(arrowLeft + arrowSize \ 2, margin)})
                End If
                If Me._top > Me.Height - Me._lastTextHeight Then
                    Dim arrowBottom As Integer = Me.Height - margin
                    g.FillPolygon(fg, New Point() {New Point(arrowLeft, arrowBottom - arrowSize), New Point(arrowLeft + arrowSize, arrowBottom - arrowSize), New Point(arrowLeft + arrowSize \ 2, arrowBottom)})
                End If
            End If
            e.Graphics.DrawImage(buffer, 0, 0)
        End Using
    End Sub

    ''' <summary>
    ''' New text starts at its top.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        Me._top = 0
        Me.InvalidateSmart()
        MyBase.OnTextChanged(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        Me._lastTop = Me._top
        Me._lastMouseY = e.Y
        Me.InvalidateSmart()
    End Sub
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Moves with no button pressed are ignored, so hovering never scrolls.
        If e.Button <> System.Windows.Forms.MouseButtons.None Then Me.SetScrollPosition(e.Y)
    End Sub
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        Me.SetScrollPosition(e.Y)
    End Sub
    Private Sub SetScrollPosition(ByVal y As Integer)
        ' The anchor offset plus the pointer travel: from 0, dragging up 40 pixels gives -40.
        ' Values past either end are clamped to it, using the height from the last paint.
        Me._top = Me._lastTop - (Me._lastMouseY - y)
        If Me._top > 0 Then
            Me._top = 0
        ElseIf Me._top < -(Me._lastTextHeight - Me.Height) Then
            Me._top = -(Me._lastTextHeight - Me.Height)
        End If
        Me.InvalidateSmart()
    End Sub
End Class
