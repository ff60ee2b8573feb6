' Models one playlist row, which can be a local file, a network stream or a saved search ("meta")
' entry, and draws that row in a PrettyList. The entry type decides what Text and Subtext show,
' how Equals matches two entries and the letter used when sorting. Shared properties hold the
' search term, the playing entry and the album-art mode for every row. SetColors caches shared
' brushes, and each draw call runs SetColors first. Stream entries can reload their URL list from
' a PLS playlist over HTTP and move a chosen URL to the front.
#Region "Using directives"
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Xml.Serialization

Imports MobilePrettyGui
#End Region

''' <summary>
''' The constructor hands out a creation index that serves as the hash code and as the last
''' tiebreaker in CompareTo. Equals compares content by entry type. Dispose releases only this
''' entry's own thumbnail copy.
''' </summary>
Public Class AVPLPlaylistEntry
  Implements MobilePrettyGui.iPrettyListItem, ICloneable, IDisposable, IComparable(Of AVPLPlaylistEntry)

#Region "Shared"

#Region "Enums"

  ''' <summary>
  ''' Drives Text, Subtext, Equals, FilterIsIncluded and the sort letters, where File sorts as "A",
  ''' Stream as "B" and Meta as "C".
  ''' </summary>
  Public Enum EntryType
    File
    Stream
    Meta
  End Enum

  ''' <summary>
  ''' NoAlbumArt draws no thumbnail and does not indent. AutomaticIndent indents the text only when
  ''' a thumbnail exists. AlwaysIndent keeps the indent even for rows without a thumbnail, so the
  ''' text lines up.
  ''' </summary>
  Public Enum AlbumArtListDisplayModeEnum
    NoAlbumArt
    AutomaticIndent
    AlwaysIndent
  End Enum

  ''' <summary>
  ''' Chooses which of the three sort strings CompareTo checks first. The other two break ties.
  ''' </summary>
  Friend Enum SortMode
    Text
    Subtext
    Type
  End Enum

#End Region

#Region "Properties"

  ''' <summary>
  ''' Shared by every entry. A non-empty term turns on highlighted drawing of each case-insensitive
  ''' match. Its backing field _SearchTerm is read directly in the drawing code.
  ''' </summary>
  Public Shared Property SearchTerm As String = ""

  ''' <summary>
  ''' Shared by every entry. A row is marked "Loaded" when it Equals this entry by content, so a
  ''' copy of the playing entry is marked as well.
  ''' </summary>
  Public Shared Property CurrentPlayingItem As AVPLPlaylistEntry = Nothing

  ''' <summary>
  ''' The shared default is NoAlbumArt, the enum's zero value, until a caller sets it.
  ''' </summary>
  Public Shared Property AlbumArtListDisplayMode As AlbumArtListDisplayModeEnum

#End Region

