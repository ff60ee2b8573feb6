''' <summary>
''' Shows a volume bar that closes itself on a timer. SetImages supplies the empty and full bitmaps,
''' LayOutBar fits the bar and its touch boundaries into the client area, and OnPaint fills the full
''' image up to the current level. Pressing or dragging on the form maps the vertical position
''' through those boundaries to a level in steps of ten, raises VolumeChanged or MuteChanged and
''' clears Mute. The context menu toggles mute or closes the form. Mouse presses and the mute item
''' stop TimerClose while they run and restart it afterwards; every repaint request is deferred
''' through TimerInvalidate.
''' </summary>
Public Class Volume
    Private _dpiFactor As Single = 0
    Private _mute As Boolean = False
    Private _volume As Byte = 100
    Private _bmpEmpty As Bitmap = Nothing
    Private _bmpFull As Bitmap = Nothing

    Public Event MuteChanged(ByVal enabled As Boolean)
    Public Event VolumeChanged(ByVal level As Byte)

    Public Sub New()
        InitializeComponent()
        ' Scales the layout margin by this ratio, so with a height of 96 the factor is 0.5 and
        ' LayOutBar's margin becomes 20 pixels.
        _dpiFactor = Me.AutoScaleDimensions.Height / 192.0

        Me.MenuItemMute.Text = Language.GetLanguageString("Mute")
        Me.MenuItemClose.Text = Language.GetLanguageString("Close")
    End Sub

    Private Sub Volume_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Starts the auto-close countdown as soon as the form loads, before any interaction.
        Me.TimerClose.Enabled = True
    End Sub

    ''' <summary>
    ''' The form keeps these bitmaps and disposes both when it closes, so callers must not use them
    ''' afterwards.
    ''' </summary>
    Public Sub SetImages(ByVal empty As Bitmap, ByVal full As Bitmap)
        _bmpEmpty = empty
        _bmpFull = full
        LayOutBar()
    End Sub

    Public Property Mute() As Boolean
        Get
            Return _mute
        End Get
        Set(ByVal Value As Boolean)
            _mute = Value
            If _mute Then
                Me.MenuItemMute.Text = Language.GetLanguageString("Unmute")
            Else
                Me.MenuItemMute.Text = Language.GetLanguageString("Mute")
            End If
            ' Only the menu label and the picture change here; no event is raised, so callers that
            ' toggle mute report it themselves.
            Me.InvalidateSmart()
        End Set
    End Property

    Public Property Volume() As Byte
        Get
            Return _volume
        End Get
        Set(ByVal Value As Byte)
            ' Stores the level only: it neither repaints nor raises VolumeChanged.
            _volume = Value
        End Set
    End Property

    Private Sub MenuItemClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemClose.Click
        Me.TimerClose.Enabled = False
        Me.Close()
    End Sub

    Private Sub MenuItemMute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemMute.Click
        ' Disabling and re-enabling the timer restarts the countdown, giving the user a full
        ' interval after toggling.
        Me.TimerClose.Enabled = False
        Me.Mute = Not Me.Mute
        RaiseEvent MuteChanged(Me.Mute)
        Me.TimerClose.Enabled = True
    End Sub

    Private Sub Me_Closed() Handles MyBase.Closed
        Me.TimerClose.Enabled = False
        Try
            If (Not (_bmpEmpty) Is Nothing) Then
                _bmpEmpty.Dispose()
                _bmpEmpty = Nothing
            End If
        Catch
        End Try
        Try
            If (Not (_bmpFull) Is Nothing) Then
                _bmpFull.Dispose()
                _bmpFull = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' OnPaint clears the whole client area itself, so the default background erase would only be a
    ''' second, redundant fill.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        'Do nothing here!
    End Sub

    ''' <summary>
    ''' The empty bar, and over it the full bar's lower part up to the level; none of it while
    ''' muted.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        e.Graphics.Clear(Me.BackColor)
        If _bmpEmpty IsNot Nothing AndAlso _bmpFull IsNot Nothing Then
            e.Graphics.DrawImage(_bmpEmpty, _bar, New Rectangle(0, 0, _bmpEmpty.Width, _bmpEmpty.Height), GraphicsUnit.Pixel)
            ' Example: a 400-pixel bar, a 200-pixel full bitmap and volume 30 give fullHeight 120
            ' and sourceHeight 60, so the bitmap's bottom 60 rows are stretched into the bar's
            ' bottom 120 pixels.
            Dim level As Integer = If(_mute, 0, Math.Min(CInt(_volume), 100))
            Dim fullHeight As Integer = _bar.Height * level \ 100
            Dim sourceHeight As Integer = _bmpFull.Height * level \ 100
            If fullHeight > 0 AndAlso sourceHeight > 0 Then
                e.Graphics.DrawImage(_bmpFull, New Rectangle(_bar.X, _bar.Bottom - fullHeight, _bar.Width, fullHeight), New Rectangle(0, _bmpFull.Height - sourceHeight, _bmpFull.Width, sourceHeight), GraphicsUnit.Pixel)
            End If
        End If
        MyBase.OnPaint(e)
    End Sub

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        LayOutBar()
        MyBase.OnResize(e)
    End Sub

    ''' <summary>
    ''' The bar takes the form's height but a margin, in its bitmap's shape, centred. _ySegments(i)
    ''' is the line halfway between the levels 100 - 10 * i and 110 - 10 * i, so that a touch picks
    ''' the level nearest to it. Nothing is above entry 0, so all above entry 1 is 100.
    ''' </summary>
    Private Sub LayOutBar()
        Dim margin As Integer = CInt(40 * _dpiFactor)
        Dim height As Integer = Math.Max(1, Me.ClientSize.Height - 2 * margin)
        Dim width As Integer = Math.Max(1, Me.ClientSize.Width - 2 * margin)
        ' Narrows the bar to keep the bitmap's aspect ratio; a 50x200 bitmap in a 400-pixel-high
        ' bar gives a width of 100.
        If _bmpEmpty IsNot Nothing Then width = Math.Min(width, Math.Max(1, _bmpEmpty.Width * height \ _bmpEmpty.Height))
        _bar = New Rectangle((Me.ClientSize.Width - width) \ 2, margin, width, height)
        _ySegments(0) = Integer.MinValue
        For i As Integer = 1 To 10
            ' Example: with _bar.Y 40 and height 400 (bottom 440), entry 10 is 420 and entry 1 is
            ' 60.
            _ySegments(i) = _bar.Bottom - CInt(_bar.Height * (10.5 - i) / 10)
        Next
        Me.InvalidateSmart()
    End Sub

    Private _bar As Rectangle
    Private _ySegments(10) As Integer
    Private _mouseIsDown As Boolean = False

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        Me.TimerClose.Enabled = False
        _mouseIsDown = True
        ProcessMouse(e.X, e.Y)
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        If _mouseIsDown Then
            ProcessMouse(e.X, e.Y)
        End If
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        If _mouseIsDown Then
            ProcessMouse(e.X, e.Y)
        End If
        _mouseIsDown = False
        MyBase.OnMouseUp(e)
        Me.TimerClose.Enabled = True
    End Sub

    Private Sub ProcessMouse(ByVal x As Integer, ByVal y As Integer)
        Dim old As Byte = Me.Volume

        Dim c As Integer = 0
        ' Counts the boundaries the point lies above, scanning from the lowest. With the
        ' boundaries above, y 400 is above entry 10 (420) but not entry 9 (380), so c is 1 and the
        ' level is 10; y at or below 420 gives 0.
        For i As Integer = 10 To 0 Step -1
            If y < _ySegments(i) Then
                c += 1
            Else
                Exit For
            End If
        Next

        _volume = CByte(c * 10)

        ' When the level did not move but the bar was muted, the touch still counts as an unmute
        ' and is reported as one.
        If _volume <> old Then
            RaiseEvent VolumeChanged(_volume)
        ElseIf Me.Mute Then
            RaiseEvent MuteChanged(False)
        End If

        Me.Mute = False
        Me.InvalidateSmart()
    End Sub

    ''' <summary>
    ''' Repeated calls before the timer ticks collapse into a single Invalidate.
    ''' </summary>
    Public Sub InvalidateSmart()
        Me.TimerInvalidate.Enabled = True
    End Sub

    Private Sub TimerInvalidate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerInvalidate.Tick
        Me.TimerInvalidate.Enabled = False
        Me.Invalidate()
    End Sub

    Private Sub TimerClose_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerClose.Tick
        ' Fires only when no interaction has restarted the countdown, closing the form and
        ' disposing its bitmaps.
        Me.Close()
    End Sub
End Class
