''' <summary>
''' Holds a parsed playlist in memory: StandardPlaylist keeps an ordered list of
''' StandardPlaylistEntry items, each with a location, title and length, plus a flag the readers set
''' when parsing stopped partway. Entries starts as an empty list, so the readers can add to it
''' without creating one first.
''' </summary>
Public Class StandardPlaylist

    Private _entries As New List(Of StandardPlaylistEntry)
    Private _errorsOnLoad As Boolean = False
    ''' <summary>
    ''' Playlist Elements
    ''' </summary>
    Public Property Entries() As List(Of StandardPlaylistEntry)
        Get
            Return _entries
        End Get
        Set(ByVal value As List(Of StandardPlaylistEntry))
            _entries = value
        End Set
    End Property
    ''' <summary>
    ''' Token to mark fails on the reading of files
    ''' </summary>
    Public Property ErrorsOnLoad() As Boolean
        Get
            Return _errorsOnLoad
        End Get
        Set(ByVal value As Boolean)
            _errorsOnLoad = value
        End Set
    End Property

End Class

Public Class StandardPlaylistEntry

    Public Property Location() As String

    Public Property Title() As String

    Public Property Length() As Integer

End Class
