''' <summary>
''' Paints a text label as a button: its background is filled with BackColor and the text is drawn
''' in ForeColor while enabled, or in the inactive color while disabled. Changing Text, changing
''' InactiveForeColor and toggling Enabled each call Invalidate, so the control repaints with the
''' new state.
''' </summary>
Public Class WP7Button
    Inherits Control

    ''' <summary>
    ''' Default inactive gray. The field is public, so assigning it directly skips the Invalidate
    ''' that the InactiveForeColor setter performs.
    ''' </summary>
    <CLSCompliant(False)> Public _grayText As Color = Color.FromArgb(110, 110, 110)

    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            MyBase.Text = value
            Me.Invalidate()
        End Set
    End Property

    Public Property InactiveForeColor() As Color
        Get
            Return _grayText
        End Get
        Set(ByVal value As Color)
            _grayText = value
            Me.Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
        Me.Invalidate()
        MyBase.OnEnabledChanged(e)
    End Sub

    ''' <summary>
    ''' Left empty because OnPaint fills the whole client rectangle itself, so a separate background
    ''' erase is not needed.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Do nothing
    End Sub 'OnPaintBackground

    ''' <summary>
    ''' The background is filled here, then the text is drawn centred in ForeColor, or in
    ''' InactiveForeColor while disabled.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Using bg As New SolidBrush(Me.BackColor), fg As New SolidBrush(If(Me.Enabled, Me.ForeColor, _grayText)), sf As New StringFormat
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center
            e.Graphics.FillRectangle(bg, Me.ClientRectangle)
            e.Graphics.DrawString(Me.Text, Me.Font, fg, New RectangleF(0, 0, Me.Width, Me.Height), sf)
        End Using
        MyBase.OnPaint(e)
    End Sub

End Class
