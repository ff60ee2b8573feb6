<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectRowCount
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
        Me.ComboBoxButtons = New System.Windows.Forms.ComboBox()
        Me.LabelButtonsPerRow = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ComboBoxButtons
        '
        Me.ComboBoxButtons.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ComboBoxButtons.BackColor = System.Drawing.Color.Gray
        Me.ComboBoxButtons.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.ComboBoxButtons.ForeColor = System.Drawing.Color.White
        Me.ComboBoxButtons.Items.Add("1")
        Me.ComboBoxButtons.Items.Add("2")
        Me.ComboBoxButtons.Items.Add("3")
        Me.ComboBoxButtons.Items.Add("4")
        Me.ComboBoxButtons.Location = New System.Drawing.Point(3, 23)
        Me.ComboBoxButtons.Name = "ComboBoxButtons"
        Me.ComboBoxButtons.Size = New System.Drawing.Size(216, 27)
        Me.ComboBoxButtons.TabIndex = 4
        '
        'LabelButtonsPerRow
        '
        Me.LabelButtonsPerRow.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelButtonsPerRow.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.LabelButtonsPerRow.ForeColor = System.Drawing.Color.White
        Me.LabelButtonsPerRow.Location = New System.Drawing.Point(0, 0)
        Me.LabelButtonsPerRow.Name = "LabelButtonsPerRow"
        Me.LabelButtonsPerRow.Size = New System.Drawing.Size(222, 20)
        '
        'SelectRowCount
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Black
        Me.Controls.Add(Me.ComboBoxButtons)
        Me.Controls.Add(Me.LabelButtonsPerRow)
        Me.ForeColor = System.Drawing.Color.White
        Me.Name = "SelectRowCount"
        Me.Size = New System.Drawing.Size(222, 90)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ComboBoxButtons As System.Windows.Forms.ComboBox
    Friend WithEvents LabelButtonsPerRow As System.Windows.Forms.Label


End Class
