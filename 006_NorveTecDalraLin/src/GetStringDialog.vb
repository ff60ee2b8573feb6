''' <summary>
''' Prompts for one line of text: the caller sets Label and String, shows the form, then reads
''' DialogResult and String. The OK and Cancel menu items set DialogResult and close the form.
''' Pressing Enter or Escape in the text box does the same through those handlers. The color
''' properties pass the form's colors on to the label and the text box.
''' </summary>
Public Class GetStringDialog
    ''' <summary>
    ''' Set on KeyDown of Escape and acted on only by the matching KeyUp, so a key whose press went
    ''' to another control cannot close the dialog.
    ''' </summary>
    Private _doCancel As Boolean = False
    Private _doOK As Boolean = False

    Public Sub New()

        ' This call is required by the Win-Form Designer.
        InitializeComponent()

    End Sub
    Public Overrides Property ForeColor() As System.Drawing.Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.ForeColor = value
            Me.LabelString.ForeColor = value
            Me.TextBoxString.ForeColor = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike ForeColor, this reaches the label only; the text box keeps its own color, set through
    ''' BackColorTextBox.
    ''' </summary>
    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.BackColor = value
            Me.LabelString.BackColor = value
        End Set
    End Property
    Public Property BackColorTextBox() As Color
        Get
            Return Me.TextBoxString.BackColor
        End Get
        Set(ByVal value As Color)
            Me.TextBoxString.BackColor = value
        End Set
    End Property
    Public Property Label() As String
        Get
            Return Me.LabelString.Text
        End Get
        Set(ByVal value As String)
            Me.LabelString.Text = value
        End Set
    End Property
    Public Property [String]() As String
        Get
            Return Me.TextBoxString.Text
        End Get
        Set(ByVal value As String)
            Me.TextBoxString.Text = value
        End Set
    End Property
    Private Sub MenuItemOK_Click(ByVal sender As Object, _
            ByVal e As System.EventArgs) Handles MenuItemOK.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    Private Sub MenuItemCancel_Click(ByVal sender As Object, _
            ByVal e As System.EventArgs) Handles MenuItemCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub TextBoxString_KeyDown(ByVal sender As Object, _
            ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBoxString.KeyDown
        ' Every new key press clears both flags first, so only a press that is itself Enter or
        ' Escape can arm a close.
        _doCancel = False
        _doOK = False

        If e.KeyCode = Windows.Forms.Keys.Escape Then
            _doCancel = True
        ElseIf e.KeyCode = Windows.Forms.Keys.Enter Then
            _doOK = True
        End If
    End Sub
    ''' <summary>
    ''' Closes only when the released key is the one armed by the last KeyDown. Escape down then
    ''' Escape up cancels, while Enter down then Escape up clears both flags and does nothing.
    ''' </summary>
    Private Sub TextBoxString_KeyUp(ByVal sender As Object, _
            ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBoxString.KeyUp
        If _doCancel AndAlso e.KeyCode = Windows.Forms.Keys.Escape Then
            MenuItemCancel_Click(sender, System.EventArgs.Empty)
        ElseIf _doOK AndAlso e.KeyCode = Windows.Forms.Keys.Enter Then
            MenuItemOK_Click(sender, System.EventArgs.Empty)
        Else
            _doCancel = False
            _doOK = False
        End If
    End Sub

End Class