#End Region

  ''' <summary>
  ''' Takes the next shared creation index as this instance's hash code. After Integer.MaxValue the
  ''' counter wraps to Integer.MinValue instead of overflowing.
  ''' </summary>
  Public Sub New()
    _hashCode = _hashIndex
    If _hashIndex < Integer.MaxValue Then
      _hashIndex += 1
    Else
      _hashIndex = Integer.MinValue
    End If
  End Sub

  ''' <summary>
  ''' Runs the parameterless constructor first, so the copy gets its own new hash code, and then
  ''' copies the content.
  ''' </summary>
  Public Sub New(ByRef avple As AVPLPlaylistEntry, Optional copyThumbnail As Boolean = False)
    Me.New()
    CopyInto(avple, copyThumbnail)
  End Sub

  ''' <summary>
  ''' Strings and flags are copied directly. The playlist Uri is rebuilt as a new instance.
  ''' StreamURLs and MetaResults get new lists that hold the same Uri and entry objects. Without
  ''' copyThumbnail the target's thumbnail field is set to Nothing.
  ''' </summary>
  Public Sub CopyInto(ByRef avple As AVPLPlaylistEntry, Optional copyThumbnail As Boolean = False)
    _Title = avple._Title
    _Type = avple._Type
    _Artist = avple._Artist
    _FilePath = avple._FilePath
    _AlbumArtist = avple._AlbumArtist
    _Album = avple._Album
    _Genre = avple._Genre
    _hasThumbnail = avple._hasThumbnail
    _StreamTitle = avple._StreamTitle
    _StreamSubtitle = avple._StreamSubtitle
    If avple._StreamPlaylistUrl IsNot Nothing Then _StreamPlaylistUrl = New Uri(avple._StreamPlaylistUrl, "")
    _StreamURLs = New List(Of Uri)(avple._StreamURLs)
    _StreamUsePlaylistUrlOnce = avple._StreamUsePlaylistUrlOnce
    _LastStreamRefresh = avple._LastStreamRefresh
    _MetaQuery = avple.MetaQuery
    _MetaResults = New List(Of AVPLPlaylistEntry)(avple._MetaResults)
    _LastMetaRefresh = avple._LastMetaRefresh
    ' The bitmap is copied only on request, so the two entries never share one bitmap that either
    ' could dispose.
    If copyThumbnail AndAlso avple._thumbnail IsNot Nothing Then
      _thumbnail = New Bitmap(avple._thumbnail)
    Else
      _thumbnail = Nothing
    End If
  End Sub

#Region "Text and sub text properties depend on entry type"

  Private _Title As String = ""
  Private _Artist As String = ""
  Private _FilePath As String = ""
  Private _AlbumArtist As String = ""
  Private _Album As String = ""
  Private _Genre As String = ""

  ''' <summary>
  ''' Computed from the type and not serialized. A stream shows its own Title when that is non-blank
  ''' after trimming, and its StreamTitle otherwise.
  ''' </summary>
  <XmlIgnore()> _
  Public ReadOnly Property Text As String
    Get
      Select Case _Type
        Case EntryType.File
          Return _Title
        Case EntryType.Stream
          Return IIf(_Title.Trim.Length > 0, _Title, _StreamTitle)
        Case EntryType.Meta
          Return "META"
        Case Else
          Return ""
      End Select
    End Get
  End Property

  ''' <summary>
  ''' For files it joins artist, album artist and album. Artist "A", AlbumArtist "B", Album "X"
  ''' gives "A [B - X]". If both artists are "A" it gives "A - X". With no album it gives the
  ''' artist, or the album artist when the artist is empty.
  ''' </summary>
  <XmlIgnore()> _
  Public ReadOnly Property Subtext As String
    Get
      Select Case _Type
        Case EntryType.File
          If _Album.Length > 0 Then
            If _Artist.Length > 0 AndAlso _AlbumArtist.Length > 0 AndAlso _Artist <> _AlbumArtist Then
              Return _Artist & " [" & _AlbumArtist & " - " & _Album & "]"
            ElseIf _Artist.Length > 0 Then
              Return _Artist & " - " & _Album
            ElseIf _AlbumArtist.Length > 0 Then
              Return _AlbumArtist & " - " & _Album
            Else
              Return _Album
            End If
          Else
            If _Artist.Length > 0 Then Return _Artist Else Return _AlbumArtist
          End If
        Case EntryType.Stream
          Return _StreamSubtitle
        Case EntryType.Meta
          Return _MetaQuery
        Case Else
          Return ""
      End Select
    End Get
  End Property

#End Region

#Region "Properties common for all entry types"

  ''' <summary>
  ''' Setters of shown text fields set _invalidateHeight so DrawPrettyListItemHeight measures again
  ''' on its next call.
  ''' </summary>
  Public Property Title As String
    Get
      Return _Title
    End Get
    Set(ByVal value As String)
      _Title = value
      _invalidateHeight = True
    End Set
  End Property

  Private _Type As EntryType

  Public Property Type As EntryType
    Get
      Return _Type
    End Get
    Set(ByVal value As EntryType)
      _Type = value
      _invalidateHeight = True
    End Set
  End Property

  ''' <summary>
  ''' Defaults to True. It is only stored and copied here, and nothing in this class reads it while
  ''' drawing.
  ''' </summary>
  Private _hasThumbnail As Boolean = True

  <XmlIgnore()> _
  Public Property HasDBThumbnail As Boolean
    Get
      Return _hasThumbnail
    End Get
    Set(ByVal value As Boolean)
      _hasThumbnail = value
    End Set
  End Property

  Private _thumbnail As Bitmap = Nothing

  ''' <summary>
  ''' The setter disposes the previous bitmap and stores its own copy of the value, so the caller
  ''' keeps ownership of the bitmap it passed in.
  ''' </summary>
  <XmlIgnore()> _
  Public Property Thumbnail As Bitmap
    Get
      Return _thumbnail
    End Get
    Set(ByVal value As Bitmap)
      If _thumbnail IsNot Nothing Then
        _thumbnail.Dispose()
        _thumbnail = Nothing
      End If
      _thumbnail = New Bitmap(value)
    End Set
  End Property

#End Region

#Region "Requested properties"

  <XmlIgnore()> _
  Public ReadOnly Property IsStream As Boolean
    Get
      Return _Type = EntryType.Stream
    End Get
  End Property

  <XmlIgnore()> _
  Public ReadOnly Property IsFile As Boolean
    Get
      Return _Type = EntryType.File
    End Get
  End Property

  <XmlIgnore()> _
  Public ReadOnly Property IsMeta As Boolean
    Get
      Return _Type = EntryType.Meta
    End Get
  End Property

