Public Class PlaybackLabel
    Private _backgroundBmp As Bitmap
    Private _smallMode As Boolean
    Private _dpiFactor As Single
    Private _smallModeOffset As Integer
    Private _lastMousePosX As Integer
    Private _lastMousePosY As Integer
    Private _controlHeight As Integer
    Private _topheight As Integer
    Private _bottomBMPTop As Bitmap
    Private _bottomBMPBottom As Bitmap
    Private _bottomBMPHLTop As Bitmap
    Private _bottomBMPHLBottom As Bitmap
    Private _memorizedIcon As Bitmap

    Private _bottomFGColorBrush As SolidBrush
    Private _brFg As SolidBrush
    Private _brFgOverlay As SolidBrush
    Private _brFgHugeOverlay As SolidBrush
    Private _brLongIndicator As SolidBrush
    Private _isOverlayHuge As Boolean
    Private _largeDisplayHeight As Integer
    Private _largeDisplayOffset As Integer
    Private _largeDisplayScrollDirectionDown As Boolean
    Private _longPressPercentage As Single

    Private _bufwidth As Integer
    Private _bufheight As Integer
    Private _buffer As Bitmap
    Private _bufrect As Rectangle
    Private _brbg As SolidBrush
    Private _strformat As StringFormat
    Private _lgheight As Integer
    Private _smheight As Integer
    Private _blheight As Integer
    Private _previouslargedisplayheight As Integer

    Private _hFnt As Font
    Private _bFnt As Font
    Private _nFnt As Font
    Private _sFnt As Font
    Private _tFnt As Font
    Private _artist As String
    Private _title As String
    Private _overlay As String
    Private _isReady As Boolean
    Private _showMemorizeIcon As Boolean
    Private _trackTime As TimeSpan
    Private _trackTimeAlt As TimeSpan
    Private _trackTimeNeg As TimeSpan
    Private _trackLength As TimeSpan
    Private _statusMsg As String
    Private _resetme As Boolean

    Private _hugeFontSize As Single
    Private _largeFontSize As Single
    Private _smallFontSize As Single
    Private _barFontSize As Single
    Private _smallHeight As Integer


    Public Overrides Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As Color)
            MyBase.ForeColor = value
            Me._brFg = New SolidBrush(value)
            InvalidateSmart()
        End Set
    End Property
    ''' <summary>
    ''' The getter reads the brush, so a color must have been set first. The same holds for the
    ''' other brush colors.
    ''' </summary>
    Public Property OverlayForeColor() As Color
        Get
            Return Me._brFgOverlay.Color
        End Get
        Set(ByVal value As Color)
            Me._brFgOverlay = New SolidBrush(value)
            InvalidateSmart()
        End Set
    End Property
    Public Property HugeOverlayForeColor() As Color
        Get
            Return Me._brFgHugeOverlay.Color
        End Get
        Set(ByVal value As Color)
            Me._brFgHugeOverlay = New SolidBrush(value)
            InvalidateSmart()
        End Set
    End Property
    Public Property BottomStatusStripForeColor() As Color
        Get
            Return CType(Me._bottomFGColorBrush, SolidBrush).Color
        End Get
        Set(ByVal value As Color)
            Me._bottomFGColorBrush = New SolidBrush(value)
            InvalidateSmart()
        End Set
    End Property
    Public Property LongPressIndicatorColor() As Color
        Get
            Return Me._brLongIndicator.Color
        End Get
        Set(ByVal value As Color)
            Me._brLongIndicator = New SolidBrush(value)
            InvalidateSmart()
        End Set
    End Property
    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.BackColor = value
            Me._brbg = New SolidBrush(value)
        End Set
    End Property

    ''' <summary>
    ''' Only the sign of newSize matters: positive picks huge sizes, negative picks small ones and
    ''' zero picks medium. The compact height scales with _dpiFactor, for example 76 * 1.5 = 114.
    ''' </summary>
    Public Sub SetDefaultControlHeight(Optional ByVal newSize As Integer = 0)
        If newSize > 0 Then
            'huge
            Me._hugeFontSize = 28
            Me._largeFontSize = 13.5
            Me._smallFontSize = 12.5
            Me._barFontSize = 9
            Me._smallHeight = CType(84 * Me._dpiFactor, Integer)
        ElseIf newSize < 0 Then
            'small
            Me._hugeFontSize = 24
            Me._largeFontSize = 11.5
            Me._smallFontSize = 10.5
            Me._barFontSize = 8
            Me._smallHeight = CType(68 * Me._dpiFactor, Integer)
        Else
            'medium
            Me._hugeFontSize = 26
            Me._largeFontSize = 12.5
            Me._smallFontSize = 11.5
            Me._barFontSize = 8.5
            Me._smallHeight = CType(76 * Me._dpiFactor, Integer)
        End If
        ' The full height is taken from the current Height, so a call made while in small mode
        ' records the compact height as the full one.
        Me._controlHeight = Me.Height
        Me._resetme = True
        ' Assigning SmallMode to itself reapplies the height and restarts scrolling with the new
        ' sizes.
        Me.SmallMode = Me.SmallMode
        InvalidateSmart()
    End Sub

    Public Property IsReady() As Boolean
        Get
            Return Me._isReady
        End Get
        Set(ByVal value As Boolean)
            Me._isReady = value
            InvalidateSmart()
        End Set
    End Property

    Public Property ShowMemorizeIcon() As Boolean
        Get
            Return Me._showMemorizeIcon
        End Get
        Set(ByVal value As Boolean)
            Me._showMemorizeIcon = value
            InvalidateSmart()
        End Set
    End Property

    Public ReadOnly Property ActualScaleFactor()
        Get
            Return Me._dpiFactor
        End Get
    End Property

    Public Property Artist() As String
        Get
            Return Me._artist
        End Get
        Set(ByVal value As String)
            ' Trim needs a non-null value. New text sends scrolling back to the start after a 5 s
            ' wait.
            Me._artist = value.Trim
            ResetScrollTimer()
            InvalidateSmart()
        End Set
    End Property
    Public Property Title() As String
        Get
            Return Me._title
        End Get
        Set(ByVal value As String)
            Me._title = value.Trim()
            ResetScrollTimer()
            InvalidateSmart()
        End Set
    End Property
    Public Property OverlayText() As String
        Get
            Return Me._overlay
        End Get
        Set(ByVal value As String)
            ' OverlayText and OverlayTextHuge share one text. The last setter used decides the
            ' size.
            Me._isOverlayHuge = False
            Me._overlay = value.Trim()
            ResetScrollTimer()
            InvalidateSmart()
        End Set
    End Property
    Public WriteOnly Property OverlayTextHuge() As String
        Set(ByVal value As String)
            Me._isOverlayHuge = True
            Me._overlay = value.Trim()
            ResetScrollTimer()
            InvalidateSmart()
        End Set
    End Property
    ''' <summary>
    ''' Both heights come from SetDefaultControlHeight, so it must run before this is set.
    ''' </summary>
    Public Property SmallMode() As Boolean
        Get
            Return Me._smallMode
        End Get
        Set(ByVal value As Boolean)
            Me._smallMode = value
            If Me._smallMode Then
                Me.Height = Me._smallHeight
            Else
                Me.Height = Me._controlHeight
            End If
            ResetScrollTimer()
            InvalidateSmart()
        End Set
    End Property

    Public ReadOnly Property TrackTime() As Integer
        Get
            ' CType rounds half to even, so 2.5 s reads as 2.
            Return CType(Me._trackTime.TotalSeconds, Integer)
        End Get
    End Property
    Public ReadOnly Property TrackTimeAlternate() As Integer
        Get
            Return CType(Me._trackTimeAlt.TotalSeconds, Integer)
        End Get
    End Property
    Public ReadOnly Property TrackLength() As Integer
        Get
            Return CType(Me._trackLength.TotalSeconds, Integer)
        End Get
    End Property
    Public Property StatusMessage() As String
        Get
            Return Me._statusMsg
        End Get
        Set(ByVal value As String)
            Me._statusMsg = value.Trim()
            InvalidateSmart()
        End Set
    End Property

    ''' <summary>
    ''' Only the height changes. Setting SmallMode restores a stored height.
    ''' </summary>
    Public Sub CollapseControl()
        Me.Height = 0
    End Sub

    ''' <summary>
    ''' Stops auto-scroll. It resets the offsets unless resetOffset is False, which lets a drag keep
    ''' its position. Scrolling only restarts when there is something to scroll.
    ''' </summary>
    Private Sub ResetScrollTimer(Optional ByVal resetOffset As Boolean = True)
        Me.TimerScroll.Enabled = False
        If resetOffset Then
            Me._smallModeOffset = 0
            Me._largeDisplayOffset = 0
        End If
        If Me._smallMode OrElse Me._largeDisplayHeight > 0 Then
            'by default, wait 5 seconds before scrolling
            Me.TimerScroll.Interval = 5000
            Me.TimerScroll.Enabled = True
        End If
    End Sub


    ''' <summary>
    ''' The control disposes the bitmap it holds when a new one is set, and a failure while
    ''' disposing is ignored. Setting the same instance again disposes it before storing it.
    ''' </summary>
    Public Property BackgroundBitmap() As Bitmap
        Get
            Return Me._backgroundBmp
        End Get
        Set(ByVal value As Bitmap)
            Try
                If (Me._backgroundBmp IsNot Nothing) Then
                    CType(Me._backgroundBmp, Image).Dispose()
                End If
            Catch : End Try
            Me._backgroundBmp = value
            InvalidateSmart()
        End Set
    End Property
    Public Property MemorizedIconBitmap() As Bitmap
        Get
            Return Me._memorizedIcon
        End Get
        Set(ByVal value As Bitmap)
            Try
                If (Me._memorizedIcon IsNot Nothing) Then
                    CType(Me._memorizedIcon, Image).Dispose()
                End If
            Catch : End Try
            Me._memorizedIcon = value
            InvalidateSmart()
        End Set
    End Property

    ''' <summary>
    ''' When _dpiFactor is not 1, a scaled copy is stored and the passed bitmap stays with the
    ''' caller; for example 40x10 at 1.5 gives 60x15. At 1 the instance itself is kept and later
    ''' disposed here.
    ''' </summary>
    Public Property StatusBarTopBitmap() As Bitmap
        Get
            Return Me._bottomBMPTop
        End Get
        Set(ByVal value As Bitmap)
            Try
                If (Me._bottomBMPTop IsNot Nothing) Then
                    CType(Me._bottomBMPTop, Image).Dispose()
                End If
            Catch : End Try
            If value IsNot Nothing Then
                If Me._dpiFactor <> 1 Then
                    Me._bottomBMPTop = New Bitmap(CType(CType(value, Image).Width * Me._dpiFactor, Integer), CType(CType(value, Image).Height * Me._dpiFactor, Integer))
                    Using oG As Graphics = Graphics.FromImage(Me._bottomBMPTop)

                        oG.DrawImage(value, New Rectangle(0, 0, CType(Me._bottomBMPTop, Image).Width, CType(Me._bottomBMPTop, Image).Height), New Rectangle(0, 0, CType(value, Image).Width, CType(value, Image).Height), GraphicsUnit.Pixel)
                    End Using
                Else
                    Me._bottomBMPTop = value
                End If
            Else
                Me._bottomBMPTop = Nothing
            End If
            InvalidateSmart()
        End Set
    End Property
    ''' <summary>
    ''' Same scaling and ownership rules as StatusBarTopBitmap.
    ''' </summary>
    Public Property StatusBarBottomBitmap() As Bitmap
        Get
            Return Me._bottomBMPBottom
        End Get
        Set(ByVal value As Bitmap)
            Try
                If (Me._bottomBMPBottom IsNot Nothing) Then
                    CType(Me._bottomBMPBottom, Image).Dispose()
                End If
            Catch : End Try
            If value IsNot Nothing Then
                If Me._dpiFactor <> 1 Then
                    Me._bottomBMPBottom = New Bitmap(CType(CType(value, Image).Width * Me._dpiFactor, Integer), CType(CType(value, Image).Height * Me._dpiFactor, Integer))
                    Using oG As Graphics = Graphics.FromImage(Me._bottomBMPBottom)
                        oG.DrawImage(value, New Rectangle(0, 0, CType(Me._bottomBMPBottom, Image).Width, CType(Me._bottomBMPBottom, Image).Height), New Rectangle(0, 0, CType(value, Image).Width, CType(value, Image).Height), GraphicsUnit.Pixel)
                    End Using
                Else
                    Me._bottomBMPBottom = value
                End If
            Else
                Me._bottomBMPBottom = Nothing
            End If

            InvalidateSmart()
        End Set
    End Property


    ''' <summary>
    ''' Same scaling and ownership rules as StatusBarTopBitmap.
    ''' </summary>
    Public Property StatusBarHighlightTopBitmap() As Bitmap
        Get
            Return Me._bottomBMPHLTop
        End Get
        Set(ByVal value As Bitmap)
            Try
                If (Me._bottomBMPHLTop IsNot Nothing) Then
                    CType(Me._bottomBMPHLTop, Image).Dispose()
                End If
            Catch : End Try
            If value IsNot Nothing Then
                If Me._dpiFactor <> 1 Then
                    Me._bottomBMPHLTop = New Bitmap(CType(CType(value, Image).Width * Me._dpiFactor, Integer), CType(CType(value, Image).Height * Me._dpiFactor, Integer))
                    Using oG As Graphics = Graphics.FromImage(Me._bottomBMPHLTop)
                        oG.DrawImage(value, New Rectangle(0, 0, CType(Me._bottomBMPHLTop, Image).Width, CType(Me._bottomBMPHLTop, Image).Height), New Rectangle(0, 0, CType(value, Image).Width, CType(value, Image).Height), GraphicsUnit.Pixel)
                    End Using
                Else
                    Me._bottomBMPHLTop = value
                End If
            Else
                Me._bottomBMPHLTop = Nothing
            End If
            InvalidateSmart()
        End Set
    End Property


    ''' <summary>
    ''' Same scaling and ownership rules as StatusBarTopBitmap.
    ''' </summary>
    Public Property StatusBarHighlightBottomBitmap() As Bitmap
        Get
            Return Me._bottomBMPHLBottom
        End Get
        Set(ByVal value As Bitmap)
            Try
                If (Me._bottomBMPHLBottom IsNot Nothing) Then
                    CType(Me._bottomBMPHLBottom, Image).Dispose()
                End If
            Catch : End Try
            If value IsNot Nothing Then
                If Me._dpiFactor <> 1 Then
                    Me._bottomBMPHLBottom = New Bitmap(CType(CType(value, Image).Width * Me._dpiFactor, Integer), CType(CType(value, Image).Height * Me._dpiFactor, Integer))
                    Using oG As Graphics = Graphics.FromImage(Me._bottomBMPHLBottom)
                        oG.DrawImage(value, New Rectangle(0, 0, CType(Me._bottomBMPHLBottom, Image).Width, CType(Me._bottomBMPHLBottom, Image).Height), New Rectangle(0, 0, CType(value, Image).Width, CType(value, Image).Height), GraphicsUnit.Pixel)
                    End Using
                Else
                    Me._bottomBMPHLBottom = value
                End If
            Else
                Me._bottomBMPHLBottom = Nothing
            End If
            InvalidateSmart()
        End Set
    End Property

    ''' <summary>
    ''' Clamped to 0..1, so 1.3 becomes 1 and -0.2 becomes 0.
    ''' </summary>
    Public Property LongPressPercentage() As Single
        Get
            Return Me._longPressPercentage
        End Get
        Set(ByVal value As Single)
            If value > 1 Then
                value = 1
            ElseIf value < 0 Then
                value = 0
            End If
            Me._longPressPercentage = value
            InvalidateSmart()
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string when no time is positive and there is no status text. _statusMsg
    ''' must have been assigned before this runs.
    ''' </summary>
    Private Function GetTimerString() As String
        If Me._trackTime.TotalSeconds <= 0 AndAlso Me._trackTimeAlt.TotalSeconds <= 0 AndAlso Me._trackLength.TotalSeconds <= 0 _
            AndAlso Me._statusMsg.Length = 0 Then Return ""
        Dim str As String
        'alternate time
        If Me._trackTimeAlt.TotalSeconds >= 0 Then
            If Me._trackTimeAlt.Days > 0 Then
                str = String.Format("{0:00}:{1:00}:{2:00}:{3:00} / ", Me._trackTimeAlt.Days, Me._trackTimeAlt.Hours, Me._trackTimeAlt.Minutes, Me._trackTimeAlt.Seconds)
            ElseIf Me._trackTimeAlt.Hours > 0 Then
                str = String.Format("{0:00}:{1:00}:{2:00} / ", Me._trackTimeAlt.Hours, Me._trackTimeAlt.Minutes, Me._trackTimeAlt.Seconds)
            Else
                str = String.Format("{0:00}:{1:00} / ", Me._trackTimeAlt.Minutes, Me._trackTimeAlt.Seconds)
            End If
        Else
            str = ""
        End If
        'main time, total time, negative time
        If Me._trackLength.TotalSeconds > 0 AndAlso Me._trackTimeNeg.TotalSeconds >= 0 Then
            If Me._trackLength.Days > 0 Then
                str &= String.Format("{0:00}:{1:00}:{2:00}:{3:00} (-{4:00}:{5:00}:{6:00}:{7:00})", Me._trackTime.Days, Me._trackTime.Hours, Me._trackTime.Minutes, Me._trackTime.Seconds, Me._trackTimeNeg.Days, Me._trackTimeNeg.Hours, Me._trackTimeNeg.Minutes, Me._trackTimeNeg.Seconds)
            ElseIf Me._trackLength.Hours > 0 Then
                str &= String.Format("{0:00}:{1:00}:{2:00} (-{3:00}:{4:00}:{5:00})", Me._trackTime.Hours, Me._trackTime.Minutes, Me._trackTime.Seconds, Me._trackTimeNeg.Hours, Me._trackTimeNeg.Minutes, Me._trackTimeNeg.Seconds)
            Else
                str &= String.Format("{0:00}:{1:00} (-{2:00}:{3:00})", Me._trackTime.Minutes, Me._trackTime.Seconds, Me._trackTimeNeg.Minutes, Me._trackTimeNeg.Seconds)
            End If
            'main time only
        ElseIf Me._trackTime.Days > 0 Then
            str &= String.Format("{0:00}:{1:00}:{2:00}:{3:00}", Me._trackTime.Days, Me._trackTime.Hours, Me._trackTime.Minutes, Me._trackTime.Seconds)
        ElseIf Me._trackTime.Hours > 0 Then
            str &= String.Format("{0:00}:{1:00}:{2:00}", Me._trackTime.Hours, Me._trackTime.Minutes, Me._trackTime.Seconds)
        Else
            str &= String.Format("{0:00}:{1:00}", Me._trackTime.Minutes, Me._trackTime.Seconds)
        End If
        Return str
    End Function

    ''' <summary>
    ''' The longer of the two values picks the layout, so 75 s of 3700 s gives "00:01:15" and a list
    ''' of times lines up.
    ''' </summary>
    Public Shared Function GetFormattedTimerString(ByVal seconds As Integer, ByVal totalLengthSeconds As Integer) As String
        Dim tim As New TimeSpan(0, 0, seconds)
        Dim tot As New TimeSpan(0, 0, totalLengthSeconds)
        If tot.Days > 0 OrElse tim.Days > 0 Then
            Return String.Format("{0:00}:{1:00}:{2:00}:{3:00}", tim.Days, tim.Hours, tim.Minutes, tim.Seconds)
        ElseIf tot.Hours > 0 OrElse tim.Hours > 0 Then
            Return String.Format("{0:00}:{1:00}:{2:00}", tim.Hours, tim.Minutes, tim.Seconds)
        Else
            Return String.Format("{0:00}:{1:00}", tim.Minutes, tim.Seconds)
        End If

    End Function

    ''' <summary>
    ''' Without the base call nothing clears the control, so painting must cover its whole area.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        'do nothing here, do all of the drawing in the OnPaint method
    End Sub

    ''' <summary>
    ''' A touch stops auto-scroll and records the start point. Small mode uses X only, and the large
    ''' display uses Y only when it scrolls.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        If Me._smallMode Then
            Me.TimerScroll.Enabled = False
            Me._lastMousePosX = e.X
        ElseIf Me._largeDisplayHeight > 0 Then
            Me.TimerScroll.Enabled = False
            Me._lastMousePosY = e.Y
        End If
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' The offset moves by the change since the last event, so the text follows the finger. The
        ' horizontal offset is not clamped.
        If Me._smallMode Then
            Me._smallModeOffset += e.X - Me._lastMousePosX
            Me._lastMousePosX = e.X
            InvalidateSmart()
        ElseIf Me._largeDisplayHeight > 0 Then
            Me._largeDisplayOffset += e.Y - Me._lastMousePosY
            Me._lastMousePosY = e.Y
            Me.DoVerticalScrollBoundsCheck()
            InvalidateSmart()
        End If
        MyBase.OnMouseMove(e)
    End Sub

    ''' <summary>
    ''' Applies the final movement and then restarts the 5 s wait without jumping back to the start.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        If Me._smallMode Then
            Me._smallModeOffset += e.X - Me._lastMousePosX
            Me._lastMousePosX = e.X
            ResetScrollTimer(False)
            InvalidateSmart()
        ElseIf Me._largeDisplayHeight > 0 Then
            Me._largeDisplayOffset += e.Y - Me._lastMousePosY
            Me._lastMousePosY = e.Y
            Me.DoVerticalScrollBoundsCheck()
            ResetScrollTimer(False)
            InvalidateSmart()
        End If
        MyBase.OnMouseUp(e)
    End Sub

    ''' <summary>
    ''' Toggling goes through SmallMode, so the height changes and scrolling restarts.
    ''' </summary>
    Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)
        Me.SmallMode = Not Me._smallMode
        MyBase.OnDoubleClick(e)
    End Sub

    ''' <summary>
    ''' Starts from the point size that 72 points per inch gives at the design DPI, for example 20
    ''' px at 96 gives 15 pt. It then lowers the size by 0.5 until "Pp", which has a cap and a
    ''' descender, fits within the pixel height.
    ''' </summary>
    Private Function PixelsToPoints(ByVal pixels As Integer) As Single
        Dim tryfont As Single = CType(Math.Floor(72.0 * pixels / Me.AutoScaleDimensions.Height), Single)
        Dim bmp As New Bitmap(pixels * 10, pixels * 2)
        Dim r As New Rectangle(0, 0, CType(bmp, Image).Width, CType(bmp, Image).Height)
        Dim g As Graphics = Graphics.FromImage(bmp)
        Dim keepgoing As Boolean = True
        Dim fnt As Font
        Do
            fnt = New Font(Me.Font.Name, tryfont, FontStyle.Regular)
            If ExtendedGraphicsMethods.MeasureString(g, "Pp", r, fnt, False).Height > pixels Then
                tryfont -= 0.5F
            Else
                keepgoing = False
            End If
            fnt.Dispose()
        Loop While keepgoing OrElse tryfont <= 1.0
        g.Dispose()
        CType(bmp, Image).Dispose()
        Return tryfont
    End Function

    ''' <summary>
    ''' Paint requests are batched: many property changes within one 10 ms tick of TimerInvalidate
    ''' end in a single Invalidate.
    ''' </summary>
    Public Sub InvalidateSmart()
        Me.TimerInvalidate.Enabled = True
    End Sub

    Private Sub TimerInvalidate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerInvalidate.Tick
        'this time is for events and user input that modify multiple properties at once,
        'and so would have called invalidate more than once
        Me.TimerInvalidate.Enabled = False
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Small mode scrolls sideways with no bound here. Otherwise the text bounces between the
    ''' vertical bounds, pausing 5 s at each edge and stepping every 20 ms in between.
    ''' </summary>
    Private Sub TimerScroll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerScroll.Tick
        If Me._smallMode Then
            ' Only the first tick after ResetScrollTimer waits 5 s. Later ticks run every 15 ms.
            Me.TimerScroll.Interval = 15
            ' The offsets are Integer, so the step is rounded: 2 * 1.5 gives 3 pixels.
            Me._smallModeOffset -= 2 * Me._dpiFactor
        Else
            If Me._largeDisplayScrollDirectionDown Then
                Me._largeDisplayOffset -= 2 * Me._dpiFactor
            Else
                Me._largeDisplayOffset += 2 * Me._dpiFactor
            End If
            If Me.DoVerticalScrollBoundsCheck Then
                Me.TimerScroll.Interval = 5000
            Else
                Me.TimerScroll.Interval = 20
            End If
        End If
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Clamps the vertical offset to the range from _topheight - _largeDisplayHeight up to 0, for
    ''' example -60..0 when _topheight is 100 and _largeDisplayHeight is 160.
    ''' </summary>
    Private Function DoVerticalScrollBoundsCheck() As Boolean
        ' At the lower bound the direction flips so auto-scroll moves back up. At 0 it flips to
        ' scroll down. True means an edge was hit.
        If Me._largeDisplayOffset < Me._topheight - Me._largeDisplayHeight Then
            Me._largeDisplayOffset = Me._topheight - Me._largeDisplayHeight
            Me._largeDisplayScrollDirectionDown = False
            Return True
        ElseIf Me._largeDisplayOffset > 0 Then
            Me._largeDisplayOffset = 0
            Me._largeDisplayScrollDirectionDown = True
            Return True
        Else
            Return False
        End If
    End Function
End Class
