' Queries the SHOUTcast directory's HTTP XML API for genre and station lists and turns matching
' XML elements into ShoutcastItem objects for the library plugin. Genre lists are fetched on the
' first read of their property and cached in fields. Station lists are fetched again on every read
' through the shared GetStationQuery, which builds stream playlist entries that point at the
' tune-in address. The base URLs and the key are joined into each request URL, so the base URLs
' must be set before the first read. Thread aborts are rethrown unchanged, and other failures
' surface as ShoutcastException.
Imports System.Drawing
Imports NorveTec.DalraLin.Playlists
Imports NorveTec.DalraLin.Library.Plugin
Imports System.Web.HttpUtility
Imports System.Xml

#If DEBUG Then
Imports System.Threading
#End If

Public Class ShoutcastAPI
    ''' <summary>
    ''' Appends one item to glist for each genre element in the XML at url. Items are added as they
    ''' are read, so a failure clears the list rather than leaving a partial set. Nothing is fetched
    ''' when glist is Nothing.
    ''' </summary>
    Public Sub RefreshGenres(ByVal url As String, ByVal glist As List(Of ShoutcastItem))
        Try
            If glist Is Nothing = False Then
                Dim request As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(url)
                Using response As System.Net.HttpWebResponse = request.GetResponse
                    Using reader = New XmlTextReader(response.GetResponseStream)
                        ' With no resolver, the reader does not fetch external DTDs or entities
                        ' that the response refers to.
                        reader.XmlResolver = Nothing
                        reader.MoveToContent()

                        ' Every node is visited and matched by element name and type, so the
                        ' nesting depth of genre elements does not matter.
                        While reader.Read()
                            If (reader.Name = "genre") AndAlso (reader.NodeType = XmlNodeType.Element) Then
                                ' We have a response
                                ' Build up station from the object
                                Dim GenreItem As New ShoutcastItem(reader.GetAttribute("name"))
                                ' Key copies the genre name, so a key lookup matches the text
                                ' shown.
                                GenreItem.Key = GenreItem.Text

                                glist.Add(GenreItem)
                            End If
                        End While
                    End Using
                End Using
            End If
        Catch ex As Threading.ThreadAbortException
            'Thread aborting...
            Throw
        Catch ex As Exception
            ' Thread aborts are caught and rethrown above this handler, so an aborted worker
            ' thread is not reported as a read error.
            If glist Is Nothing = False Then glist.Clear()
            Throw New ShoutcastException("Unable to read genre list", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing means not yet fetched, and each getter fills its field on first use.
    ''' </summary>
    Private _AllGenres As List(Of ShoutcastItem) = Nothing
    Private _PrimaryGenres As List(Of ShoutcastItem) = Nothing

    ''' <summary>
    ''' Base addresses of the directory's api and of its tune-in playlists; the paths below are
    ''' appended to them. The plugin sets them from the program's settings.
    ''' </summary>
    Public APIBaseURL As String = "http://api.shoutcast.com"
    Public TuneInBaseURL As String = "http://yp.shoutcast.com"
    ''' <summary>
    ''' The result is URL-encoded and appended as the k parameter to every API and tune-in URL.
    ''' </summary>
    Private ReadOnly Property GetShoutCastKey() As String
        Get
            Return UrlEncode("YOUR_SHOUTCAST_API_KEY")
        End Get
    End Property

    ''' <summary>
    ''' The list is assigned before the fetch. After a failure it is cleared but stays assigned, so
    ''' later reads return the empty list without requesting again.
    ''' </summary>
    Public ReadOnly Property GetAllGenres() As List(Of ShoutcastItem)
        Get
            If _AllGenres Is Nothing Then
                ' Force refresh genre
                _AllGenres = New List(Of ShoutcastItem)
                RefreshGenres(APIBaseURL & "/legacy/genrelist?k=" & GetShoutCastKey, _AllGenres)
            End If
            Return _AllGenres
        End Get
    End Property

    Public ReadOnly Property GetPrimaryGenres() As List(Of ShoutcastItem)
        Get
            If _PrimaryGenres Is Nothing Then
                ' Force refresh genre
                _PrimaryGenres = New List(Of ShoutcastItem)
                ' Unlike the legacy genre URL, this request adds f=xml to ask for XML.
                RefreshGenres(APIBaseURL & "/genre/primary?k=" & GetShoutCastKey & "&f=xml", _PrimaryGenres)
            End If
            Return _PrimaryGenres
        End Get
    End Property

    ''' <summary>
    ''' The value is URL-encoded and appended directly after url, so url must end with a parameter
    ''' name and "=". Only stations whose mt attribute is audio/mpeg, compared case-insensitively,
    ''' are kept. A limit of zero or less means no cap. With limit 10, reading stops after the tenth
    ''' kept station, and skipped stations do not count toward it.
    ''' </summary>
    Private Function GetStationQuery(ByVal url As String, Optional ByVal value As String = "", Optional ByVal limit As Integer = 0) As List(Of ShoutcastItem)
        Try
            Dim slist As New List(Of ShoutcastItem)
            Dim slcount As Integer = 0
            Dim request As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(url & UrlEncode(value))
            Using response As System.Net.HttpWebResponse = request.GetResponse
                Using reader = New XmlTextReader(response.GetResponseStream)
                    reader.XmlResolver = Nothing
                    reader.MoveToContent()

                    While reader.Read()
                        If (reader.Name = "station") AndAlso _
                           (reader.NodeType = XmlNodeType.Element) AndAlso _
                           (reader.GetAttribute("mt").ToLower = "audio/mpeg") Then
                            ' We have a response
                            ' Build up station from the object
                            Dim StationItem As New ShoutcastItem
                            StationItem.AVPLRef = New AVPLPlaylistEntry
                            StationItem.AVPLRef.Type = AVPLPlaylistEntry.EntryType.Stream
                            StationItem.AVPLRef.StreamTitle = reader.GetAttribute("name")
                            ' With mt "audio/mpeg" and br "128", the subtitle is "SHOUTcast /
                            ' audio/mpeg / 128k".
                            StationItem.AVPLRef.StreamSubtitle = "SHOUTcast / " & reader.GetAttribute("mt") & " / " & reader.GetAttribute("br") & "k"
                            ' The station id is encoded before joining, because it becomes part of
                            ' a query string.
                            StationItem.AVPLRef.StreamPlaylistUrlString = TuneInBaseURL & "/sbin/tunein-station.pls?&id=" & UrlEncode(reader.GetAttribute("id")) & "&k=" & GetShoutCastKey
                            StationItem.AVPLRef.StreamUsePlaylistUrlOnce = True
                            slist.Add(StationItem)
                            slcount += 1
                            If (limit > 0) AndAlso (slcount >= limit) Then Exit While
                        End If
                    End While
                End Using
            End Using
            Return slist
        Catch ex As Threading.ThreadAbortException
            'Thread aborting...
            Throw
        Catch ex As Exception
            Throw New ShoutcastException("Unable to parse SHOUTcast station list", ex)
        End Try
    End Function

    ''' <summary>
    ''' As the default property, api("Rock") is the same as GetStationsByGenre("Rock"). Each read
    ''' makes a new request. A ShoutcastException is passed through so it is not wrapped twice.
    ''' </summary>
    Default Public ReadOnly Property GetStationsByGenre(ByVal genre As String) As List(Of ShoutcastItem)
        Get
            Try
                Return GetStationQuery(APIBaseURL & "/legacy/genresearch?k=" & GetShoutCastKey & "&genre=", genre)
            Catch ex As Threading.ThreadAbortException
                'Thread aborting...
                Throw
            Catch ex As ShoutcastException
                'Passthrough
                Throw
            Catch ex As Exception
                Throw New ShoutcastException("Unable to retrieve station list by genre", ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The search text is passed raw here; GetStationQuery encodes it.
    ''' </summary>
    Public ReadOnly Property GetStationsBySearch(ByVal srch As String) As List(Of ShoutcastItem)
        Get
            Try
                Return GetStationQuery(APIBaseURL & "/legacy/stationsearch?k=" & GetShoutCastKey & "&search=", srch)
            Catch ex As Threading.ThreadAbortException
                'Thread aborting...
                Throw
            Catch ex As ShoutcastException
                'Passthrough
                Throw
            Catch ex As Exception
                Throw New ShoutcastException("Unable to search SHOUTcast", ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property GetTopStations(ByVal max As Integer) As List(Of ShoutcastItem)
        Get
            Try
                ' The value is omitted, so an empty string is appended. max becomes the limit, so
                ' zero or a negative value returns every audio/mpeg station in the list.
                Return GetStationQuery(APIBaseURL & "/legacy/Top500?k=" & GetShoutCastKey, , max)
            Catch ex As Threading.ThreadAbortException
                'Thread aborting...
                Throw
            Catch ex As ShoutcastException
                'Passthrough
                Throw
            Catch ex As Exception
                Throw New ShoutcastException("Unable to retrieve top SHOUTcast stations", ex)
            End Try
        End Get
    End Property

End Class

''' <summary>
''' Carries a readable message and keeps the underlying network or XML error as the inner exception.
''' </summary>
Public Class ShoutcastException
    Inherits Exception

    Public Sub New(ByVal msg As String, Optional ByVal inner As Exception = Nothing)
        MyBase.New(msg, inner)
    End Sub
End Class

''' <summary>
''' A plain holder for the iLibraryItem properties. Genre items set only Text and Key, and station
''' items set only AVPLRef. Strings default to empty and references default to Nothing.
''' </summary>
Public Class ShoutcastItem
    Implements iLibraryItem

    Private _Icon As Bitmap = Nothing
    Property Icon() As Bitmap Implements iLibraryItem.Icon
        Get
            Return _Icon
        End Get
        Set(ByVal value As Bitmap)
            _Icon = value
        End Set
    End Property

    Private _AVPLRef As AVPLPlaylistEntry = Nothing
    Property AVPLRef() As AVPLPlaylistEntry Implements iLibraryItem.AVPLRef
        Get
            Return _AVPLRef
        End Get
        Set(ByVal value As AVPLPlaylistEntry)
            _AVPLRef = value
        End Set
    End Property
    Private _Text As String = ""
    Property Text() As String Implements iLibraryItem.Text
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
        End Set
    End Property
    Private _Subtext As String = ""
    Property Subtext() As String Implements iLibraryItem.Subtext
        Get
            Return _Subtext
        End Get
        Set(ByVal value As String)
            _Subtext = value
        End Set
    End Property

    Private _Key As String = ""
    Property Key() As String Implements iLibraryItem.Key
        Get
            Return _Key
        End Get
        Set(ByVal value As String)
            _Key = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Used for genre items, where the text is the genre name.
    ''' </summary>
    Public Sub New(ByVal newtext As String)
        MyBase.New()
        Text = newtext
    End Sub
End Class
