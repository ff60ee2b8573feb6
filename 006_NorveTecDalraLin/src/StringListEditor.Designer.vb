<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StringListEditor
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
        Me.ListBoxStrings = New System.Windows.Forms.ListBox
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.TextBoxString = New System.Windows.Forms.TextBox
        Me.WP7ButtonRemove = New MobilePrettyGui.WP7Button
        Me.WP7ButtonAdd = New MobilePrettyGui.WP7Button
        Me.TimerFocus = New System.Windows.Forms.Timer
        Me.PanelPushUp = New System.Windows.Forms.Panel
        Me.InputPanelMain = New Microsoft.WindowsCE.Forms.InputPanel(Me.components)
        Me.Panel1.SuspendLayout()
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
        'ListBoxStrings
        '
        Me.ListBoxStrings.BackColor = System.Drawing.Color.Black
        Me.ListBoxStrings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListBoxStrings.ForeColor = System.Drawing.Color.White
        Me.ListBoxStrings.Location = New System.Drawing.Point(0, 0)
        Me.ListBoxStrings.Name = "ListBoxStrings"
        Me.ListBoxStrings.Size = New System.Drawing.Size(240, 268)
        Me.ListBoxStrings.TabIndex = 0
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Black
        Me.Panel1.Controls.Add(Me.TextBoxString)
        Me.Panel1.Controls.Add(Me.WP7ButtonRemove)
        Me.Panel1.Controls.Add(Me.WP7ButtonAdd)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 187)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(240, 81)
        '
        'TextBoxString
        '
        Me.TextBoxString.BackColor = System.Drawing.Color.Black
        Me.TextBoxString.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.TextBoxString.ForeColor = System.Drawing.Color.White
        Me.TextBoxString.Location = New System.Drawing.Point(0, 3)
        Me.TextBoxString.Name = "TextBoxString"
        Me.TextBoxString.Size = New System.Drawing.Size(240, 29)
        Me.TextBoxString.TabIndex = 1
        '
        'WP7ButtonRemove
        '
        Me.WP7ButtonRemove.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonRemove.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonRemove.Location = New System.Drawing.Point(123, 37)
        Me.WP7ButtonRemove.Name = "WP7ButtonRemove"
        Me.WP7ButtonRemove.Size = New System.Drawing.Size(114, 41)
        Me.WP7ButtonRemove.TabIndex = 0
        Me.WP7ButtonRemove.Text = "Remove"
        '
        'WP7ButtonAdd
        '
        Me.WP7ButtonAdd.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonAdd.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonAdd.Location = New System.Drawing.Point(3, 37)
        Me.WP7ButtonAdd.Name = "WP7ButtonAdd"
        Me.WP7ButtonAdd.Size = New System.Drawing.Size(114, 41)
        Me.WP7ButtonAdd.TabIndex = 0
        Me.WP7ButtonAdd.Text = "Add"
        '
        'TimerFocus
        '
        Me.TimerFocus.Interval = 10
        '
        'PanelPushUp
        '
        Me.PanelPushUp.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelPushUp.Location = New System.Drawing.Point(0, 268)
        Me.PanelPushUp.Name = "PanelPushUp"
        Me.PanelPushUp.Size = New System.Drawing.Size(240, 0)
        '
        'StringListEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.ControlBox = False
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.ListBoxStrings)
        Me.Controls.Add(Me.PanelPushUp)
        Me.ForeColor = System.Drawing.Color.White
        Me.Menu = Me.mainMenu1
        Me.Name = "StringListEditor"
        Me.Text = "DalraLin"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MenuItemOK As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemCancel As System.Windows.Forms.MenuItem
    Friend WithEvents ListBoxStrings As System.Windows.Forms.ListBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents WP7ButtonRemove As MobilePrettyGui.WP7Button
    Friend WithEvents WP7ButtonAdd As MobilePrettyGui.WP7Button
    Friend WithEvents TextBoxString As System.Windows.Forms.TextBox
    Friend WithEvents TimerFocus As System.Windows.Forms.Timer
    Friend WithEvents PanelPushUp As System.Windows.Forms.Panel
    Friend WithEvents InputPanelMain As Microsoft.WindowsCE.Forms.InputPanel
End Class
