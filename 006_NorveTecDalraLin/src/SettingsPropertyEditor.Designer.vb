<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SettingsPropertyEditor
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
        Me.MenuItemCancel = New System.Windows.Forms.MenuItem()
        Me.PanelSetting = New System.Windows.Forms.Panel()
        Me.PanelCombo = New System.Windows.Forms.Panel()
        Me.ComboBoxRadio = New System.Windows.Forms.ComboBox()
        Me.WP7ButtonDec = New MobilePrettyGui.WP7Button()
        Me.WP7ButtonInc = New MobilePrettyGui.WP7Button()
        Me.WP7ButtonInteger = New MobilePrettyGui.WP7Button()
        Me.WP7ButtonSelectFile = New MobilePrettyGui.WP7Button()
        Me.PanelFile = New System.Windows.Forms.Panel()
        Me.TextBoxPathFile = New System.Windows.Forms.TextBox()
        Me.LabelSettingName = New System.Windows.Forms.Label()
        Me.TimerRepeat = New System.Windows.Forms.Timer()
        Me.LabelXLongDesc = New LabelX()
        Me.WP7ButtonBoolean = New MobilePrettyGui.WP7Button()
        Me.PanelPushUp = New System.Windows.Forms.Panel()
        Me.InputPanelMain = New Microsoft.WindowsCE.Forms.InputPanel(Me.components)
        Me.TimerClose = New System.Windows.Forms.Timer()
        Me.PanelSetting.SuspendLayout()
        Me.PanelCombo.SuspendLayout()
        Me.PanelFile.SuspendLayout()
        Me.SuspendLayout()
        ' 
        ' mainMenu1
        ' 
        Me.mainMenu1.MenuItems.Add(Me.MenuItemOK)
        Me.mainMenu1.MenuItems.Add(Me.MenuItemCancel)
        ' 
        ' MenuItemOK
        ' 
        Me.MenuItemOK.Text = "OK"
        ' 
        ' MenuItemCancel
        ' 
        Me.MenuItemCancel.Text = "Cancel"
        ' 
        ' PanelSetting
        ' 
        Me.PanelSetting.BackColor = System.Drawing.Color.Black
        Me.PanelSetting.Controls.Add(Me.PanelCombo)
        Me.PanelSetting.Controls.Add(Me.WP7ButtonDec)
        Me.PanelSetting.Controls.Add(Me.WP7ButtonInc)
        Me.PanelSetting.Controls.Add(Me.WP7ButtonInteger)
        Me.PanelSetting.Controls.Add(Me.WP7ButtonSelectFile)
        Me.PanelSetting.Controls.Add(Me.PanelFile)
        Me.PanelSetting.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelSetting.Location = New System.Drawing.Point(0, 18)
        Me.PanelSetting.Name = "PanelSetting"
        Me.PanelSetting.Size = New System.Drawing.Size(240, 49)
        ' 
        ' PanelCombo
        ' 
        Me.PanelCombo.BackColor = System.Drawing.Color.Black
        Me.PanelCombo.Controls.Add(Me.ComboBoxRadio)
        Me.PanelCombo.Enabled = False
        Me.PanelCombo.Location = New System.Drawing.Point(0, 8)
        Me.PanelCombo.Name = "PanelCombo"
        Me.PanelCombo.Size = New System.Drawing.Size(240, 34)
        Me.PanelCombo.Visible = False
        ' 
        ' ComboBoxRadio
        ' 
        Me.ComboBoxRadio.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxRadio.Font = New System.Drawing.Font("Tahoma", 12.0F, System.Drawing.FontStyle.Regular)
        Me.ComboBoxRadio.Location = New System.Drawing.Point(3, 4)
        Me.ComboBoxRadio.Name = "ComboBoxRadio"
        Me.ComboBoxRadio.Size = New System.Drawing.Size(234, 27)
        Me.ComboBoxRadio.TabIndex = 0
        ' 
        ' WP7ButtonDec
        ' 
        Me.WP7ButtonDec.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonDec.Enabled = False
        Me.WP7ButtonDec.Font = New System.Drawing.Font("Tahoma", 18.0F, System.Drawing.FontStyle.Bold)
        Me.WP7ButtonDec.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonDec.Location = New System.Drawing.Point(0, 4)
        Me.WP7ButtonDec.Name = "WP7ButtonDec"
        Me.WP7ButtonDec.Size = New System.Drawing.Size(46, 40)
        Me.WP7ButtonDec.TabIndex = 0
        Me.WP7ButtonDec.Text = "-"
        Me.WP7ButtonDec.Visible = False
        ' 
        ' WP7ButtonInc
        ' 
        Me.WP7ButtonInc.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonInc.Enabled = False
        Me.WP7ButtonInc.Font = New System.Drawing.Font("Tahoma", 16.0F, System.Drawing.FontStyle.Bold)
        Me.WP7ButtonInc.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonInc.Location = New System.Drawing.Point(194, 4)
        Me.WP7ButtonInc.Name = "WP7ButtonInc"
        Me.WP7ButtonInc.Size = New System.Drawing.Size(46, 40)
        Me.WP7ButtonInc.TabIndex = 0
        Me.WP7ButtonInc.Text = "+"
        Me.WP7ButtonInc.Visible = False
        ' 
        ' WP7ButtonInteger
        ' 
        Me.WP7ButtonInteger.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonInteger.Enabled = False
        Me.WP7ButtonInteger.Font = New System.Drawing.Font("Tahoma", 14.0F, System.Drawing.FontStyle.Regular)
        Me.WP7ButtonInteger.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonInteger.Location = New System.Drawing.Point(49, 4)
        Me.WP7ButtonInteger.Name = "WP7ButtonInteger"
        Me.WP7ButtonInteger.Size = New System.Drawing.Size(142, 40)
        Me.WP7ButtonInteger.TabIndex = 0
        Me.WP7ButtonInteger.Visible = False
        ' 
        ' WP7ButtonSelectFile
        ' 
        Me.WP7ButtonSelectFile.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonSelectFile.Enabled = False
        Me.WP7ButtonSelectFile.Font = New System.Drawing.Font("Tahoma", 12.0F, System.Drawing.FontStyle.Regular)
        Me.WP7ButtonSelectFile.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonSelectFile.Location = New System.Drawing.Point(210, 4)
        Me.WP7ButtonSelectFile.Name = "WP7ButtonSelectFile"
        Me.WP7ButtonSelectFile.Size = New System.Drawing.Size(30, 40)
        Me.WP7ButtonSelectFile.TabIndex = 2
        Me.WP7ButtonSelectFile.Text = "..."
        Me.WP7ButtonSelectFile.Visible = False
        ' 
        ' PanelFile
        ' 
        Me.PanelFile.BackColor = System.Drawing.Color.Black
        Me.PanelFile.Controls.Add(Me.TextBoxPathFile)
        Me.PanelFile.Enabled = False
        Me.PanelFile.Location = New System.Drawing.Point(0, 4)
        Me.PanelFile.Name = "PanelFile"
        Me.PanelFile.Size = New System.Drawing.Size(205, 40)
        Me.PanelFile.Visible = False
        ' 
        ' TextBoxPathFile
        ' 
        Me.TextBoxPathFile.BackColor = System.Drawing.Color.Black
        Me.TextBoxPathFile.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBoxPathFile.Font = New System.Drawing.Font("Tahoma", 10.0F, System.Drawing.FontStyle.Regular)
        Me.TextBoxPathFile.ForeColor = System.Drawing.Color.White
        Me.TextBoxPathFile.Location = New System.Drawing.Point(1, 9)
        Me.TextBoxPathFile.Name = "TextBoxPathFile"
        Me.TextBoxPathFile.Size = New System.Drawing.Size(203, 23)
        Me.TextBoxPathFile.TabIndex = 1
        Me.TextBoxPathFile.WordWrap = False
        ' 
        ' LabelSettingName
        ' 
        Me.LabelSettingName.Dock = System.Windows.Forms.DockStyle.Top
        Me.LabelSettingName.Font = New System.Drawing.Font("Tahoma", 11.0F, System.Drawing.FontStyle.Regular)
        Me.LabelSettingName.ForeColor = System.Drawing.Color.White
        Me.LabelSettingName.Location = New System.Drawing.Point(0, 0)
        Me.LabelSettingName.Name = "LabelSettingName"
        Me.LabelSettingName.Size = New System.Drawing.Size(240, 18)
        Me.LabelSettingName.TextAlign = System.Drawing.ContentAlignment.TopCenter
        ' 
        ' TimerRepeat
        ' 
        ' 
        ' LabelXLongDesc
        ' 
        Me.LabelXLongDesc.BackColor = System.Drawing.Color.Black
        Me.LabelXLongDesc.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelXLongDesc.ForeColor = System.Drawing.Color.White
        Me.LabelXLongDesc.Location = New System.Drawing.Point(0, 67)
        Me.LabelXLongDesc.Name = "LabelXLongDesc"
        Me.LabelXLongDesc.Size = New System.Drawing.Size(240, 201)
        Me.LabelXLongDesc.TabIndex = 4
        ' 
        ' WP7ButtonBoolean
        ' 
        Me.WP7ButtonBoolean.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonBoolean.Enabled = False
        Me.WP7ButtonBoolean.Font = New System.Drawing.Font("Tahoma", 14.0F, System.Drawing.FontStyle.Bold)
        Me.WP7ButtonBoolean.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonBoolean.Location = New System.Drawing.Point(49, 24)
        Me.WP7ButtonBoolean.Name = "WP7ButtonBoolean"
        Me.WP7ButtonBoolean.Size = New System.Drawing.Size(142, 38)
        Me.WP7ButtonBoolean.TabIndex = 0
        Me.WP7ButtonBoolean.Visible = False
        ' 
        ' PanelPushUp
        ' 
        Me.PanelPushUp.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelPushUp.Location = New System.Drawing.Point(0, 268)
        Me.PanelPushUp.Name = "PanelPushUp"
        Me.PanelPushUp.Size = New System.Drawing.Size(240, 0)
        ' 
        ' InputPanelMain
        ' 
        ' 
        ' TimerClose
        ' 
        Me.TimerClose.Interval = 1
        ' 
        ' SettingsPropertyEditor
        ' 
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0F, 96.0F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.ControlBox = False
        Me.Controls.Add(Me.LabelXLongDesc)
        Me.Controls.Add(Me.PanelPushUp)
        Me.Controls.Add(Me.PanelSetting)
        Me.Controls.Add(Me.LabelSettingName)
        Me.Controls.Add(Me.WP7ButtonBoolean)
        Me.ForeColor = System.Drawing.Color.White
        Me.Menu = Me.mainMenu1
        Me.Name = "SettingsPropertyEditor"
        Me.Text = "DalraLin"
        Me.PanelSetting.ResumeLayout(False)
        Me.PanelCombo.ResumeLayout(False)
        Me.PanelFile.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents MenuItemOK As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemCancel As System.Windows.Forms.MenuItem
    Friend WithEvents PanelSetting As System.Windows.Forms.Panel
    Friend WithEvents LabelSettingName As System.Windows.Forms.Label
    Friend WithEvents WP7ButtonBoolean As MobilePrettyGui.WP7Button
    Friend WithEvents LabelXLongDesc As LabelX
    Friend WithEvents WP7ButtonInteger As MobilePrettyGui.WP7Button
    Friend WithEvents WP7ButtonInc As MobilePrettyGui.WP7Button
    Friend WithEvents WP7ButtonDec As MobilePrettyGui.WP7Button
    Friend WithEvents TimerRepeat As System.Windows.Forms.Timer
    Friend WithEvents TextBoxPathFile As System.Windows.Forms.TextBox
    Friend WithEvents WP7ButtonSelectFile As MobilePrettyGui.WP7Button
    Friend WithEvents PanelFile As System.Windows.Forms.Panel
    Friend WithEvents ComboBoxRadio As System.Windows.Forms.ComboBox
    Friend WithEvents PanelCombo As System.Windows.Forms.Panel
    Friend WithEvents PanelPushUp As System.Windows.Forms.Panel
    Friend WithEvents InputPanelMain As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents TimerClose As System.Windows.Forms.Timer
End Class
