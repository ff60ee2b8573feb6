''' <summary>
''' WM7-Like control that allows you to scroll panels from left to right.
''' Commonly found under "Application Title" in Mobile applications written in Dot Net Compact Framework,
''' or in general at the top of the screen in Windows Phone 7.
''' Usage: Create a bunch of iSlidingButtonStripItems, assign to the Items property. Resize your 
'''   application to whatever dimensions the device (Phone or PDA) has, Make sure that the app starts
'''   full screen, in landscape. Add this control: it will automatically scale itself.
''' </summary>
''' <remarks></remarks>
Public Class SlidingButtonStrip

    ''' <summary>
    ''' Fired when the active item is changed due to user input
    ''' </summary>
    ''' <remarks></remarks>
    Public Event SlidingItemChanged()

    Private _items As IEnumerable(Of iSlidingButtonStripItem)

    ' Actual offset to the left of the current screen in pixels
    Private _left As Integer = 0

    ' Because the transformation from items to screen is nonlinear, keep the center
    'around so that we're not recalculating constantly
    Private _highlightCenter As Integer = 0

    ' Combined pixel width of all the SlidingButtonStripItems
    Private _totalItemsWidth As Integer = 0

    ' Item currently centered in the display
    Private _selectedItem As iSlidingButtonStripItem = Nothing

    ' Item currently being hovered over by the user
    Private _lastSlideItem As iSlidingButtonStripItem = Nothing

    Private _dpiFactor As Single = 0

    Private _buttonWidth As Integer = 100

    Public Sub New()
        InitializeComponent()
        ' Read right after InitializeComponent, which sets AutoScaleDimensions to 192 high, so the
        ' factor is 1 unless that designer value changes.
        _dpiFactor = Me.AutoScaleDimensions.Height / 192
    End Sub

    ''' <summary>
    ''' <b>Unscaled</b> width of each button
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ButtonWidth As Integer
        Get
            Return _buttonWidth
        End Get
        Set(ByVal value As Integer)
            _buttonWidth = value
        End Set
    End Property

    ''' <summary>
    ''' <b>Scaled</b> width for each button. Recalculated on the fly.
    ''' Slow, do not use in loops or heavy code.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ActualButtonWidth As Integer
        Get
            ' The Single result is converted to Integer with round-half-to-even: 100 * 1.5 gives
            ' 150, and 75 * 1.5 = 112.5 gives 112.
            Return _buttonWidth * _dpiFactor
        End Get
    End Property

    Private _mouseIsDown As Boolean = False
    Private _allowedToSlide As Boolean = False

    Private _selectedButtonBackground As Bitmap = Nothing

    ''' <summary>
    ''' Bitmap underlay for the currently selected tab
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SelectedButtonBackground As Bitmap
        Get
            Return _selectedButtonBackground
        End Get
        Set(value As Bitmap)
            ' Nothing is ignored and the current underlay stays, so this setter cannot clear it.
            If value IsNot Nothing Then
                If _selectedButtonBackground IsNot Nothing Then
                    _selectedButtonBackground.Dispose()
                End If

                ' Stores a stretched copy at the current scaled size, and the caller keeps the
                ' passed bitmap. ButtonWidth and Height must be above zero, or the Bitmap
                ' constructor throws.
                _selectedButtonBackground = New Bitmap(ActualButtonWidth, Me.Height)

                Dim g As Graphics = Graphics.FromImage(_selectedButtonBackground)
                g.DrawImage( _
                    value, _
                    New Rectangle(0, 0, _selectedButtonBackground.Width, _selectedButtonBackground.Height), _
                    New Rectangle(0, 0, value.Width, value.Height), _
                    GraphicsUnit.Pixel)
                g.Dispose()
            End If
        End Set
    End Property

    Public ReadOnly Property ActualScaleFactor()
        Get
            Return _dpiFactor
        End Get
    End Property

    Public Property SelectedItem() As iSlidingButtonStripItem
        Get
            Return _selectedItem
        End Get
        Set(ByVal value As iSlidingButtonStripItem)
            ' Nothing, items not in Items and hidden items are ignored without error. Items must
            ' already be set, since Contains throws on a Nothing source.
            If value Is Nothing Then Exit Property
            If Not _items.Contains(value) Then Exit Property
            If Not value.Visible Then Exit Property
            _selectedItem = value
            SnapToItem(value)
        End Set
    End Property

    Public Property SelectedItemIndex As Integer
        Get
            ' The index counts hidden items too, and is -1 when nothing is selected.
            Return _items.ToList.IndexOf(_selectedItem)
        End Get
        Set(ByVal value As Integer)
            ' The index counts hidden items, and pointing at a hidden one changes nothing. Unlike
            ' SetSelectedItemIndexNoRaise, this calls OnItemSelected on the new item.
            If value < 0 OrElse value >= _items.Count Then Exit Property
            Dim sbsiTemp = _items.ElementAtOrDefault(value)
            If Not sbsiTemp.Visible Then Exit Property
            _selectedItem = sbsiTemp
            SnapToItem(sbsiTemp)
        End Set
    End Property

    ''' <summary>
    ''' Same positioning as SelectedItemIndex but without OnItemSelected. Neither path raises
    ''' SlidingItemChanged.
    ''' </summary>
    Public Sub SetSelectedItemIndexNoRaise(ByVal index As Integer)
        If index < 0 OrElse index >= _items.Count Then Exit Sub
        Dim sbsiTemp = _items(index)
        If Not sbsiTemp.Visible Then Exit Sub
        _selectedItem = sbsiTemp
        SnapToItem(sbsiTemp, False)
    End Sub

    Public ReadOnly Property LastSlideItem() As iSlidingButtonStripItem
        Get
            Return _lastSlideItem
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when no slide is in progress, the same value as for the first item. It is cleared
    ''' before the mouse-up SlidingItemChanged, so handlers there should read SelectedItem.
    ''' </summary>
    Public ReadOnly Property LastSlideItemIndex() As Integer
        Get
            If _lastSlideItem IsNot Nothing Then
                Return _items.ToList.IndexOf(_lastSlideItem)
            Else
                Return 0
            End If
        End Get
    End Property

