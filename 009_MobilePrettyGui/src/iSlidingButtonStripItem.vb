''' <summary>
''' Button strip for SlidingButtonStrip
''' </summary>
''' <remarks></remarks>
Public Interface iSlidingButtonStripItem

    ''' <summary>
    ''' Set by SlidingButtonStrip on every paint in control coordinates, already shifted by the
    ''' scroll offset, and read back for hit testing.
    ''' </summary>
    Property ClickRectangle() As Rectangle

    Property Name() As String
    ''' <summary>
    ''' Hidden items take no slot, cannot be selected, and are skipped in hit tests and offsets.
    ''' </summary>
    Property Visible() As Boolean
    Default ReadOnly Property ActivatedFloatingIcon(ByVal rect As Rectangle) As Bitmap

    ''' <summary>
    ''' Draws the standard icon
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="rect"></param>
    ''' <param name="isHighlighted"></param>
    ''' <remarks></remarks>
    Sub DrawSlidingButtonStripItem(ByVal g As Graphics, ByVal rect As Rectangle, ByVal isHighlighted As Boolean)

    ''' <summary>
    ''' Draws the overlying icon (typically of plastic or glass)
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="rect"></param>
    ''' <remarks></remarks>
    Sub DrawSlidingButtonStripItemOverlay(ByVal g As Graphics, ByVal rect As Rectangle)

    ''' <summary>
    ''' Figure out what happens when the user selects this item
    ''' </summary>
    ''' <remarks></remarks>
    Sub OnItemSelected()

    Sub OnMouseUp()
    Sub OnMouseDown()
    Sub OnMouseEnter()
    Sub OnMouseLeave()

End Interface