#End Region

#Region "File properties"

  Public Property Artist As String
    Get
      Return _Artist
    End Get
    Set(ByVal value As String)
      _Artist = value
      _invalidateHeight = True
    End Set
  End Property

  Public Property FilePath As String
    Get
      Return _FilePath
    End Get
    Set(ByVal value As String)
      _FilePath = value
      _invalidateHeight = True
    End Set
  End Property

  <XmlIgnore()> _
  Public Property AlbumArtist As String
    Get
      Return _AlbumArtist
    End Get
    Set(ByVal value As String)
      _AlbumArtist = value
    End Set
  End Property

  <XmlIgnore()> _
  Public Property Album As String
    Get
      Return _Album
    End Get
    Set(ByVal value As String)
      _Album = value
    End Set
  End Property

  <XmlIgnore()> _
  Public Property Genre As String
    Get
      Return _Genre
    End Get
    Set(ByVal value As String)
      _Genre = value
    End Set
  End Property

#End Region

#Region "Stream properties"

  Dim _StreamTitle As String = ""
  Dim _StreamSubtitle As String = ""

  Public Property StreamTitle As String
    Get
      Return _StreamTitle
    End Get
    Set(ByVal value As String)
      _StreamTitle = value
      _invalidateHeight = True
    End Set
  End Property

  Public Property StreamSubtitle As String
    Get
      Return _StreamSubtitle
    End Get
    Set(ByVal value As String)
      _StreamSubtitle = value
      _invalidateHeight = True
    End Set
  End Property

  ' Note the loading and serilization of URLs to string:
  ' The problem is that Uri's are either URI reference or a fully qualified URI. To make a fully qualified Uri you
  ' have to know up front everything that will be added to root and base address.
  ' For instance, the root and base address of (val1) vs (val2):
  '   val1: ih00.so.nu-radio.net/128.mp3
  '   val2: mms://ih06.so.nu-radio.net/nusolid-**_hq
  ' Obviously, the problem is that; ih00.so.nu-radio.net is the base address in val1, while mms:// needs to be added
  ' to ih06.so.nu-radio, so TWO different Uri's are needed;
  '   Uri1: ih00.so.nu-radio.net ([appended by] /128.mp3)
  '   Uri2: mms://ih06.so.nu-radio.net
  ' Which are impossible to create based on the above Uri.

  Dim _StreamPlaylistUrl As Uri = Nothing

  ''' <summary>
  ''' Setting a Uri stores a new Uri built from it with an empty relative part, so this entry does
  ''' not hold the caller's instance.
  ''' </summary>
  Public Property StreamPlaylistUrl As Uri
    Get
      Return _StreamPlaylistUrl
    End Get
    Set(ByVal value As Uri)
      If value IsNot Nothing Then
        _StreamPlaylistUrl = New Uri(value, "")
      Else
        _StreamPlaylistUrl = Nothing
      End If
    End Set
  End Property

  ''' <summary>
  ''' A string view of the same field. An empty string clears the URL. Any other value goes through
  ''' New Uri(String), which throws for relative or malformed text.
  ''' </summary>
  <XmlIgnore()> _
  Public Property StreamPlaylistUrlString As String
    Get
      Return If(_StreamPlaylistUrl IsNot Nothing, _StreamPlaylistUrl.ToString, "")
    End Get
    Set(ByVal value As String)
      If value <> String.Empty Then
        _StreamPlaylistUrl = New Uri(value)
      Else
        _StreamPlaylistUrl = Nothing
      End If
    End Set
  End Property

  ''' <summary>
  ''' When set, a successful refresh clears both the playlist URL and this flag, so the playlist is
  ''' read only once.
  ''' </summary>
  Dim _StreamUsePlaylistUrlOnce As Boolean = False

  Public Property StreamUsePlaylistUrlOnce As Boolean
    Get
      Return _StreamUsePlaylistUrlOnce
    End Get
    Set(ByVal value As Boolean)
      _StreamUsePlaylistUrlOnce = value
    End Set
  End Property

  Dim _StreamURLs As New List(Of Uri)

  Public Property StreamURLs As List(Of Uri)
    Get
      Return _StreamURLs
    End Get
    Set(ByVal value As List(Of Uri))
      _StreamURLs = value
    End Set
  End Property

  ''' <summary>
  ''' Rotates the list so the first URL equal to streamURL comes first, and the URLs that were in
  ''' front of it move to the end in their order. [a,b,c,d] with c gives tl=[c,d] and tr=[a,b], so
  ''' the list becomes [c,d,a,b].
  ''' </summary>
  Public Sub SetFirstStreamURL(ByVal streamURL As Uri)
    If streamURL IsNot Nothing Then
      SyncLock _StreamURLs
        ' Comparison uses the unescaped absolute URI, ordinal. The list is left alone when it is
        ' empty, when the URL is already first or when it is absent, because then tl stays empty
        ' and tr rebuilds the same order.
        If _StreamURLs.Count > 0 AndAlso Uri.Compare(_StreamURLs.Item(0), streamURL, UriComponents.AbsoluteUri, UriFormat.Unescaped, System.StringComparison.Ordinal) <> 0 Then
          Dim tr As New List(Of Uri)
          Dim tl As New List(Of Uri)
          For Each url As Uri In _StreamURLs
            ' Once the match is found, tl is non-empty, so each later URL goes into tl too,
            ' whether or not it matches.
            If tl.Count > 0 OrElse Uri.Compare(url, streamURL, UriComponents.AbsoluteUri, UriFormat.Unescaped, System.StringComparison.Ordinal) = 0 Then
              tl.Add(url)
            Else
              tr.Add(url)
            End If
          Next
          _StreamURLs.Clear()
          For Each url As Uri In tl : _StreamURLs.Add(url) : Next
          For Each url As Uri In tr : _StreamURLs.Add(url) : Next
        End If
      End SyncLock
    End If
  End Sub

  ''' <summary>
  ''' DateTime.MinValue means no refresh has been tried. The refresh stamps it in its Finally block,
  ''' so failed attempts also count.
  ''' </summary>
  Dim _LastStreamRefresh As DateTime = DateTime.MinValue

  Public Property LastStreamRefresh As DateTime
    Get
      Return _LastStreamRefresh
    End Get
    Set(ByVal value As DateTime)
      _LastStreamRefresh = value
    End Set
  End Property

  ''' <summary>
  ''' Runs only for a well-formed playlist URL. It downloads and parses a PLS file, then swaps in a
  ''' new list only when the parse gave entries without errors. The previous list object is never
  ''' changed, so any failure can put it back.
  ''' </summary>
  Public Sub RefreshStreamURLsFromPlaylistURL()
    If _StreamPlaylistUrl IsNot Nothing AndAlso _StreamPlaylistUrl.IsWellFormedOriginalString Then
      Dim previousURLs As List(Of Uri) = _StreamURLs
      Try
        Dim request As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(_StreamPlaylistUrl)
        Dim response As System.Net.HttpWebResponse = request.GetResponse
        Dim playlist As StandardPlaylist = Nothing
        Try
          ' The response is closed in Finally even when parsing throws.
          playlist = Playlists.PlaylistReader.ParsePLSFile(response.GetResponseStream)
        Finally
          response.Close()
        End Try
        If playlist.Entries.Count > 0 AndAlso Not playlist.ErrorsOnLoad Then
          _StreamURLs = New List(Of Uri)
          For Each pl As StandardPlaylistEntry In playlist.Entries
            _StreamURLs.Add(New Uri(pl.Location))
          Next
        End If
        ' Guards against a playlist whose entries were all skipped, so the entry never ends up
        ' with no URLs.
        If _StreamURLs.Count <= 0 Then _StreamURLs = previousURLs
        If _StreamUsePlaylistUrlOnce Then
          _StreamPlaylistUrl = Nothing
          _StreamUsePlaylistUrlOnce = False
        End If
      Catch tae As Threading.ThreadAbortException
        _StreamURLs = previousURLs
      Catch ex As Exception
        _StreamURLs = previousURLs
        ErrorLog.WriteToErrorLog("RefreshStreamURLsFromPlaylistURL() :: " & ex.ToString)
        Throw
      Finally
        _LastStreamRefresh = DateTime.Now
      End Try
    End If
  End Sub

