<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Volume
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
        Me.MenuItemMute = New System.Windows.Forms.MenuItem
        Me.MenuItemClose = New System.Windows.Forms.MenuItem
        Me.TimerInvalidate = New System.Windows.Forms.Timer
        Me.TimerClose = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.MenuItemMute)
        Me.mainMenu1.MenuItems.Add(Me.MenuItemClose)
        '
        'MenuItemMute
        '
        Me.MenuItemMute.Text = "Mute"
        '
        'MenuItemClose
        '
        Me.MenuItemClose.Text = "Close"
        '
        'TimerInvalidate
        '
        Me.TimerInvalidate.Interval = 10
        '
        'TimerClose
        '
        Me.TimerClose.Interval = 5000
        '
        'Volume
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.ControlBox = False
        Me.ForeColor = System.Drawing.Color.Black
        Me.Menu = Me.mainMenu1
        Me.Name = "Volume"
        Me.Text = "DalraLin"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MenuItemMute As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemClose As System.Windows.Forms.MenuItem
    Friend WithEvents TimerInvalidate As System.Windows.Forms.Timer
    Friend WithEvents TimerClose As System.Windows.Forms.Timer
    Private mainMenu1 As System.Windows.Forms.MainMenu
End Class
