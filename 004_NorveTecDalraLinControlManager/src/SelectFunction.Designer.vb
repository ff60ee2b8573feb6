<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectFunction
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
		Me.ComboBoxFunction = New System.Windows.Forms.ComboBox()
		Me.LabelFunction = New System.Windows.Forms.Label()
		Me.LabelParameter = New System.Windows.Forms.Label()
		Me.NumericUpDownArgument = New System.Windows.Forms.NumericUpDown()
		Me.SuspendLayout()
		'
		'ComboBoxFunction
		'
		Me.ComboBoxFunction.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
							Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ComboBoxFunction.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
		Me.ComboBoxFunction.Location = New System.Drawing.Point(3, 26)
		Me.ComboBoxFunction.Name = "ComboBoxFunction"
		Me.ComboBoxFunction.Size = New System.Drawing.Size(222, 24)
		Me.ComboBoxFunction.TabIndex = 0
		'
		'LabelFunction
		'
		Me.LabelFunction.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
							Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.LabelFunction.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
		Me.LabelFunction.ForeColor = System.Drawing.Color.White
		Me.LabelFunction.Location = New System.Drawing.Point(4, 4)
		Me.LabelFunction.Name = "LabelFunction"
		Me.LabelFunction.Size = New System.Drawing.Size(221, 19)
		Me.LabelFunction.Text = "Function"
		'
		'LabelParameter
		'
		Me.LabelParameter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
							Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.LabelParameter.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
		Me.LabelParameter.ForeColor = System.Drawing.Color.White
		Me.LabelParameter.Location = New System.Drawing.Point(4, 69)
		Me.LabelParameter.Name = "LabelParameter"
		Me.LabelParameter.Size = New System.Drawing.Size(221, 19)
		Me.LabelParameter.Text = "Parameter"
		'
		'NumericUpDownArgument
		'
		Me.NumericUpDownArgument.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
							Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.NumericUpDownArgument.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
		Me.NumericUpDownArgument.Location = New System.Drawing.Point(4, 91)
		Me.NumericUpDownArgument.Minimum = New Decimal(New Integer() {100, 0, 0, -2147483648})
		Me.NumericUpDownArgument.Name = "NumericUpDownArgument"
		Me.NumericUpDownArgument.Size = New System.Drawing.Size(221, 24)
		Me.NumericUpDownArgument.TabIndex = 3
		'
		'SelectFunction
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
		Me.BackColor = System.Drawing.Color.Black
		Me.Controls.Add(Me.NumericUpDownArgument)
		Me.Controls.Add(Me.LabelParameter)
		Me.Controls.Add(Me.LabelFunction)
		Me.Controls.Add(Me.ComboBoxFunction)
		Me.ForeColor = System.Drawing.Color.White
		Me.Name = "SelectFunction"
		Me.Size = New System.Drawing.Size(228, 150)
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents ComboBoxFunction As System.Windows.Forms.ComboBox
	Friend WithEvents LabelFunction As System.Windows.Forms.Label
	Friend WithEvents LabelParameter As System.Windows.Forms.Label
	Friend WithEvents NumericUpDownArgument As System.Windows.Forms.NumericUpDown

End Class