#Region "Mouse events"

    ''' <summary>
    ''' When thw mouse is pushed down, capture the current control to 
    ''' prepare for sliding. If the mouse goes up without moving, then
    ''' it is effectuvely a button click. Selecting the letter will activate
    ''' based on the letter that was currently underneath.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)

        _mouseIsDown = True
        _allowedToSlide = True

        ' Starting from the selected item means the first column change calls OnMouseLeave on it.
        _lastSlideItem = _selectedItem

        ' Did we press on anything
        For Each sbsi In _items
            If Not sbsi.Visible Then Continue For
            ' ClickRectangle is only filled in by OnPaint, so presses before the first paint hit
            ' nothing.
            If sbsi.ClickRectangle.Contains(e.X, e.Y) Then
                sbsi.OnMouseDown()
                ' If you're already selected, then you should still 
                ' be allowed to move this control around slidinly. 
                ' Otherwise, you must click again to slide. But please
                ' don't do any event handling if you just clicked on this
                ' because that would disable things.
                If sbsi IsNot _selectedItem Then
                    ' Pressing another item selects it at once and turns sliding off until
                    ' release. Dragging then does nothing, and the release neither snaps again nor
                    ' raises SlidingItemChanged.
                    _allowedToSlide = False
                    SnapToItem(sbsi)
                End If
                Exit For
            End If
        Next

        MyBase.OnMouseDown(e)

    End Sub

    ''' <summary>
    ''' Moves the image around if the user slides without releasing the mouse button after
    ''' clicking inside of the control
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)

        If _allowedToSlide Then
            For Each sbsi As iSlidingButtonStripItem In _items
                ' The column is stretched two million pixels high so only X decides the hit, and a
                ' finger drifting above or below the strip keeps tracking.
                Dim rectThin As New Rectangle(sbsi.ClickRectangle.Left, -1000000, sbsi.ClickRectangle.Width, 2000000)
                If sbsi.Visible AndAlso rectThin.Contains(e.X, e.Y) Then
                    If sbsi IsNot _lastSlideItem Then
                        _lastSlideItem.OnMouseLeave()
                        _lastSlideItem = sbsi
                        _lastSlideItem.OnMouseEnter()
                        ' Raised on every column change during a drag, and once more on release.
                        RaiseEvent SlidingItemChanged()
                    End If
                    Exit For
                End If
            Next
            ' In drag mode x is the mouse position in control coordinates, not an item offset.
            CalculatePositions(e.X, True)
        End If
        InvalidateSmart()

        MyBase.OnMouseMove(e)

    End Sub

    ''' <summary>
    ''' Lets go of the mouse. Activate the relevant screen and snap to position.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)

        Dim clickedAnyItem As Boolean = False

        _mouseIsDown = False

        For Each sbsi As iSlidingButtonStripItem In _items
            Dim rectThin As New Rectangle(sbsi.ClickRectangle.Left, -1000000, sbsi.ClickRectangle.Width, 2000000)
            If sbsi.Visible AndAlso rectThin.Contains(e.X, e.Y) Then
                sbsi.OnMouseUp()
                If _allowedToSlide Then
                    SnapToItem(sbsi)
                End If
                clickedAnyItem = True
                Exit For
            End If
        Next

        ' We didn't slide outside of anything: That means we released too far up or down.
        ' The approved behavior is to just restore the last active item.
        If Not clickedAnyItem Then
            _lastSlideItem.OnMouseUp()
            If _allowedToSlide Then
                SnapToItem(_lastSlideItem)
            End If
        End If

        _lastSlideItem = Nothing
        If _allowedToSlide Then
            RaiseEvent SlidingItemChanged()
        End If
        _allowedToSlide = False

        MyBase.OnMouseUp(e)

    End Sub

