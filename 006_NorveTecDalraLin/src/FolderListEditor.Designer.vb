<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FolderListEditor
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
        Me.components = New System.ComponentModel.Container
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItemOK = New System.Windows.Forms.MenuItem
        Me.MenuItemCancel = New System.Windows.Forms.MenuItem
        Me.ListBoxFolders = New System.Windows.Forms.ListBox
        Me.PanelBottom = New System.Windows.Forms.Panel
        Me.WP7ButtonRemove = New MobilePrettyGui.WP7Button
        Me.WP7ButtonAdd = New MobilePrettyGui.WP7Button
        Me.InputPanelMain = New Microsoft.WindowsCE.Forms.InputPanel(Me.components)
        Me.PanelPushUp = New System.Windows.Forms.Panel
        Me.PanelTop = New System.Windows.Forms.Panel
        Me.PanelBottom.SuspendLayout()
        Me.PanelTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.MenuItemOK)
        Me.mainMenu1.MenuItems.Add(Me.MenuItemCancel)
        '
        'MenuItemOK
        '
        Me.MenuItemOK.Text = "OK"
        '
        'MenuItemCancel
        '
        Me.MenuItemCancel.Text = "Cancel"
        '
        'ListBoxFolders
        '
        Me.ListBoxFolders.BackColor = System.Drawing.Color.Black
        Me.ListBoxFolders.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListBoxFolders.ForeColor = System.Drawing.Color.White
        Me.ListBoxFolders.Location = New System.Drawing.Point(0, 0)
        Me.ListBoxFolders.Name = "ListBoxFolders"
        Me.ListBoxFolders.Size = New System.Drawing.Size(240, 268)
        Me.ListBoxFolders.TabIndex = 0
        '
        'PanelBottom
        '
        Me.PanelBottom.BackColor = System.Drawing.Color.Black
        Me.PanelBottom.Controls.Add(Me.WP7ButtonRemove)
        Me.PanelBottom.Controls.Add(Me.WP7ButtonAdd)
        Me.PanelBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelBottom.Location = New System.Drawing.Point(0, 218)
        Me.PanelBottom.Name = "PanelBottom"
        Me.PanelBottom.Size = New System.Drawing.Size(240, 50)
        '
        'WP7ButtonRemove
        '
        Me.WP7ButtonRemove.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonRemove.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonRemove.Location = New System.Drawing.Point(123, 6)
        Me.WP7ButtonRemove.Name = "WP7ButtonRemove"
        Me.WP7ButtonRemove.Size = New System.Drawing.Size(114, 41)
        Me.WP7ButtonRemove.TabIndex = 0
        Me.WP7ButtonRemove.Text = "Remove"
        '
        'WP7ButtonAdd
        '
        Me.WP7ButtonAdd.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonAdd.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonAdd.Location = New System.Drawing.Point(3, 6)
        Me.WP7ButtonAdd.Name = "WP7ButtonAdd"
        Me.WP7ButtonAdd.Size = New System.Drawing.Size(114, 41)
        Me.WP7ButtonAdd.TabIndex = 0
        Me.WP7ButtonAdd.Text = "Add"
        '
        'PanelPushUp
        '
        Me.PanelPushUp.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelPushUp.Location = New System.Drawing.Point(0, 268)
        Me.PanelPushUp.Name = "PanelPushUp"
        Me.PanelPushUp.Size = New System.Drawing.Size(240, 0)
        '
        'PanelTop
        '
        Me.PanelTop.Controls.Add(Me.ListBoxFolders)
        Me.PanelTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelTop.Location = New System.Drawing.Point(0, 0)
        Me.PanelTop.Name = "PanelTop"
        Me.PanelTop.Size = New System.Drawing.Size(240, 268)
        '
        'FolderListEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.ControlBox = False
        Me.Controls.Add(Me.PanelBottom)
        Me.Controls.Add(Me.PanelPushUp)
        Me.Controls.Add(Me.PanelTop)
        Me.ForeColor = System.Drawing.Color.White
        Me.Menu = Me.mainMenu1
        Me.Name = "FolderListEditor"
        Me.Text = "DalraLin"
        Me.PanelBottom.ResumeLayout(False)
        Me.PanelTop.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MenuItemOK As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemCancel As System.Windows.Forms.MenuItem
    Friend WithEvents ListBoxFolders As System.Windows.Forms.ListBox
    Friend WithEvents PanelBottom As System.Windows.Forms.Panel
    Friend WithEvents WP7ButtonRemove As MobilePrettyGui.WP7Button
    Friend WithEvents WP7ButtonAdd As MobilePrettyGui.WP7Button
    Friend WithEvents InputPanelMain As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents PanelPushUp As System.Windows.Forms.Panel
    Friend WithEvents PanelTop As System.Windows.Forms.Panel
End Class
