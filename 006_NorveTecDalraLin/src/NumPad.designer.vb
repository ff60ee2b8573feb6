<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NumPad
	Inherits System.Windows.Forms.Form

	'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing AndAlso components IsNot Nothing Then
			components.Dispose()
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Wird vom Windows Form-Designer benötigt.
	Private components As System.ComponentModel.IContainer

	'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
	'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
	'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Me.LabelTop = New System.Windows.Forms.Label
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItemOK = New System.Windows.Forms.MenuItem
        Me.MenuItemMenu = New System.Windows.Forms.MenuItem
        Me.MenuItemClear = New System.Windows.Forms.MenuItem
        Me.MenuItemCancel = New System.Windows.Forms.MenuItem
        Me.WP7Button2 = New MobilePrettyGui.WP7Button
        Me.WP7Button5 = New MobilePrettyGui.WP7Button
        Me.WP7Button8 = New MobilePrettyGui.WP7Button
        Me.WP7ButtonBack = New MobilePrettyGui.WP7Button
        Me.WP7Button3 = New MobilePrettyGui.WP7Button
        Me.WP7Button6 = New MobilePrettyGui.WP7Button
        Me.WP7Button9 = New MobilePrettyGui.WP7Button
        Me.WP7ButtonPM = New MobilePrettyGui.WP7Button
        Me.WP7Button0 = New MobilePrettyGui.WP7Button
        Me.WP7Button1 = New MobilePrettyGui.WP7Button
        Me.WP7Button4 = New MobilePrettyGui.WP7Button
        Me.WP7Button7 = New MobilePrettyGui.WP7Button
        Me.SuspendLayout()
        '
        'LabelTop
        '
        Me.LabelTop.Font = New System.Drawing.Font("Tahoma", 16.0!, System.Drawing.FontStyle.Regular)
        Me.LabelTop.ForeColor = System.Drawing.Color.White
        Me.LabelTop.Location = New System.Drawing.Point(0, 6)
        Me.LabelTop.Name = "LabelTop"
        Me.LabelTop.Size = New System.Drawing.Size(240, 25)
        Me.LabelTop.Text = "0"
        Me.LabelTop.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.MenuItemOK)
        Me.MainMenu1.MenuItems.Add(Me.MenuItemMenu)
        '
        'MenuItemOK
        '
        Me.MenuItemOK.Text = "OK"
        '
        'MenuItemMenu
        '
        Me.MenuItemMenu.MenuItems.Add(Me.MenuItemClear)
        Me.MenuItemMenu.MenuItems.Add(Me.MenuItemCancel)
        Me.MenuItemMenu.Text = "Menu"
        '
        'MenuItemClear
        '
        Me.MenuItemClear.Text = "Clear"
        '
        'MenuItemCancel
        '
        Me.MenuItemCancel.Text = "Cancel"
        '
        'WP7Button2
        '
        Me.WP7Button2.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.WP7Button2.BackColor = System.Drawing.Color.Black
        Me.WP7Button2.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.WP7Button2.ForeColor = System.Drawing.Color.White
        Me.WP7Button2.Location = New System.Drawing.Point(85, 146)
        Me.WP7Button2.Name = "WP7Button2"
        Me.WP7Button2.Size = New System.Drawing.Size(70, 50)
        Me.WP7Button2.TabIndex = 0
        Me.WP7Button2.TabStop = False
        Me.WP7Button2.Text = "2"
        '
        'WP7Button5
        '
        Me.WP7Button5.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.WP7Button5.BackColor = System.Drawing.Color.Black
        Me.WP7Button5.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.WP7Button5.ForeColor = System.Drawing.Color.White
        Me.WP7Button5.Location = New System.Drawing.Point(85, 90)
        Me.WP7Button5.Name = "WP7Button5"
        Me.WP7Button5.Size = New System.Drawing.Size(70, 50)
        Me.WP7Button5.TabIndex = 0
        Me.WP7Button5.TabStop = False
        Me.WP7Button5.Text = "5"
        '
        'WP7Button8
        '
        Me.WP7Button8.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.WP7Button8.BackColor = System.Drawing.Color.Black
        Me.WP7Button8.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.WP7Button8.ForeColor = System.Drawing.Color.White
        Me.WP7Button8.Location = New System.Drawing.Point(85, 34)
        Me.WP7Button8.Name = "WP7Button8"
        Me.WP7Button8.Size = New System.Drawing.Size(70, 50)
        Me.WP7Button8.TabIndex = 0
        Me.WP7Button8.TabStop = False
        Me.WP7Button8.Text = "8"
        '
        'WP7ButtonBack
        '
        Me.WP7ButtonBack.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.WP7ButtonBack.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonBack.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.WP7ButtonBack.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonBack.Location = New System.Drawing.Point(166, 202)
        Me.WP7ButtonBack.Name = "WP7ButtonBack"
        Me.WP7ButtonBack.Size = New System.Drawing.Size(70, 50)
        Me.WP7ButtonBack.TabIndex = 0
        Me.WP7ButtonBack.TabStop = False
        Me.WP7ButtonBack.Text = "<"
        '
        'WP7Button3
        '
        Me.WP7Button3.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.WP7Button3.BackColor = System.Drawing.Color.Black
        Me.WP7Button3.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.WP7Button3.ForeColor = System.Drawing.Color.White
        Me.WP7Button3.Location = New System.Drawing.Point(167, 146)
        Me.WP7Button3.Name = "WP7Button3"
        Me.WP7Button3.Size = New System.Drawing.Size(70, 50)
        Me.WP7Button3.TabIndex = 0
        Me.WP7Button3.TabStop = False
        Me.WP7Button3.Text = "3"
        '
        'WP7Button6
        '
        Me.WP7Button6.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.WP7Button6.BackColor = System.Drawing.Color.Black
        Me.WP7Button6.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.WP7Button6.ForeColor = System.Drawing.Color.White
        Me.WP7Button6.Location = New System.Drawing.Point(167, 90)
        Me.WP7Button6.Name = "WP7Button6"
        Me.WP7Button6.Size = New System.Drawing.Size(70, 50)
        Me.WP7Button6.TabIndex = 0
        Me.WP7Button6.TabStop = False
        Me.WP7Button6.Text = "6"
        '
        'WP7Button9
        '
        Me.WP7Button9.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.WP7Button9.BackColor = System.Drawing.Color.Black
        Me.WP7Button9.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.WP7Button9.ForeColor = System.Drawing.Color.White
        Me.WP7Button9.Location = New System.Drawing.Point(167, 34)
        Me.WP7Button9.Name = "WP7Button9"
        Me.WP7Button9.Size = New System.Drawing.Size(70, 50)
        Me.WP7Button9.TabIndex = 0
        Me.WP7Button9.TabStop = False
        Me.WP7Button9.Text = "9"
        '
        'WP7ButtonPM
        '
        Me.WP7ButtonPM.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.WP7ButtonPM.BackColor = System.Drawing.Color.Black
        Me.WP7ButtonPM.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.WP7ButtonPM.ForeColor = System.Drawing.Color.White
        Me.WP7ButtonPM.Location = New System.Drawing.Point(3, 202)
        Me.WP7ButtonPM.Name = "WP7ButtonPM"
        Me.WP7ButtonPM.Size = New System.Drawing.Size(70, 50)
        Me.WP7ButtonPM.TabIndex = 0
        Me.WP7ButtonPM.TabStop = False
        Me.WP7ButtonPM.Text = "+/-"
        '
        'WP7Button0
        '
        Me.WP7Button0.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.WP7Button0.BackColor = System.Drawing.Color.Black
        Me.WP7Button0.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.WP7Button0.ForeColor = System.Drawing.Color.White
        Me.WP7Button0.Location = New System.Drawing.Point(85, 202)
        Me.WP7Button0.Name = "WP7Button0"
        Me.WP7Button0.Size = New System.Drawing.Size(70, 50)
        Me.WP7Button0.TabIndex = 0
        Me.WP7Button0.TabStop = False
        Me.WP7Button0.Text = "0"
        '
        'WP7Button1
        '
        Me.WP7Button1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.WP7Button1.BackColor = System.Drawing.Color.Black
        Me.WP7Button1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.WP7Button1.ForeColor = System.Drawing.Color.White
        Me.WP7Button1.Location = New System.Drawing.Point(3, 146)
        Me.WP7Button1.Name = "WP7Button1"
        Me.WP7Button1.Size = New System.Drawing.Size(70, 50)
        Me.WP7Button1.TabIndex = 0
        Me.WP7Button1.TabStop = False
        Me.WP7Button1.Text = "1"
        '
        'WP7Button4
        '
        Me.WP7Button4.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.WP7Button4.BackColor = System.Drawing.Color.Black
        Me.WP7Button4.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.WP7Button4.ForeColor = System.Drawing.Color.White
        Me.WP7Button4.Location = New System.Drawing.Point(3, 90)
        Me.WP7Button4.Name = "WP7Button4"
        Me.WP7Button4.Size = New System.Drawing.Size(70, 50)
        Me.WP7Button4.TabIndex = 0
        Me.WP7Button4.TabStop = False
        Me.WP7Button4.Text = "4"
        '
        'WP7Button7
        '
        Me.WP7Button7.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.WP7Button7.BackColor = System.Drawing.Color.Black
        Me.WP7Button7.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.WP7Button7.ForeColor = System.Drawing.Color.White
        Me.WP7Button7.Location = New System.Drawing.Point(3, 34)
        Me.WP7Button7.Name = "WP7Button7"
        Me.WP7Button7.Size = New System.Drawing.Size(70, 50)
        Me.WP7Button7.TabIndex = 0
        Me.WP7Button7.TabStop = False
        Me.WP7Button7.Text = "7"
        '
        'NumPad
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.ControlBox = False
        Me.Controls.Add(Me.LabelTop)
        Me.Controls.Add(Me.WP7Button2)
        Me.Controls.Add(Me.WP7Button5)
        Me.Controls.Add(Me.WP7Button8)
        Me.Controls.Add(Me.WP7ButtonBack)
        Me.Controls.Add(Me.WP7Button3)
        Me.Controls.Add(Me.WP7Button6)
        Me.Controls.Add(Me.WP7Button9)
        Me.Controls.Add(Me.WP7ButtonPM)
        Me.Controls.Add(Me.WP7Button0)
        Me.Controls.Add(Me.WP7Button1)
        Me.Controls.Add(Me.WP7Button4)
        Me.Controls.Add(Me.WP7Button7)
        Me.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.ForeColor = System.Drawing.Color.White
        Me.Menu = Me.MainMenu1
        Me.Name = "NumPad"
        Me.Text = "DalraLin"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents WP7Button7 As MobilePrettyGui.WP7Button
    Friend WithEvents WP7Button8 As MobilePrettyGui.WP7Button
    Friend WithEvents WP7Button9 As MobilePrettyGui.WP7Button
    Friend WithEvents WP7Button4 As MobilePrettyGui.WP7Button
    Friend WithEvents WP7Button6 As MobilePrettyGui.WP7Button
    Friend WithEvents WP7Button5 As MobilePrettyGui.WP7Button
    Friend WithEvents WP7Button1 As MobilePrettyGui.WP7Button
    Friend WithEvents WP7Button3 As MobilePrettyGui.WP7Button
    Friend WithEvents WP7Button2 As MobilePrettyGui.WP7Button
    Friend WithEvents WP7Button0 As MobilePrettyGui.WP7Button
    Friend WithEvents WP7ButtonBack As MobilePrettyGui.WP7Button
    Friend WithEvents LabelTop As System.Windows.Forms.Label
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItemOK As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemMenu As System.Windows.Forms.MenuItem
    Friend WithEvents WP7ButtonPM As MobilePrettyGui.WP7Button
    Friend WithEvents MenuItemClear As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemCancel As System.Windows.Forms.MenuItem


End Class
