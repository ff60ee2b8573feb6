''' <summary>
''' User control that lets the user pick how many buttons go in a row, using a combo box that starts
''' at its fourth entry and a localized caption. The colour properties pass the colours on to the
''' child controls, and ButtonCount reads the number back from the text of the selected entry.
''' </summary>
Public Class SelectRowCount

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        ComboBoxButtons.SelectedIndex = 3
        LabelButtonsPerRow.Text = Language.GetLanguageString("ControlButtonCount") & ":"
    End Sub

    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.BackColor = value
            LabelButtonsPerRow.BackColor = value
        End Set
    End Property
    Public Property BackColorTextbox() As Color
        Get
            Return ComboBoxButtons.BackColor
        End Get
        Set(ByVal value As Color)
            ComboBoxButtons.BackColor = value
        End Set
    End Property

    Public Overrides Property ForeColor() As System.Drawing.Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.ForeColor = value
            LabelButtonsPerRow.ForeColor = value
            ComboBoxButtons.ForeColor = value
        End Set
    End Property

    Public ReadOnly Property ButtonCount() As Integer
        Get
            ' The selected entry's text must parse as a whole number, and an entry must be
            ' selected, because with no selection SelectedItem is Nothing and the call fails.
            Return Integer.Parse(ComboBoxButtons.SelectedItem.ToString)
        End Get
    End Property
End Class