#End Region

#Region "Calculate positions"

    ''' <summary>
    ''' Slide the current scrolling coord to center the selected item.
    ''' </summary>
    ''' <param name="sbsiSnap"></param>
    ''' <remarks></remarks>
    Private Sub SnapToItem(ByVal sbsiSnap As iSlidingButtonStripItem, Optional ByVal raiseOnItemSelected As Boolean = True)

        ' Figure out how far over from the left that we must go to focus on the relevant item
        Dim totalTestWidth As Integer = 0
        _selectedItem = sbsiSnap
        For Each sbsi As iSlidingButtonStripItem In _items
            If Not sbsi.Visible Then Continue For
            If sbsi Is sbsiSnap Then Exit For
            ' Left edge of the item among visible ones: the third visible item at width 100 gives
            ' 200. An item that is not found, such as a hidden one, sums every visible width.
            totalTestWidth += ActualButtonWidth
        Next

        ' Non-drag mode expects this left-edge offset, not a center.
        CalculatePositions(totalTestWidth, False)
        InvalidateSmart()
        If raiseOnItemSelected Then
            sbsiSnap.OnItemSelected()
        End If
    End Sub

    ''' <summary>
    ''' Recalculate _left and _highlightCenter based upon the width of the control and the
    ''' position that you are modifying it to.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CalculatePositions()

        ' Figure out how far over from the left that we must go to focus on the relevant item
        Dim totalTestWidth As Integer = 0
        ' With nothing selected the strip goes to the start.
        If _selectedItem IsNot Nothing Then
            For Each sbsi As iSlidingButtonStripItem In _items
                If Not sbsi.Visible Then Continue For
                If sbsi Is _selectedItem Then Exit For
                totalTestWidth += ActualButtonWidth
            Next
        End If

        CalculatePositions(totalTestWidth)
    End Sub

    ''' <summary>
    ''' Recalculate _left and _highlightCenter based upon the width of the control and the
    ''' position that you are modifying it to.
    ''' </summary>
    ''' <param name="x">Absolute x coordinate that you want to set highlight center to</param>
    ''' <remarks></remarks>
    Private Sub CalculatePositions(ByVal x As Integer, Optional ByVal isMouseDrag As Boolean = False)


        ' Nominal percentage at which to return x coordinate of center
        Dim percentage As Single

        ' Get the number of visible items
        Dim numVisibleItems As Integer = 0
        If _items IsNot Nothing Then
            For Each sbsi As iSlidingButtonStripItem In _items
                If sbsi.Visible Then
                    numVisibleItems += 1
                End If
            Next
        End If
        _totalItemsWidth = numVisibleItems * ActualButtonWidth

        If isMouseDrag Then
            ' Drag mode maps mouse X to 0..1. When items overflow, half a button is trimmed from
            ' each side of the control: width 480, button 100, x 240 gives (240-50)/380 = 0.5.
            If Me.Width < _totalItemsWidth Then
                ' Highlight center from 0 to 1, with distortion to account for the half-buttons that
                ' appear at the ends of the scroll bar
                If x < (ActualButtonWidth / 2) Then
                    percentage = 0
                ElseIf x > (Me.Width - (ActualButtonWidth / 2)) Then
                    percentage = 1
                Else
                    percentage = (x - (ActualButtonWidth / 2)) / (Me.Width - ActualButtonWidth)
                End If

            Else
                ' When all items fit, the same mapping runs over the items' own width, and
                ' anything past the last center works out to 1.
                If x < ActualButtonWidth / 2 OrElse _totalItemsWidth <= ActualButtonWidth Then
                    percentage = 0
                ElseIf x > _totalItemsWidth - ActualButtonWidth / 2 Then
                    percentage = ((_totalItemsWidth - (ActualButtonWidth / 2)) - (ActualButtonWidth / 2)) / (_totalItemsWidth - ActualButtonWidth)
                Else
                    percentage = (x - (ActualButtonWidth / 2)) / (_totalItemsWidth - ActualButtonWidth)
                End If
            End If
        Else

            ' This is the version that directly addresses a position, not a slide
            If x <= ActualButtonWidth / 2 + 1 Then
                percentage = 0
            ElseIf x >= _totalItemsWidth - (ActualButtonWidth / 2 + 1) Then
                percentage = 1
            Else
                ' Left-edge offset over the scrollable span: 5 items of 100 give 200/400 = 0.5 for
                ' the third. Offsets within about half a button of either end snap to 0 or 1.
                percentage = x / (_totalItemsWidth - ActualButtonWidth)
            End If
        End If

        ' Scrolls only when items overflow: a total of 500 in a 480 control at 0.5 gives _left
        ' -10. When items fit, the strip stays flush left.
        If _totalItemsWidth > Me.Width Then
            _left = (-1 * (percentage * (_totalItemsWidth - Me.Width)))  ' only slide if 
        Else
            _left = 0
        End If

        ' The center is in backing coordinates, not screen: 0.5 * (500-100) + 50 = 250, the middle
        ' of the third item.
        _highlightCenter = percentage * (_totalItemsWidth - ActualButtonWidth) + ActualButtonWidth / 2

    End Sub

