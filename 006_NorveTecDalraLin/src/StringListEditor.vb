' Provides a dialog for editing a list of strings, shown in a list box that is kept sorted.
' Strings are loaded and read back through the Strings property, and every change to the list ends
' with ListBoxSort. A one-shot timer moves focus back to the text box after the form loads and
' whenever the list box gets focus. PanelPushUp follows the soft input panel's height so the
' controls move up above it. OK and Cancel set DialogResult and close, so a caller can read
' Strings once the dialog returns.
Imports MobilePrettyGui
Public Class StringListEditor

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal newStrings As List(Of String))
        Me.New()
        Me.Strings = newStrings
        ' Runs the input panel handler once so PanelPushUp starts at the right height, since
        ' EnabledChanged fires only on a later change.
        Me.InputPanelMain_EnabledChanged(Me, EventArgs.Empty)
    End Sub

    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.BackColor = value
            Panel1.BackColor = value

            WP7ButtonAdd.BackColor = value
            WP7ButtonRemove.BackColor = value
            ListBoxStrings.BackColor = value
            TextBoxString.BackColor = value
        End Set
    End Property

    Public Overrides Property ForeColor() As System.Drawing.Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.ForeColor = value
            WP7ButtonAdd.ForeColor = value
            WP7ButtonRemove.ForeColor = value
            ListBoxStrings.ForeColor = value
            TextBoxString.ForeColor = value
        End Set
    End Property

    Public Property Strings() As List(Of String)
        Get
            ' Returns a new list built from the current items, so changes to the returned list do
            ' not reach the list box.
            Dim newList As New List(Of String)
            For Each s As String In Me.ListBoxStrings.Items
                newList.Add(s)
            Next
            Return newList
        End Get
        Set(ByVal value As List(Of String))
            ' Each string is trimmed on the way in, and the list is sorted afterwards; duplicates
            ' are kept.
            Me.ListBoxStrings.Items.Clear()
            For Each s As String In value
                Me.ListBoxStrings.Items.Add(s.Trim)
            Next
            ListBoxSort()
        End Set
    End Property

    Sub FolderListEditor_Load() Handles MyBase.Load

        WP7ButtonAdd.Text = GetLanguageString("Add")
        WP7ButtonRemove.Text = GetLanguageString("Remove")
        MenuItemOK.Text = GetLanguageString("OK")
        MenuItemCancel.Text = GetLanguageString("Cancel")

        ' Deferring focus to a timer tick lets the form finish loading before the text box takes
        ' focus.
        TimerFocus.Enabled = True
    End Sub

    Private Sub WP7ButtonAdd_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WP7ButtonAdd.MouseUp
        ' Blank or whitespace-only input is not added, because trimming leaves it empty.
        TextBoxString.Text = TextBoxString.Text.Trim
        If TextBoxString.Text.Length > 0 Then
            Me.ListBoxStrings.Items.Add(Me.TextBoxString.Text)
            Me.TextBoxString.Text = ""
            ListBoxSort()
        End If
    End Sub

    Private Sub WP7ButtonRemove_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WP7ButtonRemove.MouseUp
        If Me.ListBoxStrings.SelectedIndex >= 0 Then
            ' The index is saved before removal so a neighbour can be selected afterwards.
            Dim index As Integer = ListBoxStrings.SelectedIndex
            Me.ListBoxStrings.Items.RemoveAt(ListBoxStrings.SelectedIndex)

            ' The item that moved into the removed slot is selected; if the last item was removed,
            ' the new last one is. For example, removing index 2 of three items leaves two, and
            ' index 1 is selected.
            If index < ListBoxStrings.Items.Count Then
                Me.ListBoxStrings.SelectedIndex = index
            ElseIf index > 0 AndAlso (index - 1) < ListBoxStrings.Items.Count Then
                Me.ListBoxStrings.SelectedIndex = index - 1
            ElseIf ListBoxStrings.Items.Count > 0 Then
                Me.ListBoxStrings.SelectedIndex = 0
            End If
        End If
    End Sub

    Private Sub MenuItemOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItemOK.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub MenuItemCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItemCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ListBoxStrings_GotFocus() Handles ListBoxStrings.GotFocus
        ' Sends focus back to the text box on the next tick, so typing always goes to the entry
        ' field.
        TimerFocus.Enabled = True
    End Sub

    Private Sub TextBoxString_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBoxString.KeyUp
        If e.KeyCode = Keys.Enter Then
            ' Enter reuses the Add handler with a made-up left click, so both paths trim, add and
            ' sort the same way.
            Me.WP7ButtonAdd_MouseUp(Me, New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 1, 0, 0, 0))
        End If
    End Sub

    Private Sub ListBoxSort()
        Dim temp As New ArrayList
        ' ArrayList.Sort uses each item's default comparison, which for strings is culture-aware.
        temp.AddRange(Me.ListBoxStrings.Items)
        temp.Sort()

        Me.ListBoxStrings.Items.Clear()

        For j As Integer = 0 To temp.Count - 1
            Me.ListBoxStrings.Items.Add(temp(j))
        Next
        ' Every sort moves the selection to the first item.
        If Me.ListBoxStrings.Items.Count > 0 Then Me.ListBoxStrings.SelectedIndex = 0
    End Sub

    Private Sub TimerFocus_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerFocus.Tick
        ' The timer is switched off first so that it focuses the text box only once each time it
        ' is enabled.
        TimerFocus.Enabled = False
        Me.TextBoxString.Focus()
    End Sub

    Private Sub InputPanelMain_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InputPanelMain.EnabledChanged
        If InputPanelMain.Enabled Then
            ' The spacer takes the input panel's height so that content is not hidden behind the
            ' soft keyboard.
            Me.PanelPushUp.Height = InputPanelMain.Bounds.Height
        Else
            Me.PanelPushUp.Height = 0
        End If
    End Sub

End Class
