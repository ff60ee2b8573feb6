' Displays a breadcrumb trail on one line, oldest crumb first, joined by a localized delimiter.
' Repaints go through a timer so several text changes before the next tick cause a single
' Invalidate.
Imports Microsoft.VisualBasic.Strings
Partial Public Class BreadcrumbLabel
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
        ' Scales pixel margins by the form's auto-scale height against 192; a height of 96 gives
        ' 0.5, so the 2-unit margin in OnPaint becomes 1 pixel.
        Me._dpiFactor = Me.AutoScaleDimensions.Height / 192.0F
    End Sub

    Private _dpiFactor As Single = 0.0F

    Public Sub SetBreadcrumbTextFromStack(ByVal stk As Stack(Of String))
        Dim bFirst As Boolean = True

        Dim sDelim As String = " " & Language.GetLanguageString("BreadcrumbDelimiter").Trim & " "
        Me.Text = String.Empty
        ' A Stack enumerates top first, and Reverse puts the first-pushed crumb first: pushing
        ' "Music" then "Artists" yields "Music", delimiter, "Artists".
        For Each s As String In stk.Reverse
            If Not bFirst Then
                Me.Text &= sDelim
            Else
                bFirst = False
            End If
            Me.Text &= s
        Next
        Me.InvalidateSmart()
    End Sub

    ''' <summary>
    ''' OnPaint fills the whole client area with BackColor itself, so the default background pass is
    ''' skipped.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        'don't draw the background
    End Sub

    ''' <summary>
    ''' One line, vertically centred. A trail wider than the control is drawn right-aligned, so
    ''' the newest crumb stays in view.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim margin As Single = 2 * Me._dpiFactor
        Using bg As New SolidBrush(Me.BackColor), fg As New SolidBrush(Me.ForeColor)
            e.Graphics.FillRectangle(bg, Me.ClientRectangle)
            Dim sz As SizeF = e.Graphics.MeasureString(Me.Text, Me.Font)
            Dim x As Single = margin
            ' Example: Width 100 and margin 1 leave 98 pixels; a 150-pixel trail gives x = 100 - 1
            ' - 150 = -51, so the oldest crumbs are clipped off the left edge.
            If sz.Width > Me.Width - 2 * margin Then x = Me.Width - margin - sz.Width
            e.Graphics.DrawString(Me.Text, Me.Font, fg, x, (Me.Height - sz.Height) / 2)
        End Using
    End Sub


    Public Sub InvalidateSmart()
        'start the timer
        Me.TimerInvalidate.Enabled = True
    End Sub

    Private Sub TimerInvalidate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerInvalidate.Tick
        ' Disabled first so each InvalidateSmart call yields at most one Invalidate, however many
        ' calls came before this tick.
        Me.TimerInvalidate.Enabled = False
        Me.Invalidate()
    End Sub

End Class
