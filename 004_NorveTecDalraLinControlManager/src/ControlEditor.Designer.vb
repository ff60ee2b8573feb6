<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ControlEditor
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItemOK = New System.Windows.Forms.MenuItem
        Me.MenuItemCancel = New System.Windows.Forms.MenuItem
        Me.PanelControls = New System.Windows.Forms.Panel
        Me.SelectRowCount1 = New NorveTec.DalraLin.ControlManager.SelectRowCount
        Me.SelectSurfaceAndScene1 = New NorveTec.DalraLin.ControlManager.SelectSurfaceAndScene
        Me.PanelEditor = New System.Windows.Forms.Panel
        Me.WP7ButtonRowOrder = New MobilePrettyGui.WP7Button
        Me.WP7ButtonRemoveRow = New MobilePrettyGui.WP7Button
        Me.WP7ButtonAddRow = New MobilePrettyGui.WP7Button
        Me.WP7ButtonRemoveScene = New MobilePrettyGui.WP7Button
        Me.WP7ButtonChangeSurface = New MobilePrettyGui.WP7Button
        Me.PanelTop = New System.Windows.Forms.Panel
        Me.LabelTop = New System.Windows.Forms.Label
        Me.SelectFunction1 = New NorveTec.DalraLin.ControlManager.SelectFunction
        Me.PanelControls.SuspendLayout()
        Me.PanelEditor.SuspendLayout()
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
        'PanelControls
        '
        Me.PanelControls.AutoScroll = True
        Me.PanelControls.BackColor = System.Drawing.Color.Black
        Me.PanelControls.Controls.Add(Me.SelectFunction1)
        Me.PanelControls.Controls.Add(Me.SelectRowCount1)
        Me.PanelControls.Controls.Add(Me.SelectSurfaceAndScene1)
        Me.PanelControls.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelControls.Location = New System.Drawing.Point(0, 23)
        Me.PanelControls.Name = "PanelControls"
        Me.PanelControls.Size = New System.Drawing.Size(140, 165)
        '
        'SelectRowCount1
        '
        Me.SelectRowCount1.BackColor = System.Drawing.Color.Black
        Me.SelectRowCount1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SelectRowCount1.Enabled = False
        Me.SelectRowCount1.ForeColor = System.Drawing.Color.White
        Me.SelectRowCount1.Location = New System.Drawing.Point(0, 0)
        Me.SelectRowCount1.Name = "SelectRowCount1"
        Me.SelectRowCount1.Size = New System.Drawing.Size(140, 165)
        Me.SelectRowCount1.TabIndex = 1
        Me.SelectRowCount1.Visible = False
        '
        'SelectSurfaceAndScene1
        '
        Me.SelectSurfaceAndScene1.BackColor = System.Drawing.Color.Black
        Me.SelectSurfaceAndScene1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SelectSurfaceAndScene1.Enabled = False
        Me.SelectSurfaceAndScene1.ForeColor = System.Drawing.Color.White
        Me.SelectSurfaceAndScene1.Location = New System.Drawing.Point(0, 0)
        Me.SelectSurfaceAndScene1.Name = "SelectSurfaceAndScene1"
        Me.SelectSurfaceAndScene1.Size = New System.Drawing.Size(140, 165)
        Me.SelectSurfaceAndScene1.TabIndex = 0
        Me.SelectSurfaceAndScene1.Visible = False
        '
        'PanelEditor
        '
        Me.PanelEditor.BackColor = System.Drawing.Color.Black
        Me.PanelEditor.Controls.Add(Me.WP7ButtonRowOrder)
        Me.PanelEditor.Controls.Add(Me.WP7ButtonRemoveRow)
        Me.PanelEditor.Controls.Add(Me.WP7ButtonAddRow)
        Me.PanelEditor.Controls.Add(Me.WP7ButtonRemoveScene)
        Me.PanelEditor.Controls.Add(Me.WP7ButtonChangeSurface)
        Me.PanelEditor.Dock = System.Windows.Forms.DockStyle.Right
        Me.PanelEditor.Location = New System.Drawing.Point(140, 23)
        Me.PanelEditor.Name = "PanelEditor"
        Me.PanelEditor.Size = New System.Drawing.Size(100, 165)
        '
        'WP7ButtonRowOrder
        '
        Me.WP7ButtonRowOrder.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WP7ButtonRowOrder.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonRowOrder.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonRowOrder.Location = New System.Drawing.Point(2, 124)
        Me.WP7ButtonRowOrder.Name = "WP7ButtonRowOrder"
        Me.WP7ButtonRowOrder.Size = New System.Drawing.Size(95, 22)
        Me.WP7ButtonRowOrder.TabIndex = 0
        '
        'WP7ButtonRemoveRow
        '
        Me.WP7ButtonRemoveRow.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WP7ButtonRemoveRow.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonRemoveRow.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonRemoveRow.Location = New System.Drawing.Point(2, 96)
        Me.WP7ButtonRemoveRow.Name = "WP7ButtonRemoveRow"
        Me.WP7ButtonRemoveRow.Size = New System.Drawing.Size(95, 22)
        Me.WP7ButtonRemoveRow.TabIndex = 0
        '
        'WP7ButtonAddRow
        '
        Me.WP7ButtonAddRow.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WP7ButtonAddRow.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonAddRow.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonAddRow.Location = New System.Drawing.Point(2, 68)
        Me.WP7ButtonAddRow.Name = "WP7ButtonAddRow"
        Me.WP7ButtonAddRow.Size = New System.Drawing.Size(95, 22)
        Me.WP7ButtonAddRow.TabIndex = 0
        '
        'WP7ButtonRemoveScene
        '
        Me.WP7ButtonRemoveScene.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WP7ButtonRemoveScene.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonRemoveScene.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonRemoveScene.Location = New System.Drawing.Point(2, 36)
        Me.WP7ButtonRemoveScene.Name = "WP7ButtonRemoveScene"
        Me.WP7ButtonRemoveScene.Size = New System.Drawing.Size(95, 22)
        Me.WP7ButtonRemoveScene.TabIndex = 0
        '
        'WP7ButtonChangeSurface
        '
        Me.WP7ButtonChangeSurface.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WP7ButtonChangeSurface.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonChangeSurface.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonChangeSurface.Location = New System.Drawing.Point(2, 8)
        Me.WP7ButtonChangeSurface.Name = "WP7ButtonChangeSurface"
        Me.WP7ButtonChangeSurface.Size = New System.Drawing.Size(95, 22)
        Me.WP7ButtonChangeSurface.TabIndex = 0
        '
        'PanelTop
        '
        Me.PanelTop.BackColor = System.Drawing.Color.Black
        Me.PanelTop.Controls.Add(Me.LabelTop)
        Me.PanelTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelTop.Location = New System.Drawing.Point(0, 0)
        Me.PanelTop.Name = "PanelTop"
        Me.PanelTop.Size = New System.Drawing.Size(240, 23)
        '
        'LabelTop
        '
        Me.LabelTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelTop.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.LabelTop.ForeColor = System.Drawing.Color.White
        Me.LabelTop.Location = New System.Drawing.Point(0, 0)
        Me.LabelTop.Name = "LabelTop"
        Me.LabelTop.Size = New System.Drawing.Size(240, 23)
        Me.LabelTop.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'SelectFunction1
        '
        Me.SelectFunction1.BackColor = System.Drawing.Color.Black
        Me.SelectFunction1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SelectFunction1.Enabled = False
        Me.SelectFunction1.ForeColor = System.Drawing.Color.White
        Me.SelectFunction1.Location = New System.Drawing.Point(0, 0)
        Me.SelectFunction1.Name = "SelectFunction1"
        Me.SelectFunction1.Size = New System.Drawing.Size(140, 165)
        Me.SelectFunction1.TabIndex = 2
        Me.SelectFunction1.Visible = False
        '
        'ControlEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 188)
        Me.ControlBox = False
        Me.Controls.Add(Me.PanelControls)
        Me.Controls.Add(Me.PanelEditor)
        Me.Controls.Add(Me.PanelTop)
        Me.Menu = Me.mainMenu1
        Me.Name = "ControlEditor"
        Me.Text = "DalraLin"
        Me.PanelControls.ResumeLayout(False)
        Me.PanelEditor.ResumeLayout(False)
        Me.PanelTop.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelControls As System.Windows.Forms.Panel
    Friend WithEvents PanelEditor As System.Windows.Forms.Panel
    Friend WithEvents MenuItemOK As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemCancel As System.Windows.Forms.MenuItem
    Friend WithEvents PanelTop As System.Windows.Forms.Panel
    Friend WithEvents LabelTop As System.Windows.Forms.Label
    Friend WithEvents WP7ButtonRemoveRow As MobilePrettyGui.WP7Button
    Friend WithEvents WP7ButtonAddRow As MobilePrettyGui.WP7Button
    Friend WithEvents WP7ButtonChangeSurface As MobilePrettyGui.WP7Button
    Friend WithEvents WP7ButtonRowOrder As MobilePrettyGui.WP7Button
    Friend WithEvents WP7ButtonRemoveScene As MobilePrettyGui.WP7Button
    Friend WithEvents SelectSurfaceAndScene1 As NorveTec.DalraLin.ControlManager.SelectSurfaceAndScene
    Friend WithEvents SelectRowCount1 As NorveTec.DalraLin.ControlManager.SelectRowCount
    Friend WithEvents SelectFunction1 As NorveTec.DalraLin.ControlManager.SelectFunction
    Private mainMenu1 As System.Windows.Forms.MainMenu
End Class
