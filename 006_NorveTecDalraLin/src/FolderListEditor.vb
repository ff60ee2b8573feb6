Public Class FolderListEditor

#Region "Shared Methods"

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Setting Folders trims, sorts and selects the first entry. The value must not be Nothing,
    ''' because For Each over Nothing throws.
    ''' </summary>
    Public Sub New(ByVal newFolders As List(Of String))
        Me.New()
        Folders = newFolders

        ' Sizes the spacer for the input panel's state when the form opens, because EnabledChanged
        ' only fires on later changes.
        Me.InputPanelMain_EnabledChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Gets or sets the Background Color for the Form and its component controls
    ''' </summary>
    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.BackColor = value
            ' Child controls get the colour explicitly so that none keeps the designer's black.
            PanelBottom.BackColor = value
            PanelTop.BackColor = value
            PanelPushUp.BackColor = value
            WP7ButtonAdd.BackColor = value
            WP7ButtonRemove.BackColor = value
            ListBoxFolders.BackColor = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or Sets the Foreground Color for the Form and its component controls
    ''' </summary>
    Public Overrides Property ForeColor() As System.Drawing.Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.ForeColor = value
            WP7ButtonAdd.ForeColor = value
            WP7ButtonRemove.ForeColor = value
            ListBoxFolders.ForeColor = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or Sets the list of folders in the ListBox 
    ''' </summary>
    Public Property Folders() As List(Of String)
        Get
            ' Returns a new list, so changes to it do not reach the list box until it is assigned
            ' back.
            Dim newfolders As New List(Of String)
            For Each folder As String In ListBoxFolders.Items
                newfolders.Add(folder)
            Next
            Return newfolders
        End Get
        Set(ByVal value As List(Of String))
            ListBoxFolders.Items.Clear()
            ' Entries are trimmed but not checked for duplicates. Only the Add button rejects
            ' duplicates.
            For Each newfolder As String In value
                ListBoxFolders.Items.Add(newfolder.Trim)
            Next
            'Sort the Listbox
            ListBoxSort()
        End Set
    End Property

#End Region

    Public Sub FolderListEditor_Load() Handles MyBase.Load
        WP7ButtonAdd.Text = GetLanguageString("Add")
        WP7ButtonRemove.Text = GetLanguageString("Remove")
        MenuItemOK.Text = GetLanguageString("OK")
        MenuItemCancel.Text = GetLanguageString("Cancel")
    End Sub

#Region "Control Events"
    ''' <summary>
    ''' Adds a new folder to the list
    ''' </summary>
    Private Sub WP7ButtonAdd_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WP7ButtonAdd.MouseUp
        Using sel As New SelectFile(SelectFile.Mode.FoldersOnly, GetLanguageString("SelectFolder"))
            If sel.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
                'Check if the folder already exists
                For Each existingfolder As String In ListBoxFolders.Items
                    ' Duplicates are found case-insensitively, so "\SD\Music" blocks "\sd\music".
                    If String.Compare(existingfolder, sel.Folder, True) = 0 Then
                        MessageBox.Show(GetLanguageString("FolderAlreadyExists"), "DalraLin")
                        Return
                    End If
                Next
                'If folder doesn't exist
                ListBoxFolders.Items.Add(sel.Folder)
                Me.ListBoxSort()
            End If
        End Using

    End Sub
    ''' <summary>
    ''' Removes a folder from the list
    ''' </summary>
    Private Sub WP7ButtonRemove_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WP7ButtonRemove.MouseUp
        If ListBoxFolders.SelectedIndex >= 0 Then
            Dim previndex As Integer = ListBoxFolders.SelectedIndex
            ListBoxFolders.Items.RemoveAt(ListBoxFolders.SelectedIndex)
            ' After RemoveAt the next item shifts into previndex, so it is selected. If the last
            ' item was removed, the new last item is selected instead.
            If previndex < ListBoxFolders.Items.Count Then
                ListBoxFolders.SelectedIndex = previndex
            ElseIf previndex > 0 AndAlso previndex - 1 < ListBoxFolders.Items.Count Then
                ListBoxFolders.SelectedIndex = previndex - 1
            ElseIf ListBoxFolders.Items.Count > 0 Then
                ListBoxFolders.SelectedIndex = 0
            End If
        End If
    End Sub

#End Region

#Region "Menu Events"
    ''' <summary>
    ''' Sends an OK message to the Parent Form if Ok is pressed
    ''' </summary>
    Private Sub MenuItemOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItemOK.Click
        'Send an OK result
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    ''' <summary>
    ''' Sends a Cancel message to the Parent Form if Cancel is pressed
    ''' </summary>
    Private Sub MenuItemCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItemCancel.Click
        'Send a Cancel result
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

#End Region

    ''' <summary>
    ''' Sort the items in the Listbox so that they appear in order
    ''' </summary>
    Private Sub ListBoxSort()
        'Sort the Listbox
        Dim newfolders As New ArrayList
        ' The items are copied out first because the list box is cleared before they are added
        ' back.
        newfolders.AddRange(ListBoxFolders.Items)
        ' Uses the default comparer, which compares strings by the current culture rather than
        ' ordinally.
        newfolders.Sort()
        ListBoxFolders.Items.Clear()
        For i As Integer = 0 To newfolders.Count - 1
            ListBoxFolders.Items.Add(newfolders.Item(i))
        Next
        If ListBoxFolders.Items.Count > 0 Then
            ' Every sort resets the selection to the first item, so a folder just added is not
            ' left selected.
            ListBoxFolders.SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' Pushes up the lower panel if the InputPanel is enabled
    ''' the same amount as the InputPanel.Bounds.Height property
    ''' Pushes the panel back down if the IP is disabled
    ''' </summary>
    Private Sub InputPanelMain_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InputPanelMain.EnabledChanged
        If InputPanelMain.Enabled Then
            ' The spacer at the bottom edge grows to the keyboard height, which lifts the Add and
            ' Remove panel above the keyboard.
            PanelPushUp.Height = InputPanelMain.Bounds.Height
        Else
            PanelPushUp.Height = 0
        End If
    End Sub
End Class
