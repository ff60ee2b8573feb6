<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MemorizedDetails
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
      Me.components = New System.ComponentModel.Container
      Me.PanelPushUp = New System.Windows.Forms.Panel
      Me.InputPanelMain = New Microsoft.WindowsCE.Forms.InputPanel(Me.components)
      Me.MainMenu1 = New System.Windows.Forms.MainMenu
      Me.MenuItemSearch = New System.Windows.Forms.MenuItem
      Me.MenuItemClose = New System.Windows.Forms.MenuItem
      Me.Panel1 = New System.Windows.Forms.Panel
      Me.TextBoxStation = New System.Windows.Forms.TextBox
      Me.TextBoxDate = New System.Windows.Forms.TextBox
      Me.TextBoxTitle = New System.Windows.Forms.TextBox
      Me.TextBoxArtist = New System.Windows.Forms.TextBox
      Me.LabelStation = New System.Windows.Forms.Label
      Me.LabelDate = New System.Windows.Forms.Label
      Me.LabelTitle = New System.Windows.Forms.Label
      Me.LabelArtist = New System.Windows.Forms.Label
      Me.Panel1.SuspendLayout()
      Me.SuspendLayout()
      '
      'PanelPushUp
      '
      Me.PanelPushUp.Dock = System.Windows.Forms.DockStyle.Bottom
      Me.PanelPushUp.Location = New System.Drawing.Point(0, 268)
      Me.PanelPushUp.Name = "PanelPushUp"
      Me.PanelPushUp.Size = New System.Drawing.Size(240, 0)
      '
      'MainMenu1
      '
      Me.MainMenu1.MenuItems.Add(Me.MenuItemSearch)
      Me.MainMenu1.MenuItems.Add(Me.MenuItemClose)
      '
      'MenuItemSearch
      '
      Me.MenuItemSearch.Text = "Search Online"
      '
      'MenuItemClose
      '
      Me.MenuItemClose.Text = "Close"
      '
      'Panel1
      '
      Me.Panel1.AutoScroll = True
      Me.Panel1.BackColor = System.Drawing.Color.Black
      Me.Panel1.Controls.Add(Me.TextBoxStation)
      Me.Panel1.Controls.Add(Me.TextBoxDate)
      Me.Panel1.Controls.Add(Me.TextBoxTitle)
      Me.Panel1.Controls.Add(Me.TextBoxArtist)
      Me.Panel1.Controls.Add(Me.LabelStation)
      Me.Panel1.Controls.Add(Me.LabelDate)
      Me.Panel1.Controls.Add(Me.LabelTitle)
      Me.Panel1.Controls.Add(Me.LabelArtist)
      Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
      Me.Panel1.Location = New System.Drawing.Point(0, 0)
      Me.Panel1.Name = "Panel1"
      Me.Panel1.Size = New System.Drawing.Size(240, 268)
      '
      'TextBoxStation
      '
      Me.TextBoxStation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.TextBoxStation.BackColor = System.Drawing.Color.Black
      Me.TextBoxStation.ForeColor = System.Drawing.Color.White
      Me.TextBoxStation.Location = New System.Drawing.Point(3, 159)
      Me.TextBoxStation.Name = "TextBoxStation"
      Me.TextBoxStation.ReadOnly = True
      Me.TextBoxStation.Size = New System.Drawing.Size(234, 21)
      Me.TextBoxStation.TabIndex = 1
      '
      'TextBoxDate
      '
      Me.TextBoxDate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.TextBoxDate.BackColor = System.Drawing.Color.Black
      Me.TextBoxDate.ForeColor = System.Drawing.Color.White
      Me.TextBoxDate.Location = New System.Drawing.Point(3, 112)
      Me.TextBoxDate.Name = "TextBoxDate"
      Me.TextBoxDate.ReadOnly = True
      Me.TextBoxDate.Size = New System.Drawing.Size(234, 21)
      Me.TextBoxDate.TabIndex = 1
      '
      'TextBoxTitle
      '
      Me.TextBoxTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.TextBoxTitle.BackColor = System.Drawing.Color.Black
      Me.TextBoxTitle.ForeColor = System.Drawing.Color.White
      Me.TextBoxTitle.Location = New System.Drawing.Point(3, 65)
      Me.TextBoxTitle.Name = "TextBoxTitle"
      Me.TextBoxTitle.ReadOnly = True
      Me.TextBoxTitle.Size = New System.Drawing.Size(234, 21)
      Me.TextBoxTitle.TabIndex = 1
      '
      'TextBoxArtist
      '
      Me.TextBoxArtist.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.TextBoxArtist.BackColor = System.Drawing.Color.Black
      Me.TextBoxArtist.ForeColor = System.Drawing.Color.White
      Me.TextBoxArtist.Location = New System.Drawing.Point(3, 18)
      Me.TextBoxArtist.Name = "TextBoxArtist"
      Me.TextBoxArtist.ReadOnly = True
      Me.TextBoxArtist.Size = New System.Drawing.Size(234, 21)
      Me.TextBoxArtist.TabIndex = 1
      '
      'LabelStation
      '
      Me.LabelStation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.LabelStation.ForeColor = System.Drawing.Color.White
      Me.LabelStation.Location = New System.Drawing.Point(3, 141)
      Me.LabelStation.Name = "LabelStation"
      Me.LabelStation.Size = New System.Drawing.Size(234, 20)
      Me.LabelStation.Text = "Station:"
      '
      'LabelDate
      '
      Me.LabelDate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.LabelDate.ForeColor = System.Drawing.Color.White
      Me.LabelDate.Location = New System.Drawing.Point(3, 94)
      Me.LabelDate.Name = "LabelDate"
      Me.LabelDate.Size = New System.Drawing.Size(234, 20)
      Me.LabelDate.Text = "Date/Time Memorized:"
      '
      'LabelTitle
      '
      Me.LabelTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.LabelTitle.ForeColor = System.Drawing.Color.White
      Me.LabelTitle.Location = New System.Drawing.Point(3, 47)
      Me.LabelTitle.Name = "LabelTitle"
      Me.LabelTitle.Size = New System.Drawing.Size(234, 20)
      Me.LabelTitle.Text = "Title:"
      '
      'LabelArtist
      '
      Me.LabelArtist.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.LabelArtist.ForeColor = System.Drawing.Color.White
      Me.LabelArtist.Location = New System.Drawing.Point(3, 0)
      Me.LabelArtist.Name = "LabelArtist"
      Me.LabelArtist.Size = New System.Drawing.Size(234, 20)
      Me.LabelArtist.Text = "Artist:"
      '
      'MemorizedDetails
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
      Me.AutoScroll = True
      Me.BackColor = System.Drawing.Color.Black
      Me.ClientSize = New System.Drawing.Size(240, 268)
      Me.ControlBox = False
      Me.Controls.Add(Me.Panel1)
      Me.Controls.Add(Me.PanelPushUp)
      Me.ForeColor = System.Drawing.Color.White
      Me.Menu = Me.MainMenu1
      Me.Name = "MemorizedDetails"
      Me.Text = "DalraLin"
      Me.Panel1.ResumeLayout(False)
      Me.ResumeLayout(False)

   End Sub
   Friend WithEvents PanelPushUp As System.Windows.Forms.Panel
   Friend WithEvents InputPanelMain As Microsoft.WindowsCE.Forms.InputPanel
   Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
   Friend WithEvents MenuItemSearch As System.Windows.Forms.MenuItem
   Friend WithEvents MenuItemClose As System.Windows.Forms.MenuItem
   Friend WithEvents Panel1 As System.Windows.Forms.Panel
   Friend WithEvents TextBoxArtist As System.Windows.Forms.TextBox
   Friend WithEvents LabelArtist As System.Windows.Forms.Label
   Friend WithEvents TextBoxStation As System.Windows.Forms.TextBox
   Friend WithEvents TextBoxDate As System.Windows.Forms.TextBox
   Friend WithEvents TextBoxTitle As System.Windows.Forms.TextBox
   Friend WithEvents LabelStation As System.Windows.Forms.Label
   Friend WithEvents LabelDate As System.Windows.Forms.Label
   Friend WithEvents LabelTitle As System.Windows.Forms.Label
End Class
