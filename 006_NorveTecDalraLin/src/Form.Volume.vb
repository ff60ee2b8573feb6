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
        ' With the designed 96 DPI, this gives 96 / 192 = 0.5.
        _dpiFactor = Me.AutoScaleDimensions.Height / 192.0

        Me.MenuItemMute.Text = Language.GetLanguageString("Mute")
        Me.MenuItemClose.Text = Language.GetLanguageString("Close")
    End Sub

    Private Sub Volume_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.TimerClose.Enabled = True
    End Sub

    Public Sub SetImages(ByVal empty As Bitmap, ByVal full As Bitmap)
        _bmpEmpty = empty
        _bmpFull = full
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
            Me.InvalidateSmart()
        End Set
    End Property

    Public Property Volume() As Byte
        Get
            Return _volume
        End Get
        Set(ByVal Value As Byte)
            _volume = Value
        End Set
    End Property

    Private Sub MenuItemClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemClose.Click
        Me.TimerClose.Enabled = False
        Me.Close()
    End Sub

    Private Sub MenuItemMute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemMute.Click
        ' Switching the timer off and on again restarts the five-second auto-close.
        Me.TimerClose.Enabled = False
        Me.Mute = Not Me.Mute
        RaiseEvent MuteChanged(Me.Mute)
        Me.TimerClose.Enabled = True
    End Sub

    ''' <summary>
    ''' The form owns the bitmaps from SetImages and disposes them here, so callers must not use
    ''' them after closing. A failure on one still lets the other be disposed.
    ''' </summary>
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

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        'Do nothing here!
    End Sub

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

    ''' <summary>
    ''' Each touch sets the level from how far up the panel it lands. Entries of _ySegments are
    ''' checked from index 10 downward, and the count stops at the first one the touch is not above.
    ''' For example, above entries 10, 9 and 8 but not 7 gives 3, so a level of 30.
    ''' </summary>
    Private Sub ProcessMouse(ByVal x As Integer, ByVal y As Integer)
        Dim old As Byte = Me.Volume

        Dim c As Integer = 0
        For i As Integer = 10 To 0 Step -1
            If y < _ySegments(i) Then
                c += 1
            Else
                Exit For
            End If
        Next

        _volume = CByte(c * 10)

        ' A touch that leaves the level unchanged while muted reports only an unmute. This check
        ' must come before Mute is cleared below.
        If _volume <> old Then
            RaiseEvent VolumeChanged(_volume)
        ElseIf Me.Mute Then
            RaiseEvent MuteChanged(False)
        End If

        Me.Mute = False
        Me.InvalidateSmart()
    End Sub

    ''' <summary>
    ''' Repaint requests are gathered for 10 ms so that many calls in a drag cause one Invalidate.
    ''' </summary>
    Public Sub InvalidateSmart()
        Me.TimerInvalidate.Enabled = True
    End Sub

    Private Sub TimerInvalidate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerInvalidate.Tick
        Me.TimerInvalidate.Enabled = False
        Me.Invalidate()
    End Sub

    Private Sub TimerClose_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerClose.Tick
        Me.Close()
    End Sub
End Class
