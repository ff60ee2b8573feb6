''' <summary>
''' Draws a line item in the ManagedList list
''' </summary>
''' <remarks></remarks>
Public Interface iPrettyListItem

    ''' <summary>
    ''' Trueq if the list item is currently selected
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property IsSelected() As Boolean

    ''' <summary>
    ''' Populates Click Reactangle with the rectangle for this item
    ''' Must be filled in during the draw PRettyListItem function
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ClickRectangle() As Rectangle

    ' Lets the list filter from fields that might not actually be on the screen
    Default ReadOnly Property FilterIsIncluded(ByVal filter As String) As Boolean

    ''' <summary>
    ''' Called to figure out how much height on the screen will be required by this
    ''' List Item
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="dpiFactor">Scale factor so that you can try to play well with other monitors</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function DrawPrettyListItemHeight(ByVal g As Graphics, ByVal dpiFactor As Single) As Integer

    ''' <summary>
    ''' This item should draw itself to the screen
    ''' </summary>
    ''' <param name="g">Graphics context to draw with</param>
    ''' <param name="dpiFactor">Scale factor so that you can try to play well with others</param>
    ''' <param name="rect">The area in which to draw (already scaled)</param>
    ''' <param name="isAlternate">True if this item is the alternate color: Use the isAlternate
    ''' property to alternated background color every other line</param>
    ''' <remarks></remarks>
    Sub DrawPrettyListItem(ByVal g As Graphics, ByVal dpiFactor As Single, ByVal colors As PrettyList.ListColors, ByVal rect As Rectangle, ByVal isAlternate As Boolean)

    ''' <summary>
    ''' The user has clicked upon this item. Manage accordingly.
    ''' </summary>
    ''' <remarks></remarks>
    Sub OnMouseClick()

    ''' <summary>
    ''' The user has been long-holding the mouse on this item. Manage accordingly.
    ''' </summary>
    ''' <remarks></remarks>
    Sub OnMouseLongClick()

    ''' <summary>
    ''' The user has pushed the mouse down but cases do not apply
    ''' </summary>
    ''' <remarks></remarks>
    Sub OnMouseDown()

    ''' <summary>
    ''' The user has released the mouse up but cases do not apply
    ''' </summary>
    ''' <remarks></remarks>
    Sub OnMouseUp()

    ''' <summary>
    ''' The user has scrolls enough to cancel the mouseclick/long click registration
    ''' </summary>
    ''' <remarks></remarks>
    Sub OnMouseScroll()

End Interface
