Public Class WP7Button
    Inherits Control

    ''' <summary>
    ''' A public name starting with an underscore is not CLS-compliant, hence the attribute.
    ''' InactiveForeColor reads and writes the same value.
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

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Do nothing
    End Sub 'OnPaintBackground

End Class
