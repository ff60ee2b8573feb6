' An owner-drawn, touch-style list control. Its items report their own height and draw themselves,
' a typed string filters them, and the list scrolls by dragging, by a fling that slows down, or by
' grabbing a scroll bar at the right edge. The mouse handlers set shared state: _top,
' _isMouseDown, _okayToScroll, _lastDownPLI and the fling timing queue. OnPaint and four timers
' read that state. The kinetic timer moves _top and then hands off to the snap timer, which eases
' an out-of-range list back inside its bounds, and the long-click timer turns a held press into a
' long click. Item click rectangles are kept in list coordinates, so every hit test subtracts _top
' from the pointer Y. Repaints go through InvalidateSmart, and OnPaint draws into a cached back
' buffer before copying it to the screen.
Imports System.Runtime.InteropServices

Public Class PrettyList

#Region " Member Declares "

    ''' <summary>
    ''' The unfiltered source set through Items. _items holds the filtered copy that drawing, hit
    ''' tests and navigation use.
    ''' </summary>
    Private _originalItems As IEnumerable(Of iPrettyListItem)
    Private _items As New List(Of iPrettyListItem)
    ''' <summary>
    ''' Filter text. When it is non-empty, SetFilteredItems upper-cases it and passes it to each
    ''' item's default property to decide whether the item is kept.
    ''' </summary>
    Private _filterString As String = String.Empty
    ''' <summary>
    ''' Vertical offset of the list in pixels. At 0 the first item sits at the top, and negative
    ''' values scroll further down. Positive values, or values past the end, occur only while
    ''' dragging or animating. ScrollPosition exposes the negation.
    ''' </summary>
    Private _top As Int32
    ''' <summary>
    ''' Total height of the filtered items, recomputed on every OnPaint. It bounds scrolling and
    ''' decides whether a scroll bar is drawn and can be grabbed.
    ''' </summary>
    Private _listHeight As Int32
    Private _listIsEmpty As String = String.Empty
    ''' <summary>
    ''' Scale applied to every pixel constant in the control, set once in the constructor.
    ''' </summary>
    Private _dpiFactor As Single
    ' Unscaled drag threshold in pixels: a press only turns into a scroll past this distance.
    Private _minPixelsToScroll As Int32 = 10
    ''' <summary>
    ''' Becomes True once the current press counts as a scroll, either a drag past the threshold or
    ''' a grab on the scroll bar. While it is True, release raises no click.
    ''' </summary>
    Private _okayToScroll As Boolean
    ''' <summary>
    ''' True when the press landed on an item and may still become a click on release.
    ''' </summary>
    Private _okayToMouseClick As Boolean
    Private _mouseFirstPos As Point
    Private _mouseLastPos As Point
    Private _isMouseDown As Boolean
    ''' <summary>
    ''' State of the snap-back animation. The stopwatch times a 200 ms ease, _snapPos is _top when
    ''' the ease starts, and _snapUp is True when the list was pulled down past its top (_top &gt;
    ''' 0) rather than past its end.
    ''' </summary>
    Private _snapStopwatch As New Stopwatch
    Private _snapPos As Int32
    Private _snapUp As Boolean
    Private _suggestedColors As ListColors
    Private _scrollBarBackColor As Color
    Private _scrollBarForeColor As Color
    Private _scrollBarHLBackColor As Color
    Private _scrollBarHLForeColor As Color
    Private _brScFg As Brush
    Private _brScBg As Brush
    Private _brScHLFg As Brush
    Private _brScHLBg As Brush
    Private _brScFgDim As Brush
    Private _brScBgDim As Brush
    Private _pNavFG As Pen
    Private _usefixedItemHeight As Boolean
    ''' <summary>
    ''' In fixed-height mode, RefreshItemRectangles stores the tallest item's height here, and
    ''' OnPaint sizes every item with it.
    ''' </summary>
    Private _fixedItemHeight As Object
    ''' <summary>
    ''' Height of the strip at the bottom that the DrawOverlay handler reserves. OnPaint sets it on
    ''' every paint, and code subtracts it from Height wherever it needs the visible list area.
    ''' </summary>
    Private _overlayOffset As Int32
    Private _isScrollBarScrolling As Boolean
    ''' <summary>
    ''' The item that took the current press. The matching mouse-up and click go to it, not to
    ''' whatever is under the pointer on release.
    ''' </summary>
    Private _lastDownPLI As iPrettyListItem
    ''' <summary>
    ''' The item highlighted by the Nav methods. OnPaint draws a frame around it, and
    ''' TimerJumpToItem scrolls it into view.
    ''' </summary>
    Private _navPLI As iPrettyListItem
    ''' <summary>
    ''' True while a long-click handler runs, so mouse moves during that time do not scroll the
    ''' list.
    ''' </summary>
    Private _inContextMenu As Boolean
    Private _kineticMouseLastYPos As Int32
    Private _kineticStopWatch As New Stopwatch
    Private _kineticDirectionIsDown As Boolean
    ''' <summary>
    ''' Milliseconds the finger took to cover each scaled threshold distance in one direction,
    ''' keeping at most three samples. OnMouseUp turns their mean into _kineticRate, the pixels
    ''' added to _top on each kinetic tick, whose sign gives the direction.
    ''' </summary>
    Private _kineticTimeQueue As New Queue(Of Int64)
    Private _kineticRate As Int32

    Event ItemClicked(ByVal sender As Object, ByVal clickedItem As iPrettyListItem, ByVal isLongClick As Boolean)
    ''' <summary>
    ''' canLongClick is ByRef so a handler can hand back permission to arm the long-click timer.
    ''' </summary>
    Event ItemMouseDown(ByVal sender As Object, ByVal clickedItem As iPrettyListItem, ByRef canLongClick As Boolean)
    Event ItemMouseUp(ByVal sender As Object, ByVal clickedItem As iPrettyListItem)
    Event ItemMouseScroll(ByVal sender As Object, ByVal clickedItem As iPrettyListItem)
    Event NewItemsAssignedBegin(ByVal sender As Object)
    Event NewItemsAssignedEnd(ByVal sender As Object)
    Event FilterChanged(ByVal sender As Object, ByVal filter As String)
    ''' <summary>
    ''' The handler draws on a separate bitmap and lowers height to the top of what it drew. The
    ''' part below that line is copied over the list and reserved from scrolling.
    ''' </summary>
    Event DrawOverlay(ByVal sender As Object, ByVal g As Graphics, ByVal width As Int32, ByRef height As Int32)

    Public Structure ListColors
        Public BackgroundColor As Color
        Public BackgroundColorAlternate As Color
        Public BackgroundColorSelected As Color
        Public TextColor1 As Color
        Public TextColor2 As Color
        Public TextColor3 As Color
        Public TextColor4 As Color
        Public TextcolorSelected As Color
        Public NavigationFrameColor As Color

    End Structure

    ''' <summary>
    ''' Changing the mode lays out the click rectangles again at once, so hit tests match the new
    ''' heights.
    ''' </summary>
    Public Property UseFixedItemHeight() As Boolean
        Get
            Return _usefixedItemHeight
        End Get
        Set(ByVal value As Boolean)
            If Not _usefixedItemHeight = value Then
                _usefixedItemHeight = value
                RefreshItemRectangles()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Milliseconds a press must be held before it becomes a long click. The timer is armed only
    ''' when an ItemMouseDown handler allows it.
    ''' </summary>
    Public Property LongclickInterval() As Int32
        Get
            Return TimerLongClick.Interval
        End Get
        Set(ByVal value As Int32)
            TimerLongClick.Interval = value
        End Set
    End Property

    ''' <summary>
    ''' Passed to every item's drawing call. The navigation frame pen is built from
    ''' NavigationFrameColor on the first paint.
    ''' </summary>
    Public Property SuggestedItemColors() As ListColors
        Get
            Return _suggestedColors
        End Get
        Set(ByVal value As ListColors)
            _suggestedColors = value
        End Set
    End Property

#Region " Color properties "

    ''' <summary>
    ''' Halves each colour channel with a shift, so (200, 100, 51) becomes (100, 50, 25), and the
    ''' result is opaque. OnPaint uses it for the scroll bar brushes of a disabled list.
    ''' </summary>
    Private Function HalfColor(ByVal c As Color) As Color
        Return Color.FromArgb(CType(c.R >> 1, Byte), CType(c.G >> 1, Byte), CType(c.B >> 1, Byte))
    End Function

    Public Property ScrollBarBackColor() As Color
        Get
            Return _scrollBarBackColor
        End Get
        Set(ByVal value As Color)
            ' Disposing and clearing the cached brush makes OnPaint rebuild both the normal and
            ' the dimmed brush from the new colour on the next paint.
            _scrollBarBackColor = value
            If Not _brScBg Is Nothing Then _brScBg.Dispose()
            If Not _brScBgDim Is Nothing Then _brScBgDim.Dispose()
            _brScBg = Nothing
        End Set
    End Property

    Public Property ScrollBarForeColor() As Color
        Get
            Return _scrollBarForeColor
        End Get
        Set(ByVal value As Color)
            _scrollBarForeColor = value
            If Not _brScFg Is Nothing Then _brScFg.Dispose()
            If Not _brScFgDim Is Nothing Then _brScFgDim.Dispose()
            _brScFg = Nothing
        End Set
    End Property

    Public Property ScrollBarHighlightBackColor() As Color
        Get
            Return _scrollBarHLBackColor
        End Get
        Set(ByVal value As Color)
            ' Only the highlight brush needs rebuilding here, since no dimmed variant exists for
            ' the highlight colours.
            _scrollBarHLBackColor = value
            If Not _brScHLBg Is Nothing Then _brScHLBg.Dispose()
            _brScHLBg = Nothing
        End Set
    End Property

    Public Property ScrollBarHighlightForeColor() As Color
        Get
            Return _scrollBarHLForeColor
        End Get
        Set(ByVal value As Color)
            _scrollBarHLForeColor = value
            If Not _brScHLFg Is Nothing Then _brScHLFg.Dispose()
            _brScHLFg = Nothing
        End Set
    End Property

#End Region

    Public ReadOnly Property ActualScaleFactor()
        Get
            Return _dpiFactor
        End Get
    End Property

    ''' <summary>
    ''' The value is the distance scrolled from the top, as a positive number. Setting it does not
    ''' clamp. A value out of range is pulled back by the snap that the next OnPaint starts.
    ''' </summary>
    Public Property ScrollPosition() As Int32
        Get
            Return -_top
        End Get
        Set(ByVal value As Int32)
            _top = -value
            InvalidateSmart()
        End Set
    End Property

    Public Property ListIsEmptyString() As String
        Get
            Return _listIsEmpty
        End Get
        Set(ByVal value As String)
            _listIsEmpty = value
        End Set
    End Property

#End Region

#Region " Class Event Handled and Raised "

#Region "    Overrides    "

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        If Enabled Then
            ' A press stops a running fling or snap. Such a press only catches the list and
            ' presses no item.
            Dim wasMoving As Boolean = TimerKineticScroll.Enabled OrElse TimerSnapScroll.Enabled
            TimerKineticScroll.Enabled = False
            TimerSnapScroll.Enabled = False
            _kineticRate = 0
            TimerLongClick.Enabled = False

            ' Resets the per-press state, so nothing carries over from an earlier gesture that a
            ' long click or refilter cut short.
            _isMouseDown = True
            _okayToScroll = False
            _okayToMouseClick = False
            _isScrollBarScrolling = False
            _lastDownPLI = Nothing
            ' The first position is kept for the drag threshold test in OnMouseMove and for the
            ' long-click hit test.
            _mouseFirstPos = New Point(e.X, e.Y)
            _mouseLastPos = _mouseFirstPos

            ' The fling timing starts from the press.
            _kineticStopWatch.Reset()
            _kineticTimeQueue.Clear()
            _kineticMouseLastYPos = e.Y
            _kineticStopWatch.Start()

            ' The scroll bar exists only while the list is longer than the area above the overlay.
            ' Its grab zone is three times the drawn 6-pixel (scaled) bar, so a finger can hit it.
            If _listHeight > Height - _overlayOffset AndAlso e.Y < Height - _overlayOffset AndAlso _
               e.X >= Width - CType(18 * _dpiFactor, Int32) Then
                _isScrollBarScrolling = True
                _okayToScroll = True
            ElseIf Not wasMoving AndAlso e.Y < Height - _overlayOffset Then
                For Each tmpItm As iPrettyListItem In _items
                    ' The pointer is mapped to list coordinates. With _top at -300, a press at y
                    ' 40 tests y 340.
                    If tmpItm.ClickRectangle.Contains(e.X, e.Y - _top) Then
                        Dim canLongClick As Boolean = False
                        tmpItm.OnMouseDown()
                        ' A handler sets canLongClick True to arm the long-click timer.
                        RaiseEvent ItemMouseDown(Me, tmpItm, canLongClick)
                        If canLongClick Then TimerLongClick.Enabled = True
                        _lastDownPLI = tmpItm
                        _okayToMouseClick = True
                        Exit For
                    End If
                Next
            End If
            InvalidateSmart()
        End If
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        TimerLongClick.Enabled = False
        ' After a long click _isMouseDown is already False, so that release does nothing.
        If Enabled AndAlso _isMouseDown Then
            _isMouseDown = False
            ' A fling happens only if the last threshold sample was taken within 250 ms of
            ' release. The stopwatch restarts at each sample, so a finger that stopped before
            ' lifting gives no fling.
            If Not _isScrollBarScrolling AndAlso _okayToScroll AndAlso _kineticTimeQueue.Count > 0 AndAlso _
               _kineticStopWatch.ElapsedMilliseconds <= 250 Then
                ' Each queued interval is the time the finger took to cover the scaled drag
                ' threshold, so the threshold over their mean is the speed. At scale 1 with a
                ' threshold of 10, a mean of 20 ms gives 10 * 50 / 20 = 25 pixels per 50 ms tick.
                Dim meanMs As Double = Math.Max(1.0, _kineticTimeQueue.Average())
                _kineticRate = CType(_minPixelsToScroll * _dpiFactor * TimerKineticScroll.Interval / meanMs, Int32)
                ' Moving the finger down makes _top grow, so a downward fling keeps a positive
                ' rate and an upward fling a negative one.
                If Not _kineticDirectionIsDown Then _kineticRate = -_kineticRate
                If _kineticRate <> 0 Then TimerKineticScroll.Enabled = True
            End If
            _kineticStopWatch.Stop()
            _kineticTimeQueue.Clear()

            ' ItemMouseUp is raised for the pressed item even when the press became a scroll, so
            ' the item can always drop its pressed look.
            If Not _lastDownPLI Is Nothing Then
                _lastDownPLI.OnMouseUp()
                RaiseEvent ItemMouseUp(Me, _lastDownPLI)
                ' Only a press that never turned into a scroll is a click.
                If _okayToMouseClick AndAlso Not _okayToScroll Then
                    _lastDownPLI.OnMouseClick()
                    RaiseEvent ItemClicked(Me, _lastDownPLI, False)
                End If
            End If
            _okayToMouseClick = False
            _okayToScroll = False
            _isScrollBarScrolling = False
            ' Without a fling, a list pulled past either end snaps back.
            DoSnap()
            InvalidateSmart()
        End If
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        If Enabled AndAlso _isMouseDown AndAlso Not _inContextMenu Then

            Dim tmpP As New Point(e.X, e.Y)
            Dim tmpDT As DateTime = DateTime.Now
            ' The drag must exceed the scaled threshold vertically, for example 5 pixels at scale
            ' 0.5, before the press becomes a scroll. Horizontal movement never triggers it.
            If Not _okayToScroll AndAlso Math.Abs(e.Y - _mouseFirstPos.Y) > _minPixelsToScroll * _dpiFactor Then
                TimerLongClick.Enabled = False
                _okayToScroll = True
                If Not _lastDownPLI Is Nothing Then
                    _lastDownPLI.OnMouseScroll()
                    RaiseEvent ItemMouseScroll(Me, _lastDownPLI)
                End If
            End If
            If _okayToScroll Then
                Dim maxScrollableLength As Int32
                Dim scrollBarHeight As Single
                Dim scrollTop As Int32
                ' A scroll-bar grab maps the finger's Y to a position instead of following its
                ' movement. With Height 800, no overlay, scale 1 and a list of 2000: the maximum
                ' scroll is 1200, the grab zone spans 720, and a finger at y 400 gives (400 - 40)
                ' / 720 = 0.5, so _top is -600.
                If _isScrollBarScrolling AndAlso _listHeight > Height Then
                    maxScrollableLength = _listHeight - (Height - _overlayOffset)
                    scrollBarHeight = _dpiFactor * 80
                    scrollTop = CType(Height - (_overlayOffset + scrollBarHeight), Int32)
                    _top = CType((-maxScrollableLength) * ((e.Y - (CType(scrollBarHeight, Int64) >> 1)) / scrollTop), Int32)
                    If _top < -maxScrollableLength Then
                        _top = -maxScrollableLength
                    ElseIf _top > 0 Then
                        _top = 0
                    End If
                Else
                    ' A finger drag is not clamped, so the list can be pulled past either end.
                    ' DoSnap on release brings it back.
                    _top += (e.Y - _mouseLastPos.Y)
                End If
                InvalidateSmart()
            End If
            If Not _isScrollBarScrolling AndAlso _okayToScroll Then
                ' A pause of more than 250 ms since the last sample discards the fling timing and
                ' restarts it from here, so only recent, steady movement sets the fling speed.
                If _kineticStopWatch.ElapsedMilliseconds > 250 Then
                    'timing is bad, reset
                    _kineticStopWatch.Stop()
                    _kineticStopWatch.Reset()
                    _kineticTimeQueue.Clear()
                    _kineticMouseLastYPos = e.Y
                    _kineticStopWatch.Start()
                Else
                    'timing good, proceed
                    If Math.Abs(_kineticMouseLastYPos - e.Y) > _minPixelsToScroll * _dpiFactor Then
                        Dim tmpNewDirectionIsDown As Boolean = e.Y > _kineticMouseLastYPos
                        If Not tmpNewDirectionIsDown = _kineticDirectionIsDown AndAlso _kineticTimeQueue.Count > 0 Then
                            'direction was changed, flush all values
                            _kineticTimeQueue.Clear()
                        ElseIf _kineticTimeQueue.Count >= 3 Then
                            'remove first value if three or more values are in queue
                            _kineticTimeQueue.Dequeue()
                        End If
                        _kineticStopWatch.Stop()
                        ' The sample is the time since the previous sample, so the three kept
                        ' values describe the most recent speed.
                        _kineticTimeQueue.Enqueue(_kineticStopWatch.ElapsedMilliseconds)
                        _kineticStopWatch.Reset()
                        _kineticDirectionIsDown = tmpNewDirectionIsDown
                        _kineticMouseLastYPos = e.Y
                        _kineticStopWatch.Start()
                    End If
                End If
            End If
            ' The last position is updated on every move, so the next drag step adds only the new
            ' movement.
            _mouseLastPos = tmpP
        End If
        MyBase.OnMouseMove(e)
    End Sub

    ''' <summary>
    ''' Starts the snap-back only while the list is at rest, meaning no press, no fling and no snap
    ''' already running. Returns True when it started one, which TimerJumpToItem uses to stop
    ''' itself.
    ''' </summary>
    Public Function DoSnap() As Boolean
        'a mouse up has ocured so mouse is not down and items are in the Items list
        If Not _isMouseDown AndAlso _
           _listHeight > 0 AndAlso _
            Not TimerSnapScroll.Enabled AndAlso _
           Not TimerKineticScroll.Enabled Then
            Dim tmpVisibleHeight As Int32 = 0
            ' The visible height is the smaller of the list and the area above the overlay, so a
            ' list shorter than the area always snaps back to _top 0. With an area of 700, a list
            ' of 500 and _top -50, 500 + 50 = 550 > 500 triggers a snap with _snapUp False.
            If _listHeight < Height - _overlayOffset Then
                tmpVisibleHeight = _listHeight
            Else
                tmpVisibleHeight = Height - _overlayOffset
            End If
            If _top > 0 OrElse (_listHeight > 0 AndAlso _
                                tmpVisibleHeight - _top > _listHeight) Then
                'need to snap
                If _top > 0 Then
                    'need to snap up
                    _snapUp = True
                Else
                    _snapUp = False
                End If
                ' The start offset and the stopwatch are captured together, because
                ' TimerSnapScroll interpolates from _snapPos by elapsed time.
                _snapStopwatch.Reset()
                _snapPos = _top
                _snapStopwatch.Start()
                TimerSnapScroll.Enabled = True
                Return True
            End If
        End If
        Return False
    End Function

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        ' Static locals persist across paints, so the buffers and brushes are reused rather than
        ' rebuilt on every frame.
        Static lastWidth As Int32 = 0
        Static lastHeight As Int32 = 0
        Static backBuffer As Bitmap = Nothing
        Static backDelta As Bitmap = Nothing
        Static backCoreColor As New SolidBrush(BackColor)
        Static foreCoreColor As New SolidBrush(ForeColor)
        ' Computed on the first paint only. Despite the name, it is also used as the scroll bar
        ' width.
        Static minScrollBarHeight As Int32 = CType(6 * _dpiFactor, Int32)

        ' Brushes are rebuilt lazily here after a colour setter cleared them.
        If _brScBg Is Nothing Then
            _brScBg = New SolidBrush(_scrollBarBackColor)
            _brScBgDim = New SolidBrush(HalfColor(_scrollBarBackColor))
        End If
        If _brScFg Is Nothing Then
            _brScFg = New SolidBrush(_scrollBarForeColor)
            _brScFgDim = New SolidBrush(HalfColor(_scrollBarForeColor))
        End If
        If _brScHLBg Is Nothing Then _brScHLBg = New SolidBrush(_scrollBarHLBackColor)
        If _brScHLFg Is Nothing Then _brScHLFg = New SolidBrush(_scrollBarHLForeColor)

        If _pNavFG Is Nothing Then _pNavFG = New Pen(_suggestedColors.NavigationFrameColor, 2 * _dpiFactor)
        ' The core brushes are rebuilt only when BackColor or ForeColor has changed since the last
        ' paint.
        If Not BackColor = backCoreColor.Color Then
            backCoreColor.Dispose()
            backCoreColor = New SolidBrush(BackColor)
        End If
        If Not ForeColor = foreCoreColor.Color Then
            foreCoreColor.Dispose()
            foreCoreColor = New SolidBrush(ForeColor)
        End If

        ' Both bitmaps are reallocated only when the control size changes. Otherwise they are
        ' cleared and redrawn.
        If backBuffer Is Nothing OrElse
        Not lastWidth = Width OrElse Not lastHeight = Height Then

            'Else do nothing and use last backbuffer.
            lastWidth = Width
            lastHeight = Height
            If Not backBuffer Is Nothing Then backBuffer.Dispose()
            If Not backDelta Is Nothing Then backDelta.Dispose()
            backBuffer = New Bitmap(lastWidth, lastHeight)
            backDelta = New Bitmap(lastWidth, lastHeight)
        End If

        Dim g As Graphics = Graphics.FromImage(backBuffer)

        g.FillRectangle(backCoreColor, 0, 0, lastWidth, lastHeight)

        ' The overlay is drawn onto its own bitmap, filled with the back colour first. Only the
        ' part below heightHolder is copied onto the list later.
        Dim deltaGraphics As Graphics = Graphics.FromImage(backDelta)
        deltaGraphics.FillRectangle(backCoreColor, 0, 0, lastWidth, lastHeight)
        Dim heightHolder As Int32 = lastHeight
        RaiseEvent DrawOverlay(Me, deltaGraphics, lastWidth, heightHolder)
        ' For example, with Height 800 and a handler that lowers height to 720, the offset is 80.
        ' With no handler, the offset stays 0.
        _overlayOffset = lastHeight - heightHolder
        Dim doScrollBar As Boolean = False
        Dim scrollBarWidth As Int32 = 0
        If Not _items Is Nothing AndAlso _items.Count > 0 Then
            'set scroll offset for browsing the list
            Dim itemOffset As Int32 = _top
            Dim drawAsOdd As Boolean = False
            If _usefixedItemHeight Then
                ' Relies on _fixedItemHeight, which RefreshItemRectangles last set to the tallest
                ' item's height.
                _listHeight = _items.Count * _fixedItemHeight
            Else
                'using different heights on items
                _listHeight = 0
                For Each tmpI As iPrettyListItem In _items
                    _listHeight += tmpI.DrawPrettyListItemHeight(g, _dpiFactor)
                Next
            End If

            doScrollBar = _listHeight > Height - _overlayOffset 'draw scrollbar if set to
            ' The scroll bar width is also taken off every item's width, so items do not draw
            ' under the bar.
            scrollBarWidth = IIf(doScrollBar, minScrollBarHeight, 0)
            Dim maxLength As Int32

            If _usefixedItemHeight Then
                ' The first index drawn is the scrolled distance over the item height, minus one,
                ' and the conversion to Int32 rounds to nearest. With _top -430 and a height of
                ' 100, 4.3 - 1 rounds to 3, so items 3 and 4 are drawn and the partly visible item
                ' 4 is never skipped.
                maxLength = (-_top) / _fixedItemHeight - 1
                If maxLength > _items.Count - 1 Then maxLength = _items.Count - 1
                If maxLength < 0 Then maxLength = 0
                ' The alternate flag follows the index parity, so an item's shading does not flip
                ' as the first drawn index changes while scrolling.
                If maxLength Mod 2 = 0 Then drawAsOdd = True
                itemOffset += maxLength * _fixedItemHeight

                For tmpI As Int32 = maxLength To _items.Count - 1
                    Dim rctItm As New Rectangle
                    rctItm.Y = itemOffset
                    rctItm.X = 0
                    rctItm.Height = _fixedItemHeight
                    rctItm.Width = Width - scrollBarWidth

                    ' Drawing stops at the first item whose top lies below the control.
                    If itemOffset < Height Then
                        _items(tmpI).DrawPrettyListItem(g, _dpiFactor, _suggestedColors, rctItm, drawAsOdd)
                    Else
                        Exit For
                    End If
                    itemOffset += rctItm.Height
                    drawAsOdd = Not drawAsOdd
                Next
            Else 'use different item heights, cant rule out only drawing proper area
                For Each tmpI As iPrettyListItem In _items
                    Dim rctItm As New Rectangle
                    rctItm.Y = itemOffset
                    rctItm.X = 0
                    rctItm.Height = tmpI.DrawPrettyListItemHeight(g, _dpiFactor)
                    rctItm.Width = Width - scrollBarWidth

                    ' With variable heights every item is walked to build its offset, but only
                    ' items overlapping the control are drawn.
                    If rctItm.Bottom > 0 AndAlso itemOffset < Height Then
                        tmpI.DrawPrettyListItem(g, _dpiFactor, _suggestedColors, rctItm, drawAsOdd)
                    End If
                    itemOffset += rctItm.Height
                    drawAsOdd = Not drawAsOdd
                Next
            End If

        End If

        ' The list is dimmed before the navigation frame and overlay are added, so those are drawn
        ' at full brightness.
        If Not Enabled Then
            'This sets the list in control 'dim' out mode via the function at the bottom of the file
            DimBitmapByHalf(backBuffer)
        End If

        If Not _navPLI Is Nothing Then
            'draw the list navigation frame
            Static Inset As Int32 = CType(_pNavFG.Width - 1, Int32)
            Static OuterBorder As Int32 = CType((CType(_pNavFG.Width, Int64) << 1) - 1, Int32)
            g.DrawRectangle(_pNavFG, _navPLI.ClickRectangle.X + Inset, _
                                     _navPLI.ClickRectangle.Y + _top + Inset, _
                                     _navPLI.ClickRectangle.Width - (OuterBorder + scrollBarWidth), _
                                     _navPLI.ClickRectangle.Height - OuterBorder)
        End If

        'Draw the backdelta bitmap
        g.DrawImage(backDelta, 0, heightHolder, New Rectangle(0, heightHolder, lastWidth, lastHeight - heightHolder), GraphicsUnit.Pixel)

        If _items Is Nothing OrElse _items.Count <= 0 Then
            'Draw there are no items in the list text.
            Dim tmpTextSize As SizeF = g.MeasureString(_listIsEmpty, Font)
            g.DrawString(_listIsEmpty, Font, foreCoreColor, (CType(Width - tmpTextSize.Width, Int64) >> 1), (CType(Height - _overlayOffset - tmpTextSize.Height, Int64) >> 1))
        Else
            If doScrollBar Then
                'draw scrollbar
                Dim scrollBarHeight As Int32
                Dim scrollTop As Int32
                Dim scrollLeft As Int32 = Width - scrollBarWidth

                ' The thumb length is proportional to the visible fraction of the list. With an
                ' area of 800 and a list of 2000 it is 320. At _top -600 its top is (800 - 320) *
                ' 600 / 1200 = 240.
                scrollBarHeight = heightHolder * (heightHolder / _listHeight)
                If scrollBarHeight < scrollBarWidth Then scrollBarHeight = scrollBarWidth
                scrollTop = (heightHolder - scrollBarHeight) * ((-_top) / (_listHeight - heightHolder))
                ' When the list is pulled past its end, the thumb is shortened so it stays inside
                ' the area.
                If scrollTop + scrollBarHeight > heightHolder Then
                    scrollBarHeight = heightHolder - scrollTop
                    If scrollBarHeight < 0 Then scrollBarHeight = 0
                End If

                Dim brBg As Brush
                Dim brFg As Brush

                If Enabled Then
                    ' While the scroll bar is grabbed, it is drawn with the highlight brushes.
                    If _isScrollBarScrolling Then
                        brBg = _brScHLBg
                        brFg = _brScHLFg
                    Else
                        brBg = _brScBg
                        brFg = _brScFg
                    End If
                Else
                    brBg = _brScBgDim
                    brFg = _brScFgDim
                End If

                g.FillRectangle(brBg, New Rectangle(scrollLeft, 0, scrollBarWidth, heightHolder))
                g.FillRectangle(brFg, New Rectangle(scrollLeft, scrollTop, scrollBarWidth, scrollBarHeight))
            End If
        End If

        g.Dispose()
        deltaGraphics.Dispose()

        ' Starting a snap from paint also catches positions that were not set by a release, such
        ' as a ScrollPosition value or a resize.
        If Not _isMouseDown Then DoSnap()

        e.Graphics.DrawImage(backBuffer, 0, 0)

    End Sub

    ''' <summary>
    ''' Left empty so the control is never erased before OnPaint. The back buffer covers the whole
    ''' surface, which avoids flicker.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        'Do not draw background ever!
    End Sub

#End Region

#Region "    Items    "

    ''' <summary>
    ''' Assigning resets fling state, clears the filter and rebuilds the filtered list. The Begin
    ''' and End events wrap the change. The getter returns the unfiltered source.
    ''' </summary>
    Public Property Items() As IEnumerable(Of iPrettyListItem)
        Get
            Return _originalItems
        End Get
        Set(ByVal value As IEnumerable(Of iPrettyListItem))
            _kineticRate = 0
            _kineticTimeQueue.Clear()
            _kineticStopWatch.Reset()
            _okayToScroll = False
            RaiseEvent NewItemsAssignedBegin(Me)
            _originalItems = value
            _filterString = String.Empty
            SetFilteredItems()
            RaiseEvent NewItemsAssignedEnd(Me)
        End Set
    End Property

    Public ReadOnly Property FilteredItems() As List(Of iPrettyListItem)
        Get
            Return _items
        End Get
    End Property

    ''' <summary>
    ''' True when the item is in the current filtered list.
    ''' </summary>
    Public Default ReadOnly Property IsItemInFilteredList(ByVal ipl As iPrettyListItem)
        Get
            Return _items.Contains(ipl)
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds _items from the source and also drops the navigation highlight, any press in
    ''' progress and the scroll offset. As a result, every filter change returns the list to its
    ''' top. When no source has been assigned, _items keeps its contents.
    ''' </summary>
    Private Sub SetFilteredItems()
        If Not _originalItems Is Nothing Then
            _items.Clear()
            If _filterString.Length = 0 Then
                For Each tmpIPL As iPrettyListItem In _originalItems
                    _items.Add(tmpIPL)
                Next
            Else
                ' The text is upper-cased once here, and each item's default property receives
                ' this upper-cased form.
                Dim tmpCompString As String = _filterString.ToUpper
                For Each tmpIPL As iPrettyListItem In _originalItems
                    If tmpIPL(tmpCompString) Then _items.Add(tmpIPL)
                Next
            End If
        End If
        _navPLI = Nothing
        _lastDownPLI = Nothing
        _isMouseDown = False
        _okayToMouseClick = False
        _okayToScroll = False
        _top = 0
        _kineticRate = 0
        RefreshItemRectangles()
        InvalidateSmart()
    End Sub

#End Region

#Region "    Filter    "

    Public Property Filter() As String
        Get
            Return _filterString
        End Get
        Set(ByVal value As String)
            _filterString = value
            SetFilteredItems()
            RaiseEvent FilterChanged(Me, _filterString)
        End Set
    End Property

    ''' <summary>
    ''' Backspace removes the last character, and a character with a code above Return is appended.
    ''' Any other control character changes nothing, yet the list is still refiltered and
    ''' FilterChanged is raised.
    ''' </summary>
    Public Sub AddFilterKey(ByVal key As Char)
        If key = Microsoft.VisualBasic.ChrW(Keys.Back) Then
            If _filterString.Length > 0 Then _filterString = _filterString.Substring(0, _filterString.Length - 1)
        ElseIf key > Microsoft.VisualBasic.ChrW(Keys.Return) Then
            _filterString &= key
        End If
        SetFilteredItems()
        RaiseEvent FilterChanged(Me, _filterString)
    End Sub

#End Region

#End Region

#Region " Non Class, Event Handled Procedures "

    ''' <summary>
    ''' Measures items on a scratch bitmap the size of the control, so it needs a positive Width and
    ''' Height, which OnResize checks. The rectangles span the full width, including the scroll bar
    ''' strip.
    ''' </summary>
    Public Sub RefreshItemRectangles()
        If Not _items Is Nothing Then
            Dim tmpI As IEnumerator(Of iPrettyListItem) = _items.GetEnumerator
            If _usefixedItemHeight Then
                ' Starts at 1, so an empty list or items reporting zero height still give a
                ' positive fixed height. With heights 40, 60 and 50, every item gets 60, at tops
                ' 0, 60 and 120.
                Dim tmpHeight As Int32 = 1
                Dim tmpTop As Int32 = 0
                Using bm As New Bitmap(Width, Height)
                    Using g As Graphics = Graphics.FromImage(bm)
                        Do While tmpI.MoveNext 'get largest height
                            Dim tmpH As Int32 = tmpI.Current.DrawPrettyListItemHeight(g, _dpiFactor)
                            If tmpH > tmpHeight Then
                                tmpHeight = tmpH
                            End If
                        Loop
                    End Using
                End Using
                _fixedItemHeight = tmpHeight
                ' The same enumerator is rewound for a second pass that places the items.
                tmpI.Reset()
                Do While tmpI.MoveNext
                    tmpI.Current.ClickRectangle = New Rectangle(0, tmpTop, Width, tmpHeight)
                    tmpTop += tmpHeight
                Loop
            Else
                Using bm As New Bitmap(Width, Height)
                    Using g As Graphics = Graphics.FromImage(bm)
                        Dim currTop As Int32 = 0
                        Do While tmpI.MoveNext
                            Dim tmpH As Int32 = tmpI.Current.DrawPrettyListItemHeight(g, _dpiFactor)
                            ' Variable mode stacks the items. Heights 40, 60 and 50 give tops 0,
                            ' 40 and 100.
                            tmpI.Current.ClickRectangle = New Rectangle(0, currTop, Width, tmpH)
                            currTop += tmpH
                        Loop
                    End Using
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' A linear ease over 200 ms, where currPos is the remaining fraction falling from 1 to 0. It
    ''' stops the jump timer, so the snap alone moves the list. DoingTick skips a tick that arrives
    ''' while one is still running.
    ''' </summary>
    Private Sub TimerSnapScroll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerSnapScroll.Tick
        Static DoingTick As Boolean = False
        TimerJumpToItem.Enabled = False
        If Not DoingTick Then
            DoingTick = True
            Dim currPos As Single = 0
            currPos = (200 - _snapStopwatch.ElapsedMilliseconds) / 200
            If currPos < 0 Then currPos = 0
            If _snapUp Then
                'snap up
                _top = _snapPos * currPos
                If _top <= 0 Then
                    _top = 0
                    _snapStopwatch.Stop()
                    TimerSnapScroll.Enabled = False
                End If
            Else
                'snap down
                If _listHeight > Height - _overlayOffset Then
                    ' The list eases toward the end position, area minus list height. With an area
                    ' of 800 and a list of 2000 the target is -1200, and a start of -1300 gives
                    ' -1200 - 100 * 0.75 = -1275 after 50 ms.
                    _top = (Height - _overlayOffset - _listHeight) + ((_snapPos - (Height - _overlayOffset - _listHeight)) * currPos)
                    If _top + _listHeight >= Height - _overlayOffset Then
                        _top = Height - _overlayOffset - _listHeight
                        _snapStopwatch.Stop()
                        TimerSnapScroll.Enabled = False
                    End If
                Else
                    ' A list shorter than the area eases back to 0.
                    _top = _snapPos * currPos
                    If _top >= 0 Then
                        _top = 0
                        _snapStopwatch.Stop()
                        TimerSnapScroll.Enabled = False
                    End If
                End If

            End If
            InvalidateSmart()
            DoingTick = False
        End If
    End Sub

    Private Sub TimerLongClick_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerLongClick.Tick
        TimerLongClick.Enabled = False
        If Enabled AndAlso Not _items Is Nothing Then
            For Each tmpItm As iPrettyListItem In _items
                ' The hit test uses where the press began, not where the pointer is now.
                If tmpItm.ClickRectangle.Contains(_mouseFirstPos.X, _mouseFirstPos.Y - _top) Then
                    ' Clearing the press state makes the following release do nothing and stops
                    ' the hold from being read as a drag.
                    _isMouseDown = False
                    _okayToScroll = False
                    _inContextMenu = True
                    tmpItm.OnMouseLongClick()
                    RaiseEvent ItemClicked(Me, tmpItm, True)
                    Exit For
                End If
            Next
        End If
        _inContextMenu = False
    End Sub

    ''' <summary>
    ''' Each tick adds _kineticRate to _top. When the rate reaches 0 or the control is disabled, the
    ''' timer stops and starts a snap if the list is out of range.
    ''' </summary>
    Private Sub TimerKineticScroll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerKineticScroll.Tick
        Static kineticSlowStart As Int32 = 0
        If Enabled AndAlso Math.Abs(_kineticRate) > 0 Then
            _top += _kineticRate
            ' Past either end, the fling brakes hard. The rate is halved while it is at least 20
            ' scaled pixels, then scaled by 0.1 with rounding, so 15 becomes 2 and 2 becomes 0.
            If _top > 0 OrElse Height - _overlayOffset - _top > _listHeight Then
                If Math.Abs(_kineticRate) >= 20 * _dpiFactor Then
                    _kineticRate /= 2
                ElseIf Math.Abs(_kineticRate) > 1 Then
                    _kineticRate *= 0.1
                Else
                    _kineticRate = 0
                End If
            Else
                If kineticSlowStart > 0 Then
                    kineticSlowStart -= 1
                Else
                    ' Within range, each halving is followed by a wait of about a third of the
                    ' rate in ticks. At scale 1, a rate of 24 sets a wait of 8 and becomes 12, and
                    ' the list then moves 12 per tick until the next halving to 6.
                    kineticSlowStart = CType(Math.Abs(_kineticRate / _dpiFactor / 3), Int32)
                    _kineticRate /= 2
                End If

            End If
            InvalidateSmart()
        Else
            TimerKineticScroll.Enabled = False
            ' The static counter is reset so the next fling starts its slowdown afresh.
            kineticSlowStart = 0

            If _top > 0 OrElse (Height - _overlayOffset) - _top > _listHeight Then

                'need to snap? setup here
                If _top > 0 Then
                    'need to snap up
                    _snapUp = True
                Else
                    _snapUp = False
                End If
                _snapStopwatch.Reset()
                _snapPos = _top
                _snapStopwatch.Start()
                TimerSnapScroll.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes the first step at once rather than waiting for the first timer tick.
    ''' </summary>
    Private Sub DoJump()
        TimerJumpToItem.Enabled = True
        TimerJumpToItem_Tick(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Each tick halves the gap needed to bring _navPLI fully inside the area, and closes the rest
    ''' in one step once half the gap is under 10 scaled pixels. At scale 1, an item top at -25
    ''' moves by 12 to -13, then straight to 0. The timer stops when the item is fully visible.
    ''' </summary>
    Private Sub TimerJumpToItem_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerJumpToItem.Tick
        If _navPLI Is Nothing Then
            TimerJumpToItem.Enabled = False
            Return
        End If

        Dim nPliTop As Int32 = _navPLI.ClickRectangle.Top + _top
        Dim nPliBottom As Int32 = _navPLI.ClickRectangle.Bottom + _top
        Dim listHeight As Int32 = Height - _overlayOffset
        If nPliTop < 0 Then
            Dim jump As Int32 = -nPliTop >> 1
            If jump < _dpiFactor * 10 Then
                _top -= nPliTop
            Else
                _top += jump
            End If
            InvalidateSmart()
        ElseIf nPliBottom > listHeight Then
            Dim jump As Int32 = (nPliBottom - listHeight) >> 1
            If jump < _dpiFactor * 10 Then
                _top -= (nPliBottom - (Height - _overlayOffset))
            Else
                _top -= jump
            End If
            InvalidateSmart()
        Else
            TimerJumpToItem.Enabled = False
        End If
        ' If the move pushed the list out of range, the snap takes over and the jump timer stops.
        If DoSnap() Then TimerJumpToItem.Enabled = False
    End Sub

#End Region

#Region " Constructor and resultant component managment "

    ''' <summary>
    ''' The scale factor has to be set here, before any layout or paint, because every scaled
    ''' constant and the static sizes in OnPaint read it.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' Read after InitializeComponent, which leaves the current DPI here: 192 gives 1 and 96
        ' gives 0.5.
        _dpiFactor = AutoScaleDimensions.Height / 192
    End Sub

#Region "  Public Functions and Procedures  "

    ''' <summary>
    ''' Only items in the filtered list are cleared, so items hidden by the filter keep their
    ''' selection.
    ''' </summary>
    Public Sub ClearSelectedItems()
        For Each tmpItm As iPrettyListItem In _items
            tmpItm.IsSelected = False
        Next
        InvalidateSmart()
    End Sub

    ''' <summary>
    ''' Moves the highlight to the previous filtered item, wrapping from the first to the last. With
    ''' no highlight it starts at the last. An empty list leaves it Nothing, and the jump timer then
    ''' stops on its first step.
    ''' </summary>
    Public Sub NavPreviousPLI()
        Dim tmpIndex As Int32
        If Not _items Is Nothing Then
            If _navPLI Is Nothing Then
                'no old highlight
                'Set to last
                _navPLI = _items.LastOrDefault
            Else
                'old highlight exists
                'Get previous
                _navPLI.IsSelected = False
                For tmpIndex = 0 To _items.Count - 1
                    If _items(tmpIndex) Is _navPLI Then
                        If tmpIndex = 0 Then
                            _navPLI = _items.Last
                        Else
                            _navPLI = _items(tmpIndex - 1)
                        End If
                        Exit For
                    End If
                Next
            End If
        End If
        'Do jump and timer and such
        DoJump()
        InvalidateSmart()
    End Sub

    ''' <summary>
    ''' Moves the highlight to the next filtered item, wrapping from the last to the first. With no
    ''' highlight it starts at the first.
    ''' </summary>
    Public Sub NavNextPLI()
        Dim tmpIndex As Int32
        If Not _items Is Nothing Then
            If _navPLI Is Nothing Then
                'no old highlight
                'Set to first
                _navPLI = _items.FirstOrDefault
            Else
                'old highlight exists
                'get next
                _navPLI.IsSelected = False
                For tmpIndex = 0 To _items.Count - 1
                    If _items(tmpIndex) Is _navPLI Then
                        If tmpIndex < _items.Count - 1 Then
                            _navPLI = _items(tmpIndex + 1)
                        Else
                            _navPLI = _items.First
                        End If
                        Exit For
                    End If
                Next
            End If
        End If
        'Do jump and timer and such
        DoJump()
        InvalidateSmart()
    End Sub

    ''' <summary>
    ''' The keyboard counterpart of a press: it marks the highlighted item as pressed and lets an
    ''' ItemMouseDown handler arm the long-click timer.
    ''' </summary>
    Public Sub NavSelectDownPLI()
        Dim previousDown As Boolean = False
        If Not _items Is Nothing AndAlso Not _navPLI Is Nothing Then
            _navPLI.IsSelected = True
            _navPLI.OnMouseDown()
            RaiseEvent ItemMouseDown(Me, _navPLI, previousDown)
            If previousDown Then
                TimerLongClick.Enabled = True
            End If
            _lastDownPLI = _navPLI
            _okayToMouseClick = True
            InvalidateSmart()
        End If
    End Sub

    ''' <summary>
    ''' The keyboard counterpart of a release: it raises ItemMouseUp and, while a click is still
    ''' allowed, ItemClicked on the item that was pressed.
    ''' </summary>
    Public Sub NavSelectUpPLI()
        TimerLongClick.Enabled = False
        If Not _items Is Nothing AndAlso Not _lastDownPLI Is Nothing Then
            _lastDownPLI.IsSelected = False
            _lastDownPLI.OnMouseUp()
            RaiseEvent ItemMouseUp(Me, _lastDownPLI)
            If _okayToMouseClick Then
                _lastDownPLI.OnMouseClick()
                RaiseEvent ItemClicked(Me, _lastDownPLI, False)
            End If
            InvalidateSmart()
        End If
    End Sub

    ''' <summary>
    ''' Raises a long click on the pressed item at once, without waiting for the timer.
    ''' </summary>
    Public Sub NavContextPLI()
        If Not _items Is Nothing AndAlso Not _lastDownPLI Is Nothing Then
            _lastDownPLI.IsSelected = False
            _lastDownPLI.OnMouseLongClick()
            RaiseEvent ItemClicked(Me, _lastDownPLI, True)
            InvalidateSmart()
        End If
    End Sub

    ''' <summary>
    ''' Each call only enables the timer, so several calls before it fires produce a single
    ''' Invalidate.
    ''' </summary>
    Public Sub InvalidateSmart()
        TimerInvalidate.Enabled = True
    End Sub

    Private Sub TimerInvalidate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerInvalidate.Tick
        TimerInvalidate.Enabled = False
        Invalidate()
    End Sub

#End Region

#Region "  Protected Functions and Procedures   "

    ''' <summary>
    ''' Repaints at once, because the disabled state changes the list's dimming and the scroll bar
    ''' brushes.
    ''' </summary>
    Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
        Invalidate()
        MyBase.OnEnabledChanged(e)
    End Sub

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        ' Click rectangles span the width, so they are laid out again for hit tests.
        If Width > 0 AndAlso Height > 0 Then RefreshItemRectangles()
        Invalidate()
        MyBase.OnResize(e)
    End Sub

    Private Sub DimBitmapByHalf(ByRef bmp As Bitmap)

        Dim bm As Bitmap = bmp
        Dim rct As Rectangle = New Rectangle(0, 0, CType(bmp.Width, Int32), CType(bmp.Height, Int32))
        ' The buffer is locked as 32bpp ARGB with ReadWrite, so the halved values are written
        ' back into the bitmap on UnlockBits.
        Dim lData As System.Drawing.Imaging.BitmapData = bm.LockBits(rct, System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Try
            ' Stride is in bytes, so a quarter of stride times height is the count of 32-bit
            ' values.
            Dim size As Int32 = CType(lData.Stride * CType(lData.Height, Int32) / 4, Int32)
            Dim vals() As Int32 = New Int32(size - 1) {}
            Marshal.Copy(lData.Scan0, vals, 0, size)
            Dim i As Int32
            For i = 0 To size - 1
                ' Each pixel is one Int32 in ARGB. Shifting the whole word right by one halves
                ' the three colour bytes at once; &H7F7F7F drops the bit that slid into each from
                ' its neighbour, and the alpha byte is kept as it was.
                vals(i) = ((vals(i) >> 1) And &H7F7F7F) Or (vals(i) And &HFF000000)
            Next
            Marshal.Copy(vals, 0, lData.Scan0, size)
        Finally
            ' Unlocking in Finally means the bitmap is not left locked if the copy throws.
            bmp.UnlockBits(lData)
        End Try

    End Sub

#End Region

#End Region

End Class