#End Region

    ''' <summary>
    ''' Draw everything back to the backing image and then return it.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        ' These Static locals persist per instance between paints.
        Static BackingWidth As Integer = 0
        Static BackingHeight As Integer = 0
        Static Backing As Bitmap = Nothing
        Static SBrushBackColor As New SolidBrush(Me.BackColor)

        ' -------------------------------------
#Region "Paint Backing"
        ' -------------------------------------
        Dim requiredWidth As Integer
        Dim rectHighlight As New Rectangle
        ' The backing is at least the control width, so it covers the client area even when items
        ' do not fill it.
        If _totalItemsWidth < Me.Width Then
            requiredWidth = Me.Width
        Else
            requiredWidth = _totalItemsWidth
        End If

        ' Rebuilt only when the needed size changes. CalculatePositions then recenters on the
        ' selected item, dropping any drag position.
        If Backing Is Nothing OrElse requiredWidth <> BackingWidth OrElse Me.Height <> BackingHeight Then
            ' Redraw the background. Ought to only occur when resizing.
            BackingWidth = requiredWidth
            BackingHeight = Me.Height
            If Backing IsNot Nothing Then
                Backing.Dispose()
            End If
            Backing = New Bitmap(BackingWidth, BackingHeight)
            CalculatePositions() ' modifies _left and _highlightCenter
        End If

        Dim g As Graphics = Graphics.FromImage(Backing)
        ' Paint the background to the backing
        g.FillRectangle(SBrushBackColor, 0, 0, BackingWidth, BackingHeight)

        ' When disabled, only the background is drawn and click rectangles keep their last values.
        If Me.Enabled Then
            ' Figure out how to draw the selected button and then draw it
            rectHighlight.X = _highlightCenter - ActualButtonWidth / 2
            rectHighlight.Width = ActualButtonWidth
            rectHighlight.Y = 0
            rectHighlight.Height = Me.Height


            ' Paint the selected background, if available
            If _selectedButtonBackground IsNot Nothing Then
                g.DrawImage( _
                    _selectedButtonBackground, _
                    rectHighlight, _
                    New Rectangle(0, 0, _selectedButtonBackground.Width, _selectedButtonBackground.Height), GraphicsUnit.Pixel)
            End If

            ' Draw the items
            If _items IsNot Nothing Then

                Dim x As Integer
                x = 0
                For Each sbsi As iSlidingButtonStripItem In _items
                    If Not sbsi.Visible Then Continue For

                    Dim rectangle As New Rectangle
                    rectangle.Y = 0
                    rectangle.X = x
                    rectangle.Height = Me.Height
                    rectangle.Width = ActualButtonWidth

                    If _mouseIsDown AndAlso _allowedToSlide Then
                        ' Highlight any item that the mouse is currently sliding over
                        sbsi.DrawSlidingButtonStripItem(g, rectangle, sbsi Is _lastSlideItem)
                    Else
                        ' Highlight the currently selected item
                        sbsi.DrawSlidingButtonStripItem(g, rectangle, sbsi Is _selectedItem)
                    End If

                    ' Save off the click rectangle
                    rectangle.X += _left
                    ' Stored shifted by _left into control coordinates for the mouse handlers.
                    ' They only change when painted, so hit tests use the positions from the last
                    ' paint.
                    sbsi.ClickRectangle = rectangle
                    x += ActualButtonWidth
                Next

                ' Draw and REDRAW anything that needs to be on top so it won't get obscured
                ' by other items
                x = 0
                ' A second pass draws overlays after every item so no neighbour covers them. The
                ' overlay goes at the moving highlight, not at the item's slot.
                For Each sbsi In _items
                    If Not sbsi.Visible Then Continue For

                    Dim rectangle As New Rectangle
                    rectangle.Y = 0
                    rectangle.X = x
                    rectangle.Height = Me.Height
                    rectangle.Width = ActualButtonWidth

                    If _mouseIsDown AndAlso _allowedToSlide Then
                        ' Highlight any item that the mouse is currently sliding over
                        If sbsi Is _lastSlideItem Then
                            sbsi.DrawSlidingButtonStripItemOverlay(g, rectHighlight)
                        End If
                    Else
                        ' Highlight the currently selected item
                        If sbsi Is _selectedItem Then
                            sbsi.DrawSlidingButtonStripItemOverlay(g, rectHighlight)
                        End If
                    End If

                    ' Save off the click rectangle
                    rectangle.X += _left
                    x += ActualButtonWidth
                Next
            End If
        End If

        g.Dispose()