#End Region

#Region "Meta properties"

  Dim _MetaQuery As String = ""

  Public Property MetaQuery As String
    Get
      Return _MetaQuery
    End Get
    Set(ByVal value As String)
      _MetaQuery = value
    End Set
  End Property

  Dim _MetaResults As New List(Of AVPLPlaylistEntry)

  Public Property MetaResults As List(Of AVPLPlaylistEntry)
    Get
      Return _MetaResults
    End Get
    Set(ByVal value As List(Of AVPLPlaylistEntry))
      _MetaResults = value
    End Set
  End Property

  Dim _LastMetaRefresh As DateTime = DateTime.MinValue

  Public Property LastMetaRefresh As DateTime
    Get
      Return _LastMetaRefresh
    End Get
    Set(ByVal value As DateTime)
      _LastMetaRefresh = value
    End Set
  End Property

  ''' <summary>
  ''' Only stamps the refresh time. MetaResults is not changed here.
  ''' </summary>
  Public Sub RefreshMetaSearch()
    _LastMetaRefresh = DateTime.Now
  End Sub

#End Region

#Region "IComparable implementation"

  ''' <summary>
  ''' Per instance. Two entries compared with different modes build their sort strings under
  ''' different rules.
  ''' </summary>
  Dim _sortMode As SortMode = SortMode.Text

  Friend Property SortBy As SortMode
    Get
      Return _sortMode
    End Get
    Set(ByVal value As SortMode)
      _sortMode = value
    End Set
  End Property

  ''' <summary>
  ''' Primary key. Type mode yields the type letter, Subtext mode yields Subtext, and Text or any
  ''' other mode yields Text.
  ''' </summary>
  Private ReadOnly Property SortString As String
    Get
      Select Case _sortMode
        Case SortMode.Type
          If _Type = EntryType.File Then
            Return "A"
          ElseIf _Type = EntryType.Stream Then
            Return "B"
          Else
            Return "C"
          End If
        Case SortMode.Subtext
          Return Subtext
        Case Else
          Return Text
      End Select
    End Get
  End Property

  ''' <summary>
  ''' Secondary key: Text when the primary was Subtext or Type, and Subtext otherwise.
  ''' </summary>
  Private ReadOnly Property SortString2 As String
    Get
      Select Case _sortMode
        Case SortMode.Subtext, SortMode.Type
          Return Text
        Case Else
          Return Subtext
      End Select
    End Get
  End Property

  ''' <summary>
  ''' Tertiary key: the type letter in Text and Subtext modes, and Subtext in Type mode. Type mode
  ''' therefore sorts by letter, then Text, then Subtext.
  ''' </summary>
  Private ReadOnly Property SortString3 As String
    Get
      Select Case _sortMode
        Case SortMode.Text, SortMode.Subtext
          If _Type = EntryType.File Then
            Return "A"
          ElseIf _Type = EntryType.Stream Then
            Return "B"
          Else
            Return "C"
          End If
        Case Else
          Return Subtext
      End Select
    End Get
  End Property

