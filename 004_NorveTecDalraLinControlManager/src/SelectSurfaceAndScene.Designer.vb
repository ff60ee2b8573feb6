<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectSurfaceAndScene
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.LabelWhichSurface = New System.Windows.Forms.Label()
        Me.ComboBoxSurface = New System.Windows.Forms.ComboBox()
        Me.LabelScene = New System.Windows.Forms.Label()
        Me.ComboBoxScene = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'LabelWhichSurface
        '
        Me.LabelWhichSurface.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelWhichSurface.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.LabelWhichSurface.ForeColor = System.Drawing.Color.White
        Me.LabelWhichSurface.Location = New System.Drawing.Point(0, 0)
        Me.LabelWhichSurface.Name = "LabelWhichSurface"
        Me.LabelWhichSurface.Size = New System.Drawing.Size(240, 20)
        '
        'ComboBoxSurface
        '
        Me.ComboBoxSurface.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ComboBoxSurface.BackColor = System.Drawing.Color.Gray
        Me.ComboBoxSurface.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.ComboBoxSurface.ForeColor = System.Drawing.Color.White
        Me.ComboBoxSurface.Location = New System.Drawing.Point(3, 23)
        Me.ComboBoxSurface.Name = "ComboBoxSurface"
        Me.ComboBoxSurface.Size = New System.Drawing.Size(234, 27)
        Me.ComboBoxSurface.TabIndex = 2
        '
        'LabelScene
        '
        Me.LabelScene.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelScene.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.LabelScene.ForeColor = System.Drawing.Color.White
        Me.LabelScene.Location = New System.Drawing.Point(0, 62)
        Me.LabelScene.Name = "LabelScene"
        Me.LabelScene.Size = New System.Drawing.Size(240, 20)
        '
        'ComboBoxScene
        '
        Me.ComboBoxScene.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ComboBoxScene.BackColor = System.Drawing.Color.Gray
        Me.ComboBoxScene.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.ComboBoxScene.ForeColor = System.Drawing.Color.White
        Me.ComboBoxScene.Location = New System.Drawing.Point(3, 85)
        Me.ComboBoxScene.Name = "ComboBoxScene"
        Me.ComboBoxScene.Size = New System.Drawing.Size(234, 27)
        Me.ComboBoxScene.TabIndex = 2
        '
        'SelectSurfaceAndScene
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Black
        Me.Controls.Add(Me.ComboBoxScene)
        Me.Controls.Add(Me.ComboBoxSurface)
        Me.Controls.Add(Me.LabelScene)
        Me.Controls.Add(Me.LabelWhichSurface)
        Me.ForeColor = System.Drawing.Color.White
        Me.Name = "SelectSurfaceAndScene"
        Me.Size = New System.Drawing.Size(240, 139)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LabelWhichSurface As System.Windows.Forms.Label
    Friend WithEvents ComboBoxSurface As System.Windows.Forms.ComboBox
    Friend WithEvents LabelScene As System.Windows.Forms.Label
    Friend WithEvents ComboBoxScene As System.Windows.Forms.ComboBox

End Class