#End Region
        ' -------------------------------------

        ' Draw the background buffer to the screen
        e.Graphics.DrawImage(Backing, _left, 0)

    End Sub

    ''' <summary>
    ''' Left empty because the backing bitmap covers the whole client area, so erasing first would
    ''' only add a flash.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub

    Public Property Items() As IEnumerable(Of iSlidingButtonStripItem)
        Get
            Return _items
        End Get
        Set(ByVal value As IEnumerable(Of iSlidingButtonStripItem))
            ' Kept as given and enumerated again on every use. If it yields new objects each time,
            ' the Is comparisons against the selection fail.
            _items = value
            If _items IsNot Nothing Then
                For Each sbsi As iSlidingButtonStripItem In _items
                    If Not sbsi.Visible Then Continue For
                    ' Selecting the first visible item also calls its OnItemSelected.
                    SelectedItem = sbsi
                    Exit For
                Next
            End If
            ' Refresh paints at once, so click rectangles exist before the first input.
            Me.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Allows you to recenter the screen on the selected item without firing the raise 
    ''' event. Mostly included as a function to help in debugging to avoid firing the event.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResnapToCurrentIndex()
        If _selectedItem IsNot Nothing Then
            SnapToItem(_selectedItem, False)
            InvalidateSmart()
        End If

    End Sub

    ''' <summary>
    ''' Causes a refresh event to be fired off soon unless you call it repeatedly
    ''' over and over again. Otherwise only the final instance does anything.
    ''' This saves resources and prevents application crashes when we spam the screen
    ''' with too many invalidates from a single thread.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub InvalidateSmart()

        ' Enabling a timer that is already running does not restart it, so a burst of calls
        ' becomes one Invalidate about 10 ms after the first.
        TimerInvalidate.Enabled = True

    End Sub

    Private Sub TimerInvalidate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerInvalidate.Tick

        ' Disabled first so the timer fires only once per burst.
        TimerInvalidate.Enabled = False
        Invalidate()

    End Sub

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)

        ' Invalidate the backing as we've resized the control
        CalculatePositions() ' modifies _left and _highlightCenter
        Invalidate()
        MyBase.OnResize(e)

    End Sub


End Class
