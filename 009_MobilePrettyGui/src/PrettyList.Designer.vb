<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PrettyList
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
        Me.TimerSnapScroll = New System.Windows.Forms.Timer
        Me.TimerLongClick = New System.Windows.Forms.Timer
        Me.TimerKineticScroll = New System.Windows.Forms.Timer
        Me.TimerInvalidate = New System.Windows.Forms.Timer
        Me.TimerJumpToItem = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'TimerSnapScroll
        '
        Me.TimerSnapScroll.Interval = 10
        '
        'TimerLongClick
        '
        Me.TimerLongClick.Interval = 1000
        '
        'TimerKineticScroll
        '
        Me.TimerKineticScroll.Interval = 50
        '
        'TimerInvalidate
        '
        Me.TimerInvalidate.Interval = 10
        '
        'TimerJumpToItem
        '
        Me.TimerJumpToItem.Interval = 50
        '
        'PrettyList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Name = "PrettyList"
        Me.Size = New System.Drawing.Size(240, 275)
        Me.ResumeLayout(False)

    End Sub

#Region " Public Declares "

    Friend WithEvents TimerSnapScroll As System.Windows.Forms.Timer
    Friend WithEvents TimerLongClick As System.Windows.Forms.Timer
    Friend WithEvents TimerKineticScroll As System.Windows.Forms.Timer
    Friend WithEvents TimerInvalidate As System.Windows.Forms.Timer
    Friend WithEvents TimerJumpToItem As System.Windows.Forms.Timer

#End Region

End Class
