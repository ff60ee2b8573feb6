' Represents one row of a library list that the pretty-list control draws, either by handing off
' to a linked playlist entry or by painting its own background, optional thumbnail and two text
' rows. Brushes are shared by all entries and rebuilt in SetColors only when a list color changes,
' while the row height is measured once and cached in _height until the title, subtext or linked
' entry changes. Mouse callbacks set the selected flag that picks the brush set at draw time. A
' thumbnail lookup is prepared by setting Variables, calling SetThumbnailQueryWhere, then reading
' ThumbnailQuery together with ThumbnailParameters.
Imports NorveTec.DalraLin.Themes
Imports MobilePrettyGui

Namespace Library
Public Class LibraryEntry : Implements iPrettyListItem, ICloneable, IDisposable

#Region "Membervars"
    ''' <summary>
    ''' Set by the list and passed on to the linked playlist entry before it draws or measures.
    ''' </summary>
    Private _clickRect As Rectangle = Rectangle.Empty
    Private _isSelected As Boolean = False

    ''' <summary>
    ''' When set, drawing, height measurement and filtering are all delegated to this entry instead
    ''' of being done here.
    ''' </summary>
    Private _avplRef As Playlists.AVPLPlaylistEntry = Nothing
#End Region


#Region "Constructor/decons"
    ''' <summary>
    ''' Creates a new LibrarEntry
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Creates a new LibraryEntry from an existing one
    ''' </summary>
    ''' <param name="le"></param>
    Public Sub New(ByVal le As LibraryEntry)
        Me.New()

        ' Thumbnail, linked entry and strings are copied by reference, so a clone and its source
        ' hold the same Bitmap object.
        _clickRect = le._clickRect
        _isSelected = le._isSelected

        _avplRef = le._avplRef
        _thumbnail = le._thumbnail
        _text = le._text
        _subtext = le._subtext
        _ableToQueue = le._ableToQueue
        _submenuKey = le._submenuKey

        ' The list, when set, is copied so a clone can change its own variables. The pairs are
        ' value types, so they are copied too.
        If le.Variables IsNot Nothing Then _variables = New List(Of KeyValuePair(Of String, String))(le.Variables)
    End Sub

#End Region


#Region "Prettylist related stuff"
    ''' <summary>
    ''' Colors the shared brushes were last built from; SetColors compares against it to decide
    ''' which brushes to rebuild.
    ''' </summary>
    Private Shared slc As PrettyList.ListColors

    Private Shared sbrBg As Brush = Nothing
    Private Shared sbrBgA As Brush = Nothing
    Private Shared sbrBgS As Brush = Nothing
    Private Shared sbrFg As Brush = Nothing
    Private Shared sbrFg2 As Brush = Nothing
    Private Shared sbrHL As Brush = Nothing
    Private Shared sbrFgS As Brush = Nothing

    ''' <summary>
    ''' All brushes start as Nothing, so the first SetColors call builds every brush whatever these
    ''' placeholder colors are.
    ''' </summary>
    Shared Sub New()
        slc.BackgroundColor = Color.Black
        slc.BackgroundColorAlternate = Color.Black
        slc.BackgroundColorSelected = Color.Black
        slc.NavigationFrameColor = Color.Black
        slc.TextColor1 = Color.Black
        slc.TextColor2 = Color.Black
        slc.TextColor3 = Color.Black
        slc.TextcolorSelected = Color.Black
    End Sub

    ''' <summary>
    ''' Sets the colors that are if we are to used custom colors
    ''' </summary>
    ''' <param name="lc"></param>
    Public Shared Sub SetColors(ByVal lc As PrettyList.ListColors)
        ' Each brush is replaced only if missing or its color changed, and the old one is disposed
        ' first; since SetColors runs on every draw, this keeps repaints from allocating brushes.
        If sbrBg Is Nothing OrElse slc.BackgroundColor <> lc.BackgroundColor Then
            If sbrBg IsNot Nothing Then sbrBg.Dispose()
            sbrBg = New SolidBrush(lc.BackgroundColor)
        End If
        If sbrBgA Is Nothing OrElse slc.BackgroundColorAlternate <> lc.BackgroundColorAlternate Then
            If sbrBgA IsNot Nothing Then sbrBgA.Dispose()
            sbrBgA = New SolidBrush(lc.BackgroundColorAlternate)
        End If
        If sbrBgS Is Nothing OrElse slc.BackgroundColorSelected <> lc.BackgroundColorSelected Then
            If sbrBgS IsNot Nothing Then sbrBgS.Dispose()
            sbrBgS = New SolidBrush(lc.BackgroundColorSelected)
        End If
        If sbrBgS Is Nothing OrElse slc.BackgroundColorSelected <> lc.BackgroundColorSelected Then
            If sbrBgS IsNot Nothing Then sbrBgS.Dispose()
            sbrBgS = New SolidBrush(lc.BackgroundColorSelected)
        End If
        If sbrFg Is Nothing OrElse slc.TextColor1 <> lc.TextColor1 Then
            If sbrFg IsNot Nothing Then sbrFg.Dispose()
            sbrFg = New SolidBrush(lc.TextColor1)
        End If
        If sbrFg2 Is Nothing OrElse slc.TextColor2 <> lc.TextColor2 Then
            If sbrFg2 IsNot Nothing Then sbrFg2.Dispose()
            sbrFg2 = New SolidBrush(lc.TextColor2)
        End If
        If sbrHL Is Nothing OrElse slc.TextColor3 <> lc.TextColor3 Then
            If sbrHL IsNot Nothing Then sbrHL.Dispose()
            sbrHL = New SolidBrush(lc.TextColor3)
        End If
        If sbrFgS Is Nothing OrElse slc.TextcolorSelected <> lc.TextcolorSelected Then
            If sbrFgS IsNot Nothing Then sbrFgS.Dispose()
            sbrFgS = New SolidBrush(lc.TextcolorSelected)
        End If

        ' Stored last, after the comparisons above have used the previous colors.
        slc = lc
    End Sub
#End Region


#Region "Properties"
    Public Property AVPLRef() As Playlists.AVPLPlaylistEntry
        Get
            Return _avplRef
        End Get
        Set(ByVal Value As Playlists.AVPLPlaylistEntry)
            _avplRef = Value

            ' A reset to -1 makes DrawPrettyListItemHeight measure again on its next call.
            _height = -1
        End Set
    End Property

    ''' <summary>
    ''' The thumbnail of the medium
    ''' </summary>
    ''' <remarks>Can be nothing</remarks>
    Private _thumbnail As Bitmap = Nothing
    Public Property Thumbnail() As Bitmap
        Get
            Return _thumbnail
        End Get
        Set(ByVal value As Bitmap)
            ' The entry owns its bitmap: replacing it disposes the previous one, so callers must
            ' not keep using the old bitmap after assigning a new one.
            If _thumbnail IsNot Nothing Then
                _thumbnail.Dispose()
                _thumbnail = Nothing
            End If
            _thumbnail = value
        End Set
    End Property

    ''' <summary>
    ''' The title (First row)
    ''' </summary>
    ''' <remarks></remarks>
    Private _text As String = ""
    Public Property Text() As String
        Get
            Return _text
        End Get
        Set(ByVal Value As String)
            _text = Value

            _height = -1
        End Set
    End Property

    ''' <summary>
    ''' The subtext (2. row)
    ''' </summary>
    ''' <remarks></remarks>
    Private _subtext As String = ""
    Public Property Subtext() As String
        Get
            Return _subtext
        End Get
        Set(ByVal Value As String)
            _subtext = Value

            _height = -1
        End Set
    End Property

    ''' <summary>
    ''' Can we queue this item
    ''' </summary>
    ''' <remarks>-> Should display a queue icon</remarks>
    Private _ableToQueue As Boolean = False
    Public Property AbleToQueue() As Boolean
        Get
            Return _ableToQueue
        End Get
        Set(ByVal Value As Boolean)
            _ableToQueue = Value
        End Set
    End Property

    ''' <summary>
    ''' Should we enter a submenu when this entry is clicked?
    ''' </summary>
    ''' <remarks></remarks>
    Private _submenuKey As String = ""
    Public Property SubmenuKey() As String
        Get
            Return _submenuKey
        End Get
        Set(ByVal Value As String)
            _submenuKey = Value
        End Set
    End Property

    ''' <summary>
    ''' <para>Variables, to made substituions (format %VAR%=VALUE)</para>
    ''' </summary>
    ''' <remarks>Can be nothing</remarks>
    Private _variables As List(Of KeyValuePair(Of String, String)) = Nothing
    Public Property Variables() As List(Of KeyValuePair(Of String, String))
        Get
            Return _variables
        End Get
        Set(ByVal value As List(Of KeyValuePair(Of String, String)))
            _variables = value
        End Set
    End Property

    ''' <summary>
    ''' The query to search a thumbnail
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ThumbnailQuery() As String
        Get
            ' Returns Nothing when no usable where clause was kept. With two items the result is
            ' the fixed SELECT prefix followed by clause 0, " AND ", clause 1.
            If _thumbnailWhere IsNot Nothing AndAlso _thumbnailWhere.Count > 0 Then
                Dim sb As String = "SELECT TOP(1) FilePath FROM FileLibrary WHERE "
                For i As Integer = 0 To _thumbnailWhere.Count - 1
                    If i > 0 Then sb &= " AND "
                    sb &= _thumbnailWhere.SQLCEWhereClause(i)
                Next

                Return sb
            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Parameters come back in the same index order as the clauses in ThumbnailQuery, so both must
    ''' be read from the same clause and used together.
    ''' </summary>
    Public ReadOnly Property ThumbnailParameters() As List(Of Data.SqlServerCe.SqlCeParameter)
        Get
            If _thumbnailWhere IsNot Nothing AndAlso _thumbnailWhere.Count > 0 Then
                Dim spr As New List(Of Data.SqlServerCe.SqlCeParameter)
                For i As Integer = 0 To _thumbnailWhere.Count - 1
                    spr.Add(_thumbnailWhere.SQLCEParameter(i))
                Next

                Return spr
            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' A where clause that made it possible to select a valid thumbnail
    ''' </summary>
    ''' <remarks>Can be nothing</remarks>
    Private _thumbnailWhere As DalraLinDB.WhereClause = Nothing
    ''' <summary>
    ''' Variables must be set before this call, because the loop below iterates it directly. The
    ''' passed clause is changed in place: its values are edited and items are removed.
    ''' </summary>
    Public Sub SetThumbnailQueryWhere(ByVal where As DalraLinDB.WhereClause)
        ' First substritute the variables
        Dim whereToRemove As New List(Of DalraLinDB.WhereClause.WhereItem)
        For Each wi As DalraLinDB.WhereClause.WhereItem In where.WhereItems
            ' Placeholders are written in braces. For example "{artist}" becomes "{ARTIST}", and a
            ' variable with key "artist" and value "Queen" replaces it with "Queen"; substituted
            ' values keep their own case.
            wi.ValueString = wi.ValueString.ToUpper()

            Dim varName As String
            For Each vKV As KeyValuePair(Of String, String) In _variables
                varName = "{" & vKV.Key.ToUpper() & "}"
                wi.ValueString = wi.ValueString.Replace(varName, vKV.Value)
            Next

            ' A brace still present means a placeholder had no matching variable, so the item
            ' cannot be queried; for example "{GENRE}" with no GENRE variable is dropped.
            If wi.ValueString.Contains("{") OrElse wi.ValueString.Contains("}") Then
                whereToRemove.Add(wi)
            End If
        Next

        ' Then remove the unvalid where clauses
        For Each wi As DalraLinDB.WhereClause.WhereItem In whereToRemove
            where.WhereItems.Remove(wi)
        Next

        ' Apply the result where
        If where.Count > 0 Then
            ' If every item was dropped, any earlier clause stays in place.
            _thumbnailWhere = where
        End If
    End Sub

    ''' <summary>
    ''' The rectangle where the item is clickable
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ClickRectangle() As Rectangle Implements iPrettyListItem.ClickRectangle
        Get
            Return _clickRect
        End Get
        Set(ByVal Value As Rectangle)
            _clickRect = Value
        End Set
    End Property

    ''' <summary>
    ''' Whether this represents a playlist or a media file
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property IsPlaylist() As Boolean
        Get
            ' True for any non-empty path; Nothing and "" both mean a media file.
            Return _playlistPath IsNot Nothing AndAlso _playlistPath.Length > 0
        End Get
    End Property

    ''' <summary>
    ''' The path to the playlist file
    ''' </summary>
    ''' <remarks>Can be empty</remarks>
    Private _playlistPath As String = String.Empty
    Public Property PlaylistPath() As String
        Get
            Return _playlistPath
        End Get
        Set(ByVal Value As String)
            _playlistPath = Value
        End Set
    End Property
#End Region


#Region "Draw"

    ''' <summary>
    ''' Each entry has its own fonts, released in Dispose; _height -1 means not yet measured.
    ''' </summary>
    Private ReadOnly _rf As New Font("Tahoma", 9.0F, FontStyle.Regular)
    Private ReadOnly _bf As New Font("Tahoma", 10.0F, FontStyle.Bold)
    Private _height As Integer = -1

    Public Sub DrawPrettyListItem(ByVal g As System.Drawing.Graphics, ByVal dpiFactor As Single, ByVal colors As PrettyList.ListColors, ByVal rect As System.Drawing.Rectangle, ByVal isAlternate As Boolean) Implements iPrettyListItem.DrawPrettyListItem
        ' Called on every draw so the shared brushes follow the list's current colors.
        SetColors(colors)

        If _avplRef IsNot Nothing Then
            ' Selection and click area are copied across on each draw because the list updates
            ' them only on this object.
            _avplRef.IsSelected = _isSelected
            _avplRef.ClickRectangle = _clickRect

            _avplRef.DrawPrettyListItem(g, dpiFactor, colors, rect, isAlternate)
            Exit Sub
        End If

        Dim bgBrush As Brush
        Dim bgBrushA As Brush
        Dim fgBrush As Brush
        Dim fgBrush2 As Brush
        Dim fgBrushHL As Brush

        ' While selected, both background brushes and all text brushes use the selected colors, so
        ' alternate striping and the highlight color disappear for that row.
        If _isSelected Then
            bgBrush = sbrBgS
            bgBrushA = sbrBgS
            fgBrush = sbrFgS
            fgBrush2 = sbrFgS
            fgBrushHL = sbrFgS
        Else
            bgBrush = sbrBg
            bgBrushA = sbrBgA
            fgBrush = sbrFg
            fgBrush2 = sbrFg2
            fgBrushHL = sbrHL
        End If


        ' Measure the text
        Dim sTextSize As SizeF = g.MeasureString(_text, _bf)
        Dim stxtSizeSub As SizeF = g.MeasureString(_subtext, _rf)
        ' Vertical offset that centers the title and subtext block in the row. Example: row height
        ' 50, title 16, subtext 14, factor 1 gives (50 − 32) / 2 = 9.
        Dim height As Integer = CInt(((rect.Height - (sTextSize.Height + stxtSizeSub.Height + (2 * dpiFactor))) / 2))

        ' Draw the background
        g.FillRectangle(CType(IIf(isAlternate, bgBrushA, bgBrush), Brush), rect)

        Dim xOffset As Integer = 0

        ' Draw the thumbnail
        If NorveTec.DalraLin.Playlists.AVPLPlaylistEntry.AlbumArtListDisplayMode <> 0 Then
            Dim thumbHeight As Integer = CInt(rect.Height - (4 * dpiFactor))
            Dim thumbWidth As Integer
            Dim heightOffset As Integer = 0

            ' Do we have a valid thumbnail?
            If _thumbnail IsNot Nothing Then
                ' The image is drawn thumbHeight wide, and this value is its drawn height, kept to
                ' the bitmap's aspect ratio. Example: row 50, factor 1 gives 46; a 100×50 bitmap
                ' gives 46 / 100 × 50 = 23, and with _height 50 the offset is (50 − 23) >> 1 = 13.
                thumbWidth = CInt(((thumbHeight) / _thumbnail.Width) * _thumbnail.Height)
                If thumbWidth < _height Then heightOffset = (_height - thumbWidth) >> 1

                g.DrawImage(_thumbnail, New Rectangle(CInt(rect.X + (2 * dpiFactor)), rect.Y + heightOffset, thumbHeight, thumbWidth), New Rectangle(0, 0, _thumbnail.Width, _thumbnail.Height), GraphicsUnit.Pixel)

                ' Add the offset
                xOffset = CInt(rect.Height + (2 * dpiFactor))
            Else
                ' Add the offset
                If NorveTec.DalraLin.Playlists.AVPLPlaylistEntry.AlbumArtListDisplayMode = DalraLin.Playlists.AVPLPlaylistEntry.AlbumArtListDisplayModeEnum.AlwaysIndent Then
                    ' Rows without a thumbnail get the same indent so their text lines up with
                    ' rows that have one.
                    xOffset = CInt(rect.Height + (2 * dpiFactor))
                End If
            End If
        End If

        ' Do the text
        If Playlists.AVPLPlaylistEntry.SearchTerm.Length > 0 Then
            ' With an active search term, the normal and highlight brushes are passed so the
            ' matching parts can be drawn differently.
            Playlists.AVPLPlaylistEntry.DrawHighlight(_text, _bf, fgBrush, fgBrushHL, g, CInt(rect.X + xOffset), CInt(rect.Y + height))
            Playlists.AVPLPlaylistEntry.DrawHighlight(_subtext, _rf, fgBrush2, fgBrushHL, g, CInt(rect.X + xOffset), CInt(rect.Y + height + sTextSize.Height + (2 * dpiFactor)))
        Else
            g.DrawString(_text, _bf, fgBrush, CInt(rect.X + xOffset), CInt(rect.Y + height))
            ' The subtext row sits below the measured title height plus a gap scaled by the
            ' factor.
            g.DrawString(_subtext, _rf, fgBrush2, CInt(rect.X + xOffset), rect.Y + height + sTextSize.Height + (2 * dpiFactor))
        End If
    End Sub

    Public Function DrawPrettyListItemHeight(ByVal g As System.Drawing.Graphics, ByVal dpiFactor As Single) As Integer Implements iPrettyListItem.DrawPrettyListItemHeight
        ' The height is computed once and reused until a setter resets _height to -1.
        If _height < 0 Then
            If _avplRef IsNot Nothing Then
                _avplRef.IsSelected = _isSelected
                _avplRef.ClickRectangle = _clickRect

                _height = _avplRef.DrawPrettyListItemHeight(g, dpiFactor)
            Else
                ' Measuring "Pp", which has both an ascender and a descender, gives the same
                ' height for every entry whatever its text. Example: 16 + 14 + 6 at factor 1 gives
                ' 36.
                Dim stextSize As SizeF = g.MeasureString("Pp", _bf)
                Dim stxtSizeSub As SizeF = g.MeasureString("Pp", _rf)
                _height = CInt(stextSize.Height + stxtSizeSub.Height + (6 * dpiFactor))
            End If
        End If

        Return _height
    End Function

