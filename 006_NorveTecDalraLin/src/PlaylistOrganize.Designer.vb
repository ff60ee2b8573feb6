<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PlaylistOrganize
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private mainMenu1 As System.Windows.Forms.MainMenu

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu()
        Me.MenuItemOK = New System.Windows.Forms.MenuItem()
        Me.MenuItemMenu = New System.Windows.Forms.MenuItem()
        Me.MenuItemSelectAll = New System.Windows.Forms.MenuItem()
        Me.MenuItemSelectNone = New System.Windows.Forms.MenuItem()
        Me.MenuItemInvertSelection = New System.Windows.Forms.MenuItem()
        Me.MenuItem4 = New System.Windows.Forms.MenuItem()
        Me.MenuItemCancel = New System.Windows.Forms.MenuItem()
        Me.ListViewPlaylist = New System.Windows.Forms.ListView()
        Me.ColumnHeaderTitle = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeaderHash = New System.Windows.Forms.ColumnHeader()
        Me.PanelBottom = New System.Windows.Forms.Panel()
        Me.WP7ButtonRemove = New MobilePrettyGui.WP7Button()
        Me.WP7ButtonDown = New MobilePrettyGui.WP7Button()
        Me.WP7ButtonUp = New MobilePrettyGui.WP7Button()
        Me.PanelPushUp = New System.Windows.Forms.Panel()
        Me.InputPanelMain = New Microsoft.WindowsCE.Forms.InputPanel(Me.components)
        Me.PanelBottom.SuspendLayout()
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.MenuItemOK)
        Me.mainMenu1.MenuItems.Add(Me.MenuItemMenu)
        '
        'MenuItemOK
        '
        Me.MenuItemOK.Text = "OK"
        '
        'MenuItemMenu
        '
        Me.MenuItemMenu.MenuItems.Add(Me.MenuItemSelectAll)
        Me.MenuItemMenu.MenuItems.Add(Me.MenuItemSelectNone)
        Me.MenuItemMenu.MenuItems.Add(Me.MenuItemInvertSelection)
        Me.MenuItemMenu.MenuItems.Add(Me.MenuItem4)
        Me.MenuItemMenu.MenuItems.Add(Me.MenuItemCancel)
        Me.MenuItemMenu.Text = "Menu"
        '
        'MenuItemSelectAll
        '
        Me.MenuItemSelectAll.Text = "Select All"
        '
        'MenuItemSelectNone
        '
        Me.MenuItemSelectNone.Text = "Select None"
        '
        'MenuItemInvertSelection
        '
        Me.MenuItemInvertSelection.Text = "Invert Selection"
        '
        'MenuItem4
        '
        Me.MenuItem4.Text = "-"
        '
        'MenuItemCancel
        '
        Me.MenuItemCancel.Text = "Cancel"
        '
        'ListViewPlaylist
        '
        Me.ListViewPlaylist.BackColor = System.Drawing.Color.Black
        Me.ListViewPlaylist.CheckBoxes = True
        Me.ListViewPlaylist.Columns.Add(Me.ColumnHeaderTitle)
        Me.ListViewPlaylist.Columns.Add(Me.ColumnHeaderHash)
        Me.ListViewPlaylist.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListViewPlaylist.Font = New System.Drawing.Font("Tahoma", 13.0!, System.Drawing.FontStyle.Regular)
        Me.ListViewPlaylist.ForeColor = System.Drawing.Color.White
        Me.ListViewPlaylist.FullRowSelect = True
        Me.ListViewPlaylist.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.ListViewPlaylist.Location = New System.Drawing.Point(0, 0)
        Me.ListViewPlaylist.Name = "ListViewPlaylist"
        Me.ListViewPlaylist.Size = New System.Drawing.Size(240, 219)
        Me.ListViewPlaylist.TabIndex = 0
        Me.ListViewPlaylist.View = System.Windows.Forms.View.Details
        '
        'ColumnHeaderTitle
        '
        Me.ColumnHeaderTitle.Text = "ColumnHeader"
        Me.ColumnHeaderTitle.Width = 225
        '
        'ColumnHeaderHash
        '
        Me.ColumnHeaderHash.Text = "ColumnHeader"
        Me.ColumnHeaderHash.Width = 0
        '
        'PanelBottom
        '
        Me.PanelBottom.BackColor = System.Drawing.Color.Black
        Me.PanelBottom.Controls.Add(Me.WP7ButtonRemove)
        Me.PanelBottom.Controls.Add(Me.WP7ButtonDown)
        Me.PanelBottom.Controls.Add(Me.WP7ButtonUp)
        Me.PanelBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelBottom.Location = New System.Drawing.Point(0, 219)
        Me.PanelBottom.Name = "PanelBottom"
        Me.PanelBottom.Size = New System.Drawing.Size(240, 49)
        '
        'WP7ButtonRemove
        '
        Me.WP7ButtonRemove.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonRemove.Enabled = False
        Me.WP7ButtonRemove.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonRemove.Location = New System.Drawing.Point(161, 6)
        Me.WP7ButtonRemove.Name = "WP7ButtonRemove"
        Me.WP7ButtonRemove.Size = New System.Drawing.Size(76, 40)
        Me.WP7ButtonRemove.TabIndex = 1
        Me.WP7ButtonRemove.TabStop = False
        Me.WP7ButtonRemove.Text = "Remove"
        '
        'WP7ButtonDown
        '
        Me.WP7ButtonDown.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonDown.Enabled = False
        Me.WP7ButtonDown.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonDown.Location = New System.Drawing.Point(82, 6)
        Me.WP7ButtonDown.Name = "WP7ButtonDown"
        Me.WP7ButtonDown.Size = New System.Drawing.Size(76, 40)
        Me.WP7ButtonDown.TabIndex = 1
        Me.WP7ButtonDown.TabStop = False
        Me.WP7ButtonDown.Text = "Down"
        '
        'WP7ButtonUp
        '
        Me.WP7ButtonUp.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonUp.Enabled = False
        Me.WP7ButtonUp.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonUp.Location = New System.Drawing.Point(3, 6)
        Me.WP7ButtonUp.Name = "WP7ButtonUp"
        Me.WP7ButtonUp.Size = New System.Drawing.Size(76, 40)
        Me.WP7ButtonUp.TabIndex = 1
        Me.WP7ButtonUp.TabStop = False
        Me.WP7ButtonUp.Text = "Up"
        '
        'PanelPushUp
        '
        Me.PanelPushUp.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelPushUp.Location = New System.Drawing.Point(0, 268)
        Me.PanelPushUp.Name = "PanelPushUp"
        Me.PanelPushUp.Size = New System.Drawing.Size(240, 0)
        '
        'PlaylistOrganize
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.ControlBox = False
        Me.Controls.Add(Me.ListViewPlaylist)
        Me.Controls.Add(Me.PanelBottom)
        Me.Controls.Add(Me.PanelPushUp)
        Me.ForeColor = System.Drawing.Color.White
        Me.Menu = Me.mainMenu1
        Me.Name = "PlaylistOrganize"
        Me.Text = "DalraLin"
        Me.PanelBottom.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MenuItemOK As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemMenu As System.Windows.Forms.MenuItem
    Friend WithEvents ListViewPlaylist As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeaderTitle As System.Windows.Forms.ColumnHeader
    Friend WithEvents WP7ButtonUp As MobilePrettyGui.WP7Button
    Friend WithEvents PanelBottom As System.Windows.Forms.Panel
    Friend WithEvents WP7ButtonRemove As MobilePrettyGui.WP7Button
    Friend WithEvents WP7ButtonDown As MobilePrettyGui.WP7Button
    Friend WithEvents MenuItemSelectAll As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemSelectNone As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemInvertSelection As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemCancel As System.Windows.Forms.MenuItem
    Friend WithEvents ColumnHeaderHash As System.Windows.Forms.ColumnHeader
    Friend WithEvents PanelPushUp As System.Windows.Forms.Panel
    Friend WithEvents InputPanelMain As Microsoft.WindowsCE.Forms.InputPanel

End Class
