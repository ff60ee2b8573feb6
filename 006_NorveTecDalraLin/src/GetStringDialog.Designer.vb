Option Strict On
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GetStringDialog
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
        Me.LabelString = New System.Windows.Forms.Label
        Me.TextBoxString = New System.Windows.Forms.TextBox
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
        'LabelString
        '
        Me.LabelString.Location = New System.Drawing.Point(3, 0)
        Me.LabelString.Name = "LabelString"
        Me.LabelString.Size = New System.Drawing.Size(234, 20)
        '
        'TextBoxString
        '
        Me.TextBoxString.Location = New System.Drawing.Point(3, 23)
        Me.TextBoxString.Name = "TextBoxString"
        Me.TextBoxString.Size = New System.Drawing.Size(234, 21)
        Me.TextBoxString.TabIndex = 1
        '
        'GetStringDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.TextBoxString)
        Me.Controls.Add(Me.LabelString)
        Me.Menu = Me.mainMenu1
        Me.Name = "GetStringDialog"
        Me.Text = "DalraLin"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MenuItemOK As MenuItem
    Friend WithEvents MenuItemCancel As MenuItem
    Friend WithEvents LabelString As System.Windows.Forms.Label
    Friend WithEvents TextBoxString As System.Windows.Forms.TextBox
    Private mainMenu1 As System.Windows.Forms.MainMenu
End Class