#End Region

#Region "Drawing methods"

  ''' <summary>
  ''' The colors last applied by SetColors. Each brush is rebuilt only when its own color differs
  ''' from this snapshot.
  ''' </summary>
  Private Shared slc As PrettyList.ListColors
  ''' <summary>
  ''' Set by setters of the shown fields. Cleared once DrawPrettyListItemHeight has measured.
  ''' </summary>
  Dim _invalidateHeight As Boolean = True
  Dim _height As Integer = 0

  ''' <summary>
  ''' Brushes shared by every entry and replaced only by SetColors. TextColor3 is the search
  ''' highlight, TextColor4 the loaded-entry info text, and TextcolorSelected all text on a selected
  ''' row.
  ''' </summary>
  Private Shared sbrBg As Brush = Nothing
  Private Shared sbrBgA As Brush = Nothing
  Private Shared sbrBgS As Brush = Nothing
  Private Shared sbrFg As Brush = Nothing
  Private Shared sbrFg2 As Brush = Nothing
  Private Shared sbrFgP As Brush = Nothing
  Private Shared sbrHL As Brush = Nothing
  Private Shared sbrFgS As Brush = Nothing
  Private Shared sfR As New Font("Tahoma", 9, FontStyle.Regular)
  Private Shared sfB As New Font("Tahoma", 10, FontStyle.Bold)

  ''' <summary>
  ''' On the first call each brush is still Nothing, so OrElse skips reading the unset snapshot.
  ''' Each old brush is disposed before it is replaced.
  ''' </summary>
  Public Shared Sub SetColors(ByVal lc As PrettyList.ListColors)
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
    If sbrFgP Is Nothing OrElse slc.TextColor4 <> lc.TextColor4 Then
      If sbrFgP IsNot Nothing Then sbrFgP.Dispose()
      sbrFgP = New SolidBrush(lc.TextColor4)
    End If
    If sbrFgS Is Nothing OrElse slc.TextcolorSelected <> lc.TextcolorSelected Then
      If sbrFgS IsNot Nothing Then sbrFgS.Dispose()
      sbrFgS = New SolidBrush(lc.TextcolorSelected)
    End If
    slc = lc
  End Sub

  ''' <summary>
  ''' Draws str piece by piece, advancing x by each measured width. "Hello" with term "l" draws "He"
  ''' normally, "l" highlighted, "" normally, "l" highlighted, then "o". Callers must pass a
  ''' non-empty SearchTerm, because an empty term matches at index 0 and the loop never ends.
  ''' </summary>
  Public Shared Sub DrawHighlight(ByVal str As String, ByVal f As Font, ByVal brFg As Brush, ByVal brHL As Brush, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer)
    ' Draw highlight
    Dim i As Integer = str.IndexOf(_SearchTerm, StringComparison.OrdinalIgnoreCase)
    Dim h As Integer = 0
    While i >= 0
      Dim p1 As String = str.Substring(0, i)
      Dim sz1 As SizeF = g.MeasureString(p1, f)
      g.DrawString(p1, f, brFg, x, y) : x += sz1.Width
      Dim p2 As String = str.Substring(i, _SearchTerm.Length)
      Dim sz2 As SizeF = g.MeasureString(p2, f)
      g.DrawString(p2, f, brHL, x, y) : x += sz2.Width
      ' Drops the part already drawn, so the next IndexOf searches only the rest.
      str = str.Substring(i + _SearchTerm.Length)
      i = str.IndexOf(_SearchTerm, StringComparison.OrdinalIgnoreCase)
    End While
    g.DrawString(str, f, brFg, x, y) ' If no highlight, draw remainder
  End Sub

  ''' <summary>
  ''' Paints the background, then an optional thumbnail, then the title and subtext with optional
  ''' highlighting, then a right-aligned info label on the subtext row.
  ''' </summary>
  Public Sub DrawPrettyListItem(ByVal g As Graphics, _
                                ByVal dpiFactor As Single, _
                                ByVal colors As PrettyList.ListColors, _
                                ByVal rect As Rectangle, _
                                ByVal isAlternate As Boolean) Implements iPrettyListItem.DrawPrettyListItem

    SetColors(colors)

    Dim text As String = Me.Text
    Dim subtext As String = Me.Subtext
    Dim infotext As String

    Select Case Me.Type ' Set color depending on state
      Case EntryType.Stream
        infotext = Language.GetLanguageString("Stream")
      Case Else
        infotext = ""
    End Select

    Dim sbBg, sbBgA, sbHL, sbFg, sbFg2, sbFg3 As Brush
    ' On a selected row every text element uses the selected text brush, so the highlight and
    ' loaded colors are not shown.
    If _isSelected Then
      sbBg = sbrBgS
      sbBgA = sbrBgS
      sbHL = sbrFgS
      sbFg = sbrFgS
      sbFg2 = sbrFgS
      sbFg3 = sbrFgS
    Else
      sbBg = sbrBg
      sbBgA = sbrBgA
      sbHL = sbrHL
      sbFg = sbrFg
      sbFg2 = sbrFg2
      sbFg3 = sbrFg2
    End If
    ' IgnoreLoadedItem turns off the "Loaded" marker for this row. Otherwise the marker replaces
    ' the "Stream" label.
    If Not _ignoreLoadedItem AndAlso Me.Equals(_currentPlayingItem) Then
      infotext = Language.GetLanguageString("Loaded")
      If Not _isSelected Then sbFg3 = sbrFgP
    End If

    ' Measure text
    Dim szTitle As SizeF = g.MeasureString(text, sfB)
    Dim szSubtext As SizeF = g.MeasureString(subtext, sfR)
    Dim szInfo As SizeF = g.MeasureString(infotext, sfR)
    ' Adds 8 units of padding, scaled by the DPI factor, to the label width. This sets the margin
    ' of the background patch drawn under it.
    szInfo.Width += (dpiFactor * 8)

    ' Draw background and borders
    g.FillRectangle(IIf(isAlternate, sbBgA, sbBg), rect)

    ' Draw thumbnail
    Dim infx As Integer = 0
    If _AlbumArtListDisplayMode <> AlbumArtListDisplayModeEnum.NoAlbumArt Then
      ' The thumbnail is drawn sqlen wide with its height scaled by the aspect ratio. With
      ' rect.Height 40, dpiFactor 1 and a 100x50 bitmap, sqlen=36 and tnwidth=36/100*50=18. With
      ' _height 40, tnborder=(40-18)>>1=11, which centers it vertically.
      Dim sqlen As Integer = rect.Height - (4 * dpiFactor)
      Dim tnwidth As Integer
      Dim tnborder As Integer = 0
      If _thumbnail IsNot Nothing Then
        tnwidth = CInt(sqlen / _thumbnail.Width * _thumbnail.Height)
        If tnwidth < _height Then tnborder = CInt(_height - tnwidth) >> 1
        g.DrawImage(_thumbnail, New Rectangle(rect.X + (2 * dpiFactor), rect.Y + tnborder, sqlen, tnwidth), New Rectangle(0, 0, _thumbnail.Width, _thumbnail.Height), GraphicsUnit.Pixel)
        ' The text starts one row height plus a small gap to the right of the row's left edge,
        ' next to the thumbnail.
        infx = rect.Height + (2 * dpiFactor)
      Else
        If _AlbumArtListDisplayMode = AlbumArtListDisplayModeEnum.AlwaysIndent Then
          infx = CInt(rect.Height + (2 * dpiFactor))
        End If
      End If
    End If

    ' Draw text
    If _SearchTerm.Length > 0 Then
      DrawHighlight(text, sfB, sbFg, sbHL, g, rect.X + infx, rect.Y)
      DrawHighlight(subtext, sfR, sbFg2, sbHL, g, rect.X + infx, rect.Y + szTitle.Height + (dpiFactor * 2))
    Else
      g.DrawString(text, sfB, sbFg, rect.X + infx, rect.Y)
      g.DrawString(subtext, sfR, sbFg2, rect.X + infx, rect.Y + szTitle.Height + (dpiFactor * 2))
    End If
    ' The background patch hides any subtext that runs under the right-aligned label before the
    ' label is drawn.
    If infotext <> String.Empty Then
      g.FillRectangle(IIf(isAlternate, sbBgA, sbBg), CInt(rect.X + rect.Width - (szInfo.Width + 2)), CInt(rect.Y + szTitle.Height + (dpiFactor * 2)), CInt(szInfo.Width + 2), CInt(szInfo.Height))
      g.DrawString(infotext, sfR, sbFg3, CInt(rect.X + rect.Width) - szInfo.Width, rect.Y + szTitle.Height + (dpiFactor * 2))
    End If

  End Sub

#Region "Performance variables"

  ''' <summary>
  ''' Starts at Integer.MinValue, so indices use the full Integer range before they wrap.
  ''' </summary>
  Dim Shared _hashIndex As Integer = -2147483648
  Dim _hashCode As Integer

