' A Button that paints itself through an off-screen bitmap. Background erasing is suppressed.
' OnPaint fills a cached buffer with BackColor, copies it to the screen in one draw, and then lets
' the base Button paint over it.
Option Strict On
Option Explicit On

Public Class PrettyButton
    Inherits Button

    ''' <summary>
    ''' WithEvents is needed for the Handles clause on DrawTimerOnTick.
    ''' </summary>
    Private WithEvents _drawTimer As New Windows.Forms.Timer()
    Private _bitmapNormal As System.Drawing.Bitmap = Nothing
    Private _bitmapDown As System.Drawing.Bitmap = Nothing
    Private _bitmapActivated As System.Drawing.Bitmap = Nothing
    Private _animationTimeMS As Integer = 50
    Private _baseDPI As Integer = 96
    Private _autoScale As Boolean = True
    Private _textOutline As Boolean = True

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _drawTimer.Interval = 5
    End Sub

    ''' <summary>
    ''' The empty override skips the separate erase pass, so the client area is drawn only in
    ''' OnPaint.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        '必要以上に透過されるのを防ぐ
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' A Static local in an instance method is kept per button between paints. It is rebuilt
        ' only when the client size changes, e.g. 80x30 to 100x30.
        Static backBuffer As System.Drawing.Bitmap = Nothing
        Dim backGraphic As System.Drawing.Graphics = Nothing

        'バックバッファの作成あるいはリサイズ
        If backBuffer Is Nothing OrElse backBuffer.Width <> Me.ClientSize.Width OrElse backBuffer.Height <> Me.ClientSize.Height Then
            If backBuffer IsNot Nothing Then backBuffer.Dispose()
            backBuffer = New System.Drawing.Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
        End If

        'バックバッファのグラフィックスオブジェクトを作成
        backGraphic = System.Drawing.Graphics.FromImage(backBuffer)


        '背景クリア
        backGraphic.Clear(Me.BackColor)
        backGraphic.Dispose()

        ' The buffer goes to the screen in one call, so the cleared background appears all at
        ' once.
        e.Graphics.DrawImage(backBuffer, 0, 0)

        MyBase.OnPaint(e)
    End Sub

    Private Sub DrawTimerOnTick() Handles _drawTimer.Tick
        ' Disabling the timer on its first tick makes each start give a single tick about 5 ms
        ' later.
        _drawTimer.Enabled = False
    End Sub

End Class