#End Region

    Public Property IsSelected() As Boolean Implements iPrettyListItem.IsSelected
        Get
            Return _isSelected
        End Get
        Set(ByVal Value As Boolean)
            _isSelected = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the entry's text is uppercased before Contains, so callers must pass an uppercase
    ''' filter for matching to ignore case.
    ''' </summary>
    Public ReadOnly Property FilterIsIncluded(ByVal filter As String) As Boolean Implements iPrettyListItem.FilterIsIncluded
        Get
            ' Are we a collection of entries?
            If AVPLRef IsNot Nothing Then Return AVPLRef.FilterIsIncluded(filter)

            ' Does the artist contain the filter?
            If _text.ToUpper().Contains(filter) Then Return True

            ' Album contains filter?
            If _subtext.ToUpper().Contains(filter) Then Return True

            Return False
        End Get
    End Property

    Public Sub OnMouseClick() Implements iPrettyListItem.OnMouseClick
        ' Only OnMouseDown selects; this and the other handlers clear it, so the selected look
        ' lasts only while the row is pressed.
        _isSelected = False
    End Sub

    Public Sub OnMouseLongClick() Implements iPrettyListItem.OnMouseLongClick
        _isSelected = False
    End Sub

    Public Sub OnMouseDown() Implements iPrettyListItem.OnMouseDown
        _isSelected = True
    End Sub

    Public Sub OnMouseUp() Implements iPrettyListItem.OnMouseUp
        _isSelected = False
    End Sub

    Public Sub OnMouseScroll() Implements iPrettyListItem.OnMouseScroll
        _isSelected = False
    End Sub


#Region "Clone dispose"
    ''' <summary>
    ''' Returns a clone of the current LibraryEntry
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Goes through the copy constructor, so the clone gets its own Variables list but shares
        ' the thumbnail bitmap with the source.
        Return (New LibraryEntry(Me))
    End Function

    Private disposedValue As Boolean = False        ' To detect redundant calls

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' Only the thumbnail and this entry's fonts are released; the shared brushes are used
            ' by all entries and are not touched here.
            If disposing Then
                If _thumbnail IsNot Nothing Then
                    _thumbnail.Dispose()
                    _thumbnail = Nothing
                End If
                _rf.Dispose()
                _bf.Dispose()
            End If
        End If

        ' Set even when disposing is False, so a later call with True releases nothing.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Suppresses finalization, since all cleanup has already run through Dispose(True).
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

End Class
End Namespace
