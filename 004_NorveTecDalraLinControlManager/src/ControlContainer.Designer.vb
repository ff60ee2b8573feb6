<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ControlContainer
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.TimerFloatingMessageHideAfter = New System.Windows.Forms.Timer(Me.components)
        Me.TimerInvalidate = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'TimerInvalidate
        '
        Me.TimerInvalidate.Interval = 10
        '
        'PlaybackControlContainer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Name = "PlaybackControlContainer"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TimerFloatingMessageHideAfter As System.Windows.Forms.Timer
    Friend WithEvents TimerInvalidate As System.Windows.Forms.Timer

End Class
