' Adapts a named view index to the sliding button strip. It paints a chosen source rectangle of a
' main bitmap as the button face, and a chosen rectangle of a highlight bitmap as the overlay.
' When the strip selects it, it raises SwitchToViewIndex with its stored index. It has no floating
' icon, ignores mouse callbacks, and just stores the click rectangle and visibility for the strip
' to read.
Imports Microsoft.VisualBasic.Strings

Public Class BottomStripButton
    Implements MobilePrettyGui.iSlidingButtonStripItem

    Private _name As String
    Private _visible As Boolean
    ''' <summary>
    ''' Only stored and returned through ClickRectangle; nothing in this class reads it for drawing
    ''' or hit testing.
    ''' </summary>
    Private _clickRectangle As Rectangle

    Private _mainBitmap As Bitmap
    Private _mainBitmapRectangle As Rectangle
    Private _highlightBitmap As Bitmap
    Private _highlightBitmapRectangle As Rectangle

    ''' <summary>
    ''' Index passed to SwitchToViewIndex listeners; ViewIndexIndex can change it after
    ''' construction, and the next selection reports the new value.
    ''' </summary>
    Private _ViewIndexIndex As Integer

    ''' <summary>
    ''' Raised only from OnItemSelected, so listeners change the view only when the strip selects
    ''' this item.
    ''' </summary>
    Public Event SwitchToViewIndex(ByVal index As Integer)

    ''' <summary>
    ''' Each rectangle is the part of its bitmap that is drawn. The button starts hidden until
    ''' Visible is set.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal viewIndex As Integer, ByVal mainBitmap As Bitmap, ByVal mainBitmapRectangle As Rectangle, ByVal highlightBitmap As Bitmap, ByVal highlightBitmapRectangle As Rectangle)
        Me._name = name
        Me._ViewIndexIndex = viewIndex
        Me._mainBitmap = mainBitmap
        Me._mainBitmapRectangle = mainBitmapRectangle
        Me._highlightBitmap = highlightBitmap
        Me._highlightBitmapRectangle = highlightBitmapRectangle
    End Sub

    Public ReadOnly Property MainBitmap() As Bitmap
        Get
            Return Me._mainBitmap
        End Get
    End Property

    Public ReadOnly Property HighlightBitmap() As Bitmap
        Get
            Return Me._highlightBitmap
        End Get
    End Property

#Region "iSlidingButtonStripItem Members"

    Public Property Name() As String Implements Global.MobilePrettyGui.iSlidingButtonStripItem.Name
        Get
            Return Me._name
        End Get
        Set(ByVal value As String)
            Me._name = value
        End Set
    End Property

    ''' <summary>
    ''' Always Nothing whatever rectangle is passed, so no floating icon is available while this
    ''' item is activated.
    ''' </summary>
    Public ReadOnly Property ActivatedFloatingIcon(ByVal rect As System.Drawing.Rectangle) As System.Drawing.Bitmap Implements Global.MobilePrettyGui.iSlidingButtonStripItem.ActivatedFloatingIcon
        Get
            Return Nothing
        End Get
    End Property

    Public Property ClickRectangle() As System.Drawing.Rectangle Implements Global.MobilePrettyGui.iSlidingButtonStripItem.ClickRectangle
        Get
            Return Me._clickRectangle
        End Get
        Set(ByVal value As System.Drawing.Rectangle)
            Me._clickRectangle = value
        End Set
    End Property

    Public Property ViewIndexIndex() As Integer
        Get
            Return Me._ViewIndexIndex
        End Get
        Set(ByVal value As Integer)
            Me._ViewIndexIndex = value
        End Set
    End Property

    ''' <summary>
    ''' isHighlighted is not consulted; the face is the same either way. GDI+ scales the source
    ''' rectangle into rect, so a 40x40 source drawn into an 80x80 rect is doubled. If no main
    ''' bitmap was given, nothing is drawn.
    ''' </summary>
    Public Sub DrawSlidingButtonStripItem(ByVal g As System.Drawing.Graphics, ByVal rect As System.Drawing.Rectangle, ByVal isHighlighted As Boolean) Implements Global.MobilePrettyGui.iSlidingButtonStripItem.DrawSlidingButtonStripItem
        If Me._mainBitmap IsNot Nothing Then
            g.DrawImage(Me._mainBitmap, rect, Me._mainBitmapRectangle, GraphicsUnit.Pixel)
        End If
    End Sub

    ''' <summary>
    ''' Same scaling rule as the face, using the highlight bitmap and its own source rectangle;
    ''' skipped when no highlight bitmap was given.
    ''' </summary>
    Public Sub DrawSlidingButtonStripItemOverlay(ByVal g As System.Drawing.Graphics, ByVal rect As System.Drawing.Rectangle) Implements Global.MobilePrettyGui.iSlidingButtonStripItem.DrawSlidingButtonStripItemOverlay
        If Me._highlightBitmap IsNot Nothing Then
            g.DrawImage(Me._highlightBitmap, rect, Me._highlightBitmapRectangle, GraphicsUnit.Pixel)
        End If
    End Sub

    Public Sub OnItemSelected() Implements Global.MobilePrettyGui.iSlidingButtonStripItem.OnItemSelected
        ' Raised synchronously, so handlers run before the strip's selection call returns.
        RaiseEvent SwitchToViewIndex(Me._ViewIndexIndex)

    End Sub

    Public Sub OnMouseDown() Implements Global.MobilePrettyGui.iSlidingButtonStripItem.OnMouseDown
        'do nothing
    End Sub

    Public Sub OnMouseEnter() Implements Global.MobilePrettyGui.iSlidingButtonStripItem.OnMouseEnter
        'do nothing
    End Sub

    Public Sub OnMouseLeave() Implements Global.MobilePrettyGui.iSlidingButtonStripItem.OnMouseLeave
        'do nothing
    End Sub

    Public Sub OnMouseUp() Implements Global.MobilePrettyGui.iSlidingButtonStripItem.OnMouseUp
        'do nothing
    End Sub

#End Region

    ''' <summary>
    ''' Setting it does not redraw anything, so callers resnap the strip afterwards.
    ''' </summary>
    Public Property Visible() As Boolean Implements Global.MobilePrettyGui.iSlidingButtonStripItem.Visible
        Get
            Return Me._visible
        End Get
        Set(ByVal value As Boolean)
            Me._visible = value
        End Set
    End Property
End Class