#End Region

  ''' <summary>
  ''' Measures the sample text "Pp" instead of the real text, so every row has the same height for a
  ''' given font and DPI factor. The result is cached until a field setter invalidates it.
  ''' </summary>
  Public Function DrawPrettyListItemHeight(ByVal g As Graphics, ByVal dpifactor As Single) As Integer Implements iPrettyListItem.DrawPrettyListItemHeight
    ' Static locals in an instance method belong to each instance, so every entry keeps its own
    ' measured sizes.
    Static szTitle As SizeF = SizeF.Empty
    Static szSubtext As SizeF = SizeF.Empty
    If _invalidateHeight OrElse szTitle = SizeF.Empty OrElse szSubtext = SizeF.Empty OrElse _height <= 0 Then
      szTitle = g.MeasureString("Pp", sfB) 'Asume default entry
      szSubtext = g.MeasureString("Pp", sfR)
      _height = CInt(szTitle.Height + szSubtext.Height + (dpifactor * 6))
      _invalidateHeight = False
    End If
    Return _height
  End Function

#End Region

#Region "Properties used in prettylist"

  ''' <summary>
  ''' The auto-property's backing field _isSelected is written by the mouse handlers below. A row
  ''' counts as selected only between mouse down and the next up, click, long click or scroll.
  ''' </summary>
  Public Property IsSelected As Boolean _
  Implements iPrettyListItem.IsSelected

  Dim _clickRectangle As Rectangle
  Public Property ClickRectangle As System.Drawing.Rectangle _
  Implements iPrettyListItem.ClickRectangle
    Get
      Return _clickRectangle
    End Get
    Set(ByVal value As System.Drawing.Rectangle)
      _clickRectangle = value
    End Set
  End Property

