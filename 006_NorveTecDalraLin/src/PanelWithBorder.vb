''' <summary>
''' A panel that paints a one-pixel rectangle along its client edges after the base painting, in a
''' color held apart from the inherited ForeColor. The shadowing ForeColor property only reads and
''' writes that border color.
''' </summary>
Public Class PanelWithBorder
    Inherits System.Windows.Forms.Panel

    Private _fg As Color = Color.Black

    Public Shadows Property ForeColor() As Object
        Get
            Return Me._fg
        End Get
        Set(ByVal value As Object)
            Me._fg = value
        End Set
    End Property
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        With e.Graphics
            Using borderpen As New Pen(Me._fg, 1)
                .DrawRectangle(borderpen, Me.ClientRectangle.X, Me.ClientRectangle.Y, Me.ClientRectangle.Width - 1, Me.ClientRectangle.Height - 1)
            End Using
        End With
    End Sub
End Class
