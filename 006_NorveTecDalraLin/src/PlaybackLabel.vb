''' <summary>
''' Shows playback information as text above a status bar. The bar holds a status message and times.
''' Setters store text, times, colors and bitmaps and call InvalidateSmart, which only arms
''' TimerInvalidate, so a burst of changes leads to one repaint. OnPaint draws everything into a
''' back buffer reused while the size stays the same, then copies it to the screen in one draw.
''' Fonts and line heights are built in OnPaint only after SetDefaultControlHeight has chosen the
''' sizes and raised _resetme, so that call comes before the control is shown. TimerScroll and mouse
''' drags move the scroll offsets, and DoVerticalScrollBoundsCheck keeps the vertical one in range
''' and turns its direction.
''' </summary>
Public Class PlaybackLabel
    ''' <summary>
    ''' Stretched over the text area only; its setter disposes the previous bitmap, so the control
    ''' owns what it is given.
    ''' </summary>
    Private _backgroundBmp As Bitmap
    ''' <summary>
    ''' Chooses the one-line layout that scrolls sideways or the wrapped large layout; the SmallMode
    ''' setter also switches the height.
    ''' </summary>
    Private _smallMode As Boolean
    ''' <summary>
    ''' Scale of all pixel sizes relative to 192, taken once in the constructor.
    ''' </summary>
    Private _dpiFactor As Single
    ''' <summary>
    ''' Horizontal shift of the small-mode line in pixels; OnPaint folds it into the range from
    ''' minus one period up to 0.
    ''' </summary>
    Private _smallModeOffset As Integer
    ''' <summary>
    ''' Pointer position at the previous mouse event, so each event adds only the change since then.
    ''' </summary>
    Private _lastMousePosX As Integer
    Private _lastMousePosY As Integer
    ''' <summary>
    ''' Height restored when small mode is left, captured from Height by SetDefaultControlHeight.
    ''' </summary>
    Private _controlHeight As Integer
    ''' <summary>
    ''' Height of the text area, i.e. the buffer height minus the status bar; recomputed on each
    ''' paint and used as the vertical scroll bound.
    ''' </summary>
    Private _topheight As Integer
    ''' <summary>
    ''' The status bar bitmaps are stored already resized by _dpiFactor; the highlight pair is drawn
    ''' over the plain pair during a long press.
    ''' </summary>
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
    ''' <summary>
    ''' Set by whichever overlay property was assigned last, and picks the overlay font and brush.
    ''' </summary>
    Private _isOverlayHuge As Boolean
    ''' <summary>
    ''' Height of the wrapped text block while it is taller than the text area, otherwise 0; a
    ''' nonzero value enables vertical scrolling and dragging.
    ''' </summary>
    Private _largeDisplayHeight As Integer
    ''' <summary>
    ''' Top of the text block relative to the text area, kept between _topheight -
    ''' _largeDisplayHeight and 0 by DoVerticalScrollBoundsCheck.
    ''' </summary>
    Private _largeDisplayOffset As Integer
    ''' <summary>
    ''' True makes scroll ticks lower the offset, False raises it; only DoVerticalScrollBoundsCheck
    ''' changes it, at either end.
    ''' </summary>
    Private _largeDisplayScrollDirectionDown As Boolean
    ''' <summary>
    ''' Share of the status bar width covered by the long-press highlight, from 0 to 1.
    ''' </summary>
    Private _longPressPercentage As Single

    Private _bufwidth As Integer
    Private _bufheight As Integer
    Private _buffer As Bitmap
    Private _bufrect As Rectangle
    Private _brbg As SolidBrush
    Private _strformat As StringFormat
    ''' <summary>
    ''' Line heights of the regular, small and bar fonts, measured when the fonts are built; the bar
    ''' height includes padding.
    ''' </summary>
    Private _lgheight As Integer
    Private _smheight As Integer
    Private _blheight As Integer
    ''' <summary>
    ''' Last _largeDisplayHeight seen by OnPaint, so the scroll wait restarts only when the overflow
    ''' changes.
    ''' </summary>
    Private _previouslargedisplayheight As Integer

    ''' <summary>
    ''' All five fonts are disposed and rebuilt together in OnPaint whenever _resetme is set.
    ''' </summary>
    Private _hFnt As Font
    Private _bFnt As Font
    Private _nFnt As Font
    Private _sFnt As Font
    Private _tFnt As Font
    Private _artist As String = String.Empty
    Private _title As String = String.Empty
    Private _overlay As String = String.Empty
    Private _isReady As Boolean
    Private _showMemorizeIcon As Boolean
    Private _trackTime As TimeSpan
    Private _trackTimeAlt As TimeSpan
    ''' <summary>
    ''' Remaining time, length minus position; both the TrackTime and TrackLength setters refresh
    ''' it.
    ''' </summary>
    Private _trackTimeNeg As TimeSpan
    Private _trackLength As TimeSpan
    Private _statusMsg As String = String.Empty
    ''' <summary>
    ''' Raised by SetDefaultControlHeight and cleared by OnPaint after the fonts and line heights
    ''' are rebuilt.
    ''' </summary>
    Private _resetme As Boolean

    Private _hugeFontSize As Single
    Private _largeFontSize As Single
    Private _smallFontSize As Single
    Private _barFontSize As Single
    Private _smallHeight As Integer

    Public Sub New()
        InitializeComponent()
        ' Read after InitializeComponent, which leaves the current DPI here: 192 gives 1 and 96
        ' gives 0.5.
        Me._dpiFactor = Me.AutoScaleDimensions.Height / 192.0F
        ' One-line texts are clipped at their box instead of wrapping.
        Me._strformat = New StringFormat(StringFormatFlags.NoWrap)
        ' Every brush starts from the designer colors until the skin sets its own.
        Me._brbg = New SolidBrush(Me.BackColor)
        Me._brFg = New SolidBrush(Me.ForeColor)
        Me._brFgOverlay = New SolidBrush(Me.ForeColor)
        Me._brFgHugeOverlay = New SolidBrush(Me.ForeColor)
        Me._bottomFGColorBrush = New SolidBrush(Me.ForeColor)
        Me._brLongIndicator = New SolidBrush(Me.ForeColor)
        ' No alternate time is shown until one is set.
        Me._trackTimeAlt = New TimeSpan(0, 0, -1)
    End Sub

    ''' <summary>
    ''' Each color setter replaces its brush instead of changing it and disposes the old one; the
    ''' Nothing check covers a set made by InitializeComponent before the constructor creates the
    ''' brushes.
    ''' </summary>
    Public Overrides Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As Color)
            MyBase.ForeColor = value
            If Me._brFg IsNot Nothing Then Me._brFg.Dispose()
            Me._brFg = New SolidBrush(value)
            InvalidateSmart()
        End Set
    End Property
    Public Property OverlayForeColor() As Color
        Get
            Return Me._brFgOverlay.Color
        End Get
        Set(ByVal value As Color)
            If Me._brFgOverlay IsNot Nothing Then Me._brFgOverlay.Dispose()
            Me._brFgOverlay = New SolidBrush(value)
            InvalidateSmart()
        End Set
    End Property
    Public Property HugeOverlayForeColor() As Color
        Get
            Return Me._brFgHugeOverlay.Color
        End Get
        Set(ByVal value As Color)
            If Me._brFgHugeOverlay IsNot Nothing Then Me._brFgHugeOverlay.Dispose()
            Me._brFgHugeOverlay = New SolidBrush(value)
            InvalidateSmart()
        End Set
    End Property
    Public Property BottomStatusStripForeColor() As Color
        Get
            Return CType(Me._bottomFGColorBrush, SolidBrush).Color
        End Get
        Set(ByVal value As Color)
            If Me._bottomFGColorBrush IsNot Nothing Then Me._bottomFGColorBrush.Dispose()
            Me._bottomFGColorBrush = New SolidBrush(value)
            InvalidateSmart()
        End Set
    End Property
    Public Property LongPressIndicatorColor() As Color
        Get
            Return Me._brLongIndicator.Color
        End Get
        Set(ByVal value As Color)
            If Me._brLongIndicator IsNot Nothing Then Me._brLongIndicator.Dispose()
            Me._brLongIndicator = New SolidBrush(value)
            InvalidateSmart()
        End Set
    End Property
    ''' <summary>
    ''' No InvalidateSmart call here; the new brush fills the buffer on the next paint.
    ''' </summary>
    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.BackColor = value
            If Me._brbg IsNot Nothing Then Me._brbg.Dispose()
            Me._brbg = New SolidBrush(value)
        End Set
    End Property

    ''' <summary>
    ''' The sign of newSize picks a preset: positive is huge, negative is small, zero is medium.
    ''' Only the small-mode height is scaled, e.g. medium at 96 DPI gives 76 * 0.5 = 38 pixels.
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
        ' The current height becomes the full-mode height, so this is called while the control is
        ' in full mode; in small mode the small height would be stored.
        Me._controlHeight = Me.Height
        Me._resetme = True
        ' Re-assigning the current mode applies the new height and restarts the scroll wait.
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
            ' Text setters trim, move scrolling back to the start and repaint; Trim is called on
            ' the value, so it must not be Nothing.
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
            ' An overlay that is empty after trimming returns the display to artist and title.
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
    Public Property SmallMode() As Boolean
        Get
            Return Me._smallMode
        End Get
        Set(ByVal value As Boolean)
            ' The height switch resizes the control, and OnPaint then rebuilds the buffer at the
            ' new size.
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

    Public Property TrackTime() As Integer
        Get
            Return CType(Me._trackTime.TotalSeconds, Integer)
        End Get
        Set(ByVal value As Integer)
            ' Remaining time is recomputed against the stored length, so TrackTime and TrackLength
            ' can be set in either order; e.g. length 200 and time 50 give 150.
            Me._trackTime = New TimeSpan(0, 0, value)
            Me._trackTimeNeg = Me._trackLength - Me._trackTime
            InvalidateSmart()
        End Set
    End Property
    ''' <summary>
    ''' A negative value hides the alternate time.
    ''' </summary>
    Public Property TrackTimeAlternate() As Integer
        Get
            Return CType(Me._trackTimeAlt.TotalSeconds, Integer)
        End Get
        Set(ByVal value As Integer)
            ' Any negative value, such as the -1 the constructor sets, leaves the alternate part
            ' out of GetTimerString.
            Me._trackTimeAlt = New TimeSpan(0, 0, value)
            InvalidateSmart()
        End Set
    End Property
    Public Property TrackLength() As Integer
        Get
            Return CType(Me._trackLength.TotalSeconds, Integer)
        End Get
        Set(ByVal value As Integer)
            Me._trackLength = New TimeSpan(0, 0, value)
            Me._trackTimeNeg = Me._trackLength - Me._trackTime
            InvalidateSmart()
        End Set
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
    ''' Height 0 makes OnPaint return at once; mode and _controlHeight are untouched, so
    ''' re-assigning SmallMode brings a height back.
    ''' </summary>
    Public Sub CollapseControl()
        Me.Height = 0
    End Sub

    ''' <summary>
    ''' Stops scrolling and, with resetOffset, returns both offsets to the start. Mouse-up passes
    ''' False to keep the dragged position.
    ''' </summary>
    Private Sub ResetScrollTimer(Optional ByVal resetOffset As Boolean = True)
        Me.TimerScroll.Enabled = False
        If resetOffset Then
            Me._smallModeOffset = 0
            Me._largeDisplayOffset = 0
        End If
        ' Armed only when something can scroll; in small mode it is armed even for a line that
        ' fits, and OnPaint turns it off again. The tick handler shortens the interval after the
        ' first wait.
        If Me._smallMode OrElse Me._largeDisplayHeight > 0 Then
            'by default, wait 5 seconds before scrolling
            Me.TimerScroll.Interval = 5000
            Me.TimerScroll.Enabled = True
        End If
    End Sub


    Public Property BackgroundBitmap() As Bitmap
        Get
            Return Me._backgroundBmp
        End Get
        Set(ByVal value As Bitmap)
            ' The previous bitmap is disposed before the new one is stored, and errors from
            ' disposing are ignored.
            Try
                If (Me._backgroundBmp IsNot Nothing) Then
                    Me._backgroundBmp.Dispose()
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
                    Me._memorizedIcon.Dispose()
                End If
            Catch : End Try
            Me._memorizedIcon = value
            InvalidateSmart()
        End Set
    End Property

    Public Property StatusBarTopBitmap() As Bitmap
        Get
            Return Me._bottomBMPTop
        End Get
        Set(ByVal value As Bitmap)
            Try
                If (Me._bottomBMPTop IsNot Nothing) Then
                    Me._bottomBMPTop.Dispose()
                End If
            Catch : End Try
            If value IsNot Nothing Then
                ' At any scale but 1 a resized copy is stored, e.g. 40 x 20 at 96 DPI becomes 20 x
                ' 10; at scale 1 the given bitmap itself is kept. The next three setters work the
                ' same way.
                If Me._dpiFactor <> 1 Then
                    Me._bottomBMPTop = New Bitmap(CType(value.Width * Me._dpiFactor, Integer), CType(value.Height * Me._dpiFactor, Integer))
                    Using oG As Graphics = Graphics.FromImage(Me._bottomBMPTop)

                        oG.DrawImage(value, New Rectangle(0, 0, Me._bottomBMPTop.Width, Me._bottomBMPTop.Height), New Rectangle(0, 0, value.Width, value.Height), GraphicsUnit.Pixel)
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
    Public Property StatusBarBottomBitmap() As Bitmap
        Get
            Return Me._bottomBMPBottom
        End Get
        Set(ByVal value As Bitmap)
            Try
                If (Me._bottomBMPBottom IsNot Nothing) Then
                    Me._bottomBMPBottom.Dispose()
                End If
            Catch : End Try
            If value IsNot Nothing Then
                If Me._dpiFactor <> 1 Then
                    Me._bottomBMPBottom = New Bitmap(CType(value.Width * Me._dpiFactor, Integer), CType(value.Height * Me._dpiFactor, Integer))
                    Using oG As Graphics = Graphics.FromImage(Me._bottomBMPBottom)
                        oG.DrawImage(value, New Rectangle(0, 0, Me._bottomBMPBottom.Width, Me._bottomBMPBottom.Height), New Rectangle(0, 0, value.Width, value.Height), GraphicsUnit.Pixel)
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


    Public Property StatusBarHighlightTopBitmap() As Bitmap
        Get
            Return Me._bottomBMPHLTop
        End Get
        Set(ByVal value As Bitmap)
            Try
                If (Me._bottomBMPHLTop IsNot Nothing) Then
                    Me._bottomBMPHLTop.Dispose()
                End If
            Catch : End Try
            If value IsNot Nothing Then
                If Me._dpiFactor <> 1 Then
                    Me._bottomBMPHLTop = New Bitmap(CType(value.Width * Me._dpiFactor, Integer), CType(value.Height * Me._dpiFactor, Integer))
                    Using oG As Graphics = Graphics.FromImage(Me._bottomBMPHLTop)
                        oG.DrawImage(value, New Rectangle(0, 0, Me._bottomBMPHLTop.Width, Me._bottomBMPHLTop.Height), New Rectangle(0, 0, value.Width, value.Height), GraphicsUnit.Pixel)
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


    Public Property StatusBarHighlightBottomBitmap() As Bitmap
        Get
            Return Me._bottomBMPHLBottom
        End Get
        Set(ByVal value As Bitmap)
            Try
                If (Me._bottomBMPHLBottom IsNot Nothing) Then
                    Me._bottomBMPHLBottom.Dispose()
                End If
            Catch : End Try
            If value IsNot Nothing Then
                If Me._dpiFactor <> 1 Then
                    Me._bottomBMPHLBottom = New Bitmap(CType(value.Width * Me._dpiFactor, Integer), CType(value.Height * Me._dpiFactor, Integer))
                    Using oG As Graphics = Graphics.FromImage(Me._bottomBMPHLBottom)
                        oG.DrawImage(value, New Rectangle(0, 0, Me._bottomBMPHLBottom.Width, Me._bottomBMPHLBottom.Height), New Rectangle(0, 0, value.Width, value.Height), GraphicsUnit.Pixel)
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

    Public Property LongPressPercentage() As Single
        Get
            Return Me._longPressPercentage
        End Get
        Set(ByVal value As Single)
            ' Out-of-range values are clamped, e.g. 1.3 is stored as 1; at 0 no highlight is
            ' drawn.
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
    ''' Builds the time text for the bar: an optional alternate time, then the elapsed time, with
    ''' the remaining time in parentheses when a length is known. E.g. length 3725 and time 65 give
    ''' "00:01:05 (-01:01:00)".
    ''' </summary>
    Private Function GetTimerString() As String
        ' The alternate time starts at -1, so with no times and no message the bar shows no time
        ' text.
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
    ''' Formats a position in the units of the larger of the two values, so it can match the format
    ''' of the total; e.g. 65 with total 3725 gives "00:01:05", and 65 with total 0 gives "01:05".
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
    ''' OnPaint covers every pixel by copying the full buffer, so erasing first would only add a
    ''' flash.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        'do nothing here, do all of the drawing in the OnPaint method
    End Sub

    ''' <summary>
    ''' Draws into a back buffer: the background bitmap over the text area, the texts, and the
    ''' status bar along the bottom with the status message on the left and the times on the
    ''' right. The large display shows the overlay text, or else the artist over the title, and
    ''' scrolls vertically when they are taller than the text area. Small mode shows one line that
    ''' scrolls sideways when it is wider than the control.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' A zero-sized Bitmap cannot be created, and a collapsed control has nothing to show.
        If Me.Width <= 0 OrElse Me.Height <= 0 Then Return
        ' The buffer is rebuilt only when the size changes, and the old one is disposed first.
        If Me._buffer Is Nothing OrElse Me._bufwidth <> Me.Width OrElse Me._bufheight <> Me.Height Then
            If Me._buffer IsNot Nothing Then Me._buffer.Dispose()
            Me._bufwidth = Me.Width
            Me._bufheight = Me.Height
            Me._buffer = New Bitmap(Me._bufwidth, Me._bufheight)
            Me._bufrect = New Rectangle(0, 0, Me._bufwidth, Me._bufheight)
        End If
        Dim g As Graphics = Graphics.FromImage(Me._buffer)

        If Me._resetme Then
            ' SetDefaultControlHeight chose new sizes: the fonts and line heights follow them.
            For Each f As Font In New Font() {Me._hFnt, Me._bFnt, Me._nFnt, Me._sFnt, Me._tFnt}
                If f IsNot Nothing Then f.Dispose()
            Next
            Me._hFnt = New Font(Me.Font.Name, Me._hugeFontSize, FontStyle.Bold)
            Me._tFnt = New Font(Me.Font.Name, Me._largeFontSize, FontStyle.Bold)
            Me._nFnt = New Font(Me.Font.Name, Me._largeFontSize, FontStyle.Regular)
            Me._sFnt = New Font(Me.Font.Name, Me._smallFontSize, FontStyle.Regular)
            Me._bFnt = New Font(Me.Font.Name, Me._barFontSize, FontStyle.Regular)
            ' "Pp" is measured because it has both a capital and a descender; the bar height adds
            ' 4 scaled pixels of padding, e.g. 2 at 96 DPI.
            Me._lgheight = CType(Math.Ceiling(g.MeasureString("Pp", Me._nFnt).Height), Integer)
            Me._smheight = CType(Math.Ceiling(g.MeasureString("Pp", Me._sFnt).Height), Integer)
            Me._blheight = CType(Math.Ceiling(g.MeasureString("Pp", Me._bFnt).Height + 4 * Me._dpiFactor), Integer)
            Me._resetme = False
        End If

        ' The margin is 4 scaled pixels, e.g. 2 at 96 DPI.
        Dim margin As Integer = CType(4 * Me._dpiFactor, Integer)
        Me._topheight = Me._bufheight - Me._blheight
        Dim topRect As New Rectangle(0, 0, Me._bufwidth, Me._topheight)
        g.FillRectangle(Me._brbg, Me._bufrect)
        If Me._backgroundBmp IsNot Nothing Then
            g.DrawImage(Me._backgroundBmp, topRect, New Rectangle(0, 0, Me._backgroundBmp.Width, Me._backgroundBmp.Height), GraphicsUnit.Pixel)
        End If

        ' The overlay text takes the place of the track texts while it is set.
        Dim hasOverlay As Boolean = Me._overlay.Length > 0
        ' Huge overlays get the bold huge font and their own brush; plain overlays use the artist
        ' font and the overlay brush.
        Dim overlayFont As Font = IIf(Me._isOverlayHuge, Me._hFnt, Me._nFnt)
        Dim overlayBrush As Brush = IIf(Me._isOverlayHuge, Me._brFgHugeOverlay, Me._brFgOverlay)
        ' The clip keeps text that scrolls or overflows from drawing over the status bar.
        g.SetClip(topRect)
        If Me._smallMode Then
            Dim line As String
            If hasOverlay Then
                line = Me._overlay
            ElseIf Me._artist.Length > 0 AndAlso Me._title.Length > 0 Then
                line = Me._artist & " - " & Me._title
            Else
                line = Me._artist & Me._title
            End If
            Dim lineBrush As Brush = IIf(hasOverlay, overlayBrush, Me._brFg)
            Dim lineWidth As Integer = CType(Math.Ceiling(g.MeasureString(line, Me._sFnt).Width), Integer)
            ' Vertical centring, e.g. a text area of 60 and a line of 20 put the line at 20.
            Dim lineTop As Integer = (Me._topheight - Me._smheight) \ 2
            If lineWidth <= Me._bufwidth - 2 * margin Then
                ' A line that fits is centred and needs no scrolling.
                Me.TimerScroll.Enabled = False
                g.DrawString(line, Me._sFnt, lineBrush, (Me._bufwidth - lineWidth) \ 2, lineTop)
            Else
                ' The line runs as a loop: a copy follows one gap behind, and the offset wraps
                ' within one period, whichever way it was moved.
                Dim period As Integer = lineWidth + CType(30 * Me._dpiFactor, Integer)
                ' VB's Mod keeps the sign of the left operand, so e.g. with period 300 an offset
                ' of 350 becomes 50 and then -250, while -320 becomes -20.
                Me._smallModeOffset = Me._smallModeOffset Mod period
                If Me._smallModeOffset > 0 Then Me._smallModeOffset -= period
                ' With the offset in (-period, 0], the first copy runs off the left and the
                ' second, one period later, fills in behind its gap.
                g.DrawString(line, Me._sFnt, lineBrush, margin + Me._smallModeOffset, lineTop, Me._strformat)
                g.DrawString(line, Me._sFnt, lineBrush, margin + Me._smallModeOffset + period, lineTop, Me._strformat)
            End If
        Else
            Dim iconWidth As Integer = 0
            ' The icon width is scaled and includes one margin of gap before the text.
            If Me._showMemorizeIcon AndAlso Me._memorizedIcon IsNot Nothing Then iconWidth = CType(Me._memorizedIcon.Width * Me._dpiFactor, Integer) + margin
            ' Texts wrap within the width left between the margins, kept clear of the icon on
            ' both sides so they stay centred.
            Dim textWidth As Integer = Me._bufwidth - 2 * (margin + iconWidth)
            ' Keeps the measuring and drawing width positive even in a very narrow control.
            If textWidth < 1 Then textWidth = 1
            Dim texts As New List(Of String)
            Dim fonts As New List(Of Font)
            Dim brushes As New List(Of Brush)
            If hasOverlay Then
                texts.Add(Me._overlay) : fonts.Add(overlayFont) : brushes.Add(overlayBrush)
            Else
                If Me._artist.Length > 0 Then texts.Add(Me._artist) : fonts.Add(Me._nFnt) : brushes.Add(Me._brFg)
                If Me._title.Length > 0 Then texts.Add(Me._title) : fonts.Add(Me._tFnt) : brushes.Add(Me._brFg)
            End If
            Dim heights As New List(Of Integer)
            Dim blockHeight As Integer = 0
            For i As Integer = 0 To texts.Count - 1
                ' Each text is measured wrapped at textWidth and rounded up; the heights add up to
                ' the block height used for centring or scrolling.
                heights.Add(CType(Math.Ceiling(g.MeasureString(texts(i), fonts(i), textWidth).Height), Integer))
                blockHeight += heights(i)
            Next
            ' _largeDisplayHeight stays 0 while the block fits, which keeps the scroll timer and
            ' dragging off. A change of it restarts the scroll wait.
            Dim blockTop As Integer
            ' An overflowing block is placed at the scroll offset, clamped first because the text
            ' or size may have changed.
            If blockHeight > Me._topheight Then
                Me._largeDisplayHeight = blockHeight
                Me.DoVerticalScrollBoundsCheck()
                blockTop = Me._largeDisplayOffset
            Else
                Me._largeDisplayHeight = 0
                blockTop = (Me._topheight - blockHeight) \ 2
            End If
            ' Restarting only on a change matters: ResetScrollTimer also zeroes the offsets, so
            ' calling it on every paint would keep the scroll from ever starting.
            If Me._largeDisplayHeight <> Me._previouslargedisplayheight Then
                Me._previouslargedisplayheight = Me._largeDisplayHeight
                ResetScrollTimer()
            End If
            Using centred As New StringFormat()
                centred.Alignment = StringAlignment.Center
                For i As Integer = 0 To texts.Count - 1
                    ' Each text gets its own box of its measured height, centred across the width
                    ' between the icon gaps.
                    g.DrawString(texts(i), fonts(i), brushes(i), New RectangleF(margin + iconWidth, blockTop, textWidth, heights(i)), centred)
                    blockTop += heights(i)
                Next
            End Using
            If iconWidth > 0 Then
                ' The icon sits one margin from the top and one margin from the right edge, its
                ' width and height scaled.
                g.DrawImage(Me._memorizedIcon, New Rectangle(Me._bufwidth - iconWidth, margin, iconWidth - margin, CType(Me._memorizedIcon.Height * Me._dpiFactor, Integer)), New Rectangle(0, 0, Me._memorizedIcon.Width, Me._memorizedIcon.Height), GraphicsUnit.Pixel)
            End If
        End If
        ' The clip is cleared so the status bar below the text area can be drawn.
        g.ResetClip()

        ' Status bar: the top bitmap fills its upper half and the bottom bitmap its lower half. A
        ' long press fills the bar from the left with the highlight bitmaps, edged by the
        ' indicator color.
        Dim barTop As Integer = Me._topheight
        ' An odd bar height gives the extra pixel to the bottom half, e.g. 21 splits into 10 and
        ' 11.
        Dim halfBar As Integer = Me._blheight \ 2
        Me.DrawBarPart(g, Me._bottomBMPTop, New Rectangle(0, barTop, Me._bufwidth, halfBar))
        Me.DrawBarPart(g, Me._bottomBMPBottom, New Rectangle(0, barTop + halfBar, Me._bufwidth, Me._blheight - halfBar))
        If Me._longPressPercentage > 0 Then
            ' E.g. a width of 200 and a percentage of 0.25 highlight 50 pixels from the left.
            Dim pressWidth As Integer = CType(Me._bufwidth * Me._longPressPercentage, Integer)
            Me.DrawBarPart(g, Me._bottomBMPHLTop, New Rectangle(0, barTop, pressWidth, halfBar))
            Me.DrawBarPart(g, Me._bottomBMPHLBottom, New Rectangle(0, barTop + halfBar, pressWidth, Me._blheight - halfBar))
            ' The indicator edge is 2 scaled pixels tall and never less than 1.
            g.FillRectangle(Me._brLongIndicator, 0, barTop, pressWidth, Math.Max(1, CType(2 * Me._dpiFactor, Integer)))
        End If
        Dim timeText As String = GetTimerString()
        ' The times are right-aligned by subtracting their measured width from the right edge less
        ' one margin.
        Dim timeWidth As Integer = CType(Math.Ceiling(g.MeasureString(timeText, Me._bFnt).Width), Integer)
        Dim barTextTop As Integer = barTop + CType(2 * Me._dpiFactor, Integer)
        g.DrawString(timeText, Me._bFnt, Me._bottomFGColorBrush, Me._bufwidth - margin - timeWidth, barTextTop)
        ' The status message is clipped where the times begin.
        g.DrawString(Me._statusMsg, Me._bFnt, Me._bottomFGColorBrush, New RectangleF(margin, barTextTop, Math.Max(1, Me._bufwidth - 3 * margin - timeWidth), Me._blheight), Me._strformat)

        g.Dispose()
        ' The finished frame reaches the screen in one draw.
        e.Graphics.DrawImage(Me._buffer, 0, 0)
    End Sub

    ''' <summary>
    ''' Stretches a whole status bar bitmap over the rectangle; a missing bitmap or an empty
    ''' rectangle draws nothing.
    ''' </summary>
    Private Sub DrawBarPart(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal rect As Rectangle)
        If bmp Is Nothing OrElse rect.Width <= 0 OrElse rect.Height <= 0 Then Return
        g.DrawImage(bmp, rect, New Rectangle(0, 0, bmp.Width, bmp.Height), GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Only a mode that can scroll takes drags; the scroll timer stops so it does not move the text
    ''' during the drag, and the start position is recorded.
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
        If Me._smallMode Then
            ' The offset moves by the pointer change since the last event; OnPaint wraps it into
            ' one period.
            Me._smallModeOffset += e.X - Me._lastMousePosX
            Me._lastMousePosX = e.X
            InvalidateSmart()
        ElseIf Me._largeDisplayHeight > 0 Then
            Me._largeDisplayOffset += e.Y - Me._lastMousePosY
            Me._lastMousePosY = e.Y
            ' The vertical offset is clamped on every move, so the block cannot be dragged past
            ' either end.
            Me.DoVerticalScrollBoundsCheck()
            InvalidateSmart()
        End If
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        If Me._smallMode Then
            Me._smallModeOffset += e.X - Me._lastMousePosX
            Me._lastMousePosX = e.X
            ' Keeps the dragged offset, and automatic scrolling resumes from there after the 5 s
            ' wait.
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

    Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)
        ' A double click toggles between the layouts through the SmallMode setter, which also
        ' resizes.
        Me.SmallMode = Not Me._smallMode
        MyBase.OnDoubleClick(e)
    End Sub

    ''' <summary>
    ''' Steps down in 0.5-point steps from 72 * pixels / DPI, floored and at least 1, until "Pp"
    ''' fits the pixel height; e.g. 40 pixels at 96 DPI start at 30.
    ''' </summary>
    Private Function PixelsToPoints(ByVal pixels As Integer) As Single
        Dim tryfont As Single = Math.Max(CType(Math.Floor(72.0 * pixels / Me.AutoScaleDimensions.Height), Single), 1.0F)
        Dim bmp As New Bitmap(pixels * 10, pixels * 2)
        Dim r As New Rectangle(0, 0, bmp.Width, bmp.Height)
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
        Loop While keepgoing AndAlso tryfont > 1.0
        g.Dispose()
        bmp.Dispose()
        Return tryfont
    End Function

    Public Sub InvalidateSmart()
        ' Enabling a timer that is already running does not restart it, so setters called in a row
        ' lead to one Invalidate at its next tick.
        Me.TimerInvalidate.Enabled = True
    End Sub

    Private Sub TimerInvalidate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerInvalidate.Tick
        'this time is for events and user input that modify multiple properties at once,
        'and so would have called invalidate more than once
        Me.TimerInvalidate.Enabled = False
        Me.Invalidate()
    End Sub

    Private Sub TimerScroll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerScroll.Tick
        ' After the first wait, small mode moves the line left by 2 scaled pixels every 15 ms,
        ' which is 1 pixel at 96 DPI.
        If Me._smallMode Then
            Me.TimerScroll.Interval = 15
            Me._smallModeOffset -= 2 * Me._dpiFactor
        Else
            ' At first the direction is upward at offset 0, so the first tick hits the top bound,
            ' turns the direction down and waits another 5 s.
            If Me._largeDisplayScrollDirectionDown Then
                Me._largeDisplayOffset -= 2 * Me._dpiFactor
            Else
                Me._largeDisplayOffset += 2 * Me._dpiFactor
            End If
            ' Reaching either end pauses 5 s before scrolling back the other way; otherwise steps
            ' come every 20 ms.
            If Me.DoVerticalScrollBoundsCheck Then
                Me.TimerScroll.Interval = 5000
            Else
                Me.TimerScroll.Interval = 20
            End If
        End If
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Clamps the offset between _topheight - _largeDisplayHeight and 0, turns the direction away
    ''' from the end reached, and returns True if it clamped. E.g. a text area of 60 and a block of
    ''' 100 allow -40 to 0, so -45 becomes -40 and later ticks raise it.
    ''' </summary>
    Private Function DoVerticalScrollBoundsCheck() As Boolean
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