#End Region

  Dim _ignoreLoadedItem As Boolean = False
  <XmlIgnore()> _
  Public Property IgnoreLoadedItem As Boolean
    Get
      Return _ignoreLoadedItem
    End Get
    Set(ByVal value As Boolean)
      _ignoreLoadedItem = value
    End Set
  End Property

  Public Sub OnMouseClick() Implements iPrettyListItem.OnMouseClick
    _isSelected = False
  End Sub

  Public Sub OnMouseLongClick() Implements iPrettyListItem.OnMouseLongClick
    _isSelected = False
  End Sub

  ''' <summary>
  ''' Copies through the copy constructor with copyThumbnail False. The clone has no thumbnail and
  ''' has a new hash code.
  ''' </summary>
  Public Function Clone() As Object Implements System.ICloneable.Clone
    Return New AVPLPlaylistEntry(Me)
  End Function

  Public Sub OnMouseDown() Implements iPrettyListItem.OnMouseDown
    _isSelected = True
  End Sub

  Public Sub OnMouseUp() Implements iPrettyListItem.OnMouseUp
    _isSelected = False
  End Sub

  Public Sub OnMouseScroll() Implements iPrettyListItem.OnMouseScroll
    _isSelected = False
  End Sub

  ''' <summary>
  ''' Requires the exact runtime type. Files match on trimmed paths, ignoring case. Streams match on
  ''' playlist URL strings when both have one, and otherwise on URL lists of the same length and
  ''' order. Meta entries match on trimmed queries. Any other case returns False.
  ''' </summary>
  Public Overrides Function Equals(ByVal obj As Object) As Boolean
    If obj IsNot Nothing AndAlso obj.GetType Is GetType(AVPLPlaylistEntry) Then
      Dim ple As AVPLPlaylistEntry = CType(obj, AVPLPlaylistEntry)
      If Me.Type = ple.Type Then
        Select Case Me.Type
          Case EntryType.File
            Return String.Equals(Me.FilePath.Trim, ple.FilePath.Trim, System.StringComparison.OrdinalIgnoreCase)
          Case EntryType.Stream
            If StreamPlaylistUrlString.Length > 0 AndAlso ple.StreamPlaylistUrlString.Length > 0 Then
              Return String.Equals(StreamPlaylistUrlString, ple.StreamPlaylistUrlString, StringComparison.OrdinalIgnoreCase)
            Else
              ' When the counts differ, control falls out of the Select and the method returns
              ' False.
              If Me.StreamURLs.Count = ple.StreamURLs.Count Then
                For i As Integer = 0 To Me.StreamURLs.Count - 1
                  If Not String.Equals(Me.StreamURLs.Item(i).ToString, ple.StreamURLs.Item(i).ToString, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                  End If
                Next
                Return True
              End If
            End If
          Case EntryType.Meta
            Return String.Equals(Me.MetaQuery.Trim, ple.MetaQuery.Trim, StringComparison.OrdinalIgnoreCase)
        End Select
      End If
    End If
    Return False
  End Function

  ''' <summary>
  ''' Only File and Stream rows can match. Text and Subtext are upper-cased and then checked with a
  ''' case-sensitive Contains, so a filter with lower-case letters does not match.
  ''' </summary>
  Public ReadOnly Property FilterIsIncluded(filter As String) As Boolean Implements iPrettyListItem.FilterIsIncluded
    Get
      Select Case Me._Type
        Case EntryType.File, EntryType.Stream
          If Me.Text.ToUpper.Contains(filter) Then Return True
          If Me.Subtext.ToUpper.Contains(filter) Then Return True
      End Select
      Return False
    End Get
  End Property

  ' IComparable implementation
  ' String comparison is always performed ignoring case

  Public Function CompareTo(ByVal other As AVPLPlaylistEntry) As Integer Implements System.IComparable(Of AVPLPlaylistEntry).CompareTo
    Dim result As Integer
    result = String.Compare(SortString, other.SortString, True)
    If result = 0 Then result = String.Compare(SortString2, other.SortString2, True)
    If result = 0 Then result = String.Compare(SortString3, other.SortString3, True)
    If result = 0 Then
      If GetHashCode() > other.GetHashCode() Then
        result = 1
      ElseIf GetHashCode() < other.GetHashCode() Then
        result = -1
      End If
    End If
    Return result
  End Function

  ''' <summary>
  ''' Returns the creation index given by the constructor, not a value derived from the fields that
  ''' Equals compares.
  ''' </summary>
  Public Overrides Function GetHashCode() As Integer
    Return _hashCode
  End Function

#Region "IDisposable Support"

  Private disposedValue As Boolean

  ''' <summary>
  ''' Only the thumbnail is released, and only when called from Dispose(). Brushes and fonts are
  ''' shared and stay alive. Later calls do nothing once disposedValue is set.
  ''' </summary>
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        If _thumbnail IsNot Nothing Then
          _thumbnail.Dispose()
          _thumbnail = Nothing
        End If
      End If
    End If
    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

#End Region

End Class

''' <summary>
''' An exception type with the three usual constructors, each passing its arguments to Exception
''' unchanged.
''' </summary>
Public Class AVPLStreamURLRefreshException
  Inherits Exception

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal message As String)
    MyBase.New(message)
  End Sub

  Public Sub New(ByVal message As String, ByVal innerException As Exception)
    MyBase.New(message, innerException)
  End Sub

End Class
