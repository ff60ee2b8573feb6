Imports Microsoft.VisualBasic.Strings
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BreadcrumbLabel

    ''' <summary> 
    ''' Clean up any resources being used.
    ''' </summary>
    ''' <param name="disposing">true if managed 
    ''' resources should be disposed; otherwise, false.</param>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso (components IsNot Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    ''' <summary> 
    ''' Required method for Designer support - do not 
    ''' modify the contents of this method with the code 
    ''' editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TimerInvalidate = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'TimerInvalidate
        '
        Me.TimerInvalidate.Interval = 10
        '
        'BreadcrumbLabel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.Name = "BreadcrumbLabel"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TimerInvalidate As System.Windows.Forms.Timer

End Class
