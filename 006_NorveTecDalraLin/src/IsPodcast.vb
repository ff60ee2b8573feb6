''' <summary>
''' Decides whether a track is a podcast by searching selected text fields for any configured term.
''' The constructor reads from Settings, once, which fields to search and the list of terms; the
''' terms are trimmed and lowercased, and blank ones are dropped. Each field setter lowercases its
''' value, so matching ignores case. The caller sets the fields and then reads IsPodcast, which
''' joins the enabled fields and looks for each term in them.
''' </summary>
Public Class IsPodcast
    Private _FilePath As String = ""
    Private _Artist As String = ""
    Private _AlbumArtist As String = ""
    Private _Title As String = ""
    Private _Album As String = ""
    Private _Genre As String = ""
    Private _Comments As String = ""

    Private _UseFilePath As Boolean = False
    Private _UseArtist As Boolean = False
    Private _UseAlbumArtist As Boolean = False
    Private _UseTitle As Boolean = False
    Private _UseAlbum As Boolean = False
    Private _UseGenre As Boolean = False
    Private _UseComments As Boolean = False

    ''' <summary>
    ''' Never holds an empty string, since Contains with an empty term would match any text.
    ''' </summary>
    Private _PodcastStrings As New List(Of String)

    ''' <summary>
    ''' Later changes to Settings are not seen by an instance that is already built.
    ''' </summary>
    Public Sub New()
        Me._UseFilePath = Settings.PodcastSearchInFilePath
        Me._UseArtist = Settings.PodcastSearchInArtist
        Me._UseAlbumArtist = Settings.PodcastSearchInAlbumArtist
        Me._UseTitle = Settings.PodcastSearchInTitle
        Me._UseAlbum = Settings.PodcastSearchInAlbum
        Me._UseGenre = Settings.PodcastSearchInGenre
        Me._UseComments = Settings.PodcastSearchInComments

        Dim sa As String
        For Each sa In Settings.PodcastSearchTerms
            sa = sa.Trim
            If sa.Length > 0 Then Me._PodcastStrings.Add(sa.ToLower)
        Next
    End Sub

    Public Property FilePath() As String
        Get
            Return Me._FilePath
        End Get
        Set(ByVal value As String)
            ' The value must not be Nothing, because ToLower is called on it; the same holds for
            ' every setter below.
            Me._FilePath = value.ToLower
        End Set
    End Property

    Public Property Artist() As String
        Get
            Return Me._Artist
        End Get
        Set(ByVal value As String)
            Me._Artist = value.ToLower
        End Set
    End Property

    Public Property AlbumArtist() As String
        Get
            Return Me._AlbumArtist
        End Get
        Set(ByVal value As String)
            Me._AlbumArtist = value.ToLower
        End Set
    End Property

    Public Property Title() As String
        Get
            Return Me._Title
        End Get
        Set(ByVal value As String)
            Me._Title = value.ToLower
        End Set
    End Property

    Public Property Album() As String
        Get
            Return Me._Album
        End Get
        Set(ByVal value As String)
            Me._Album = value.ToLower
        End Set
    End Property

    Public Property Genre() As String
        Get
            Return Me._Genre
        End Get
        Set(ByVal value As String)
            Me._Genre = value.ToLower
        End Set
    End Property

    Public Property Comments() As String
        Get
            Return Me._Comments
        End Get
        Set(ByVal value As String)
            Me._Comments = value.ToLower
        End Set
    End Property

    ''' <summary>
    ''' Enabled fields are joined one per line, so a term cannot match across the end of one field
    ''' and the start of the next unless the term contains a line break. With titles searched and
    ''' the term "Episode", a Title of "Tech Talk Episode 5" is stored as "tech talk episode 5" and
    ''' gives True. With no terms or no enabled field, the result is False.
    ''' </summary>
    Public ReadOnly Property IsPodcast() As Boolean
        Get
            Dim sb As New Text.StringBuilder
            If Me._UseFilePath Then sb.AppendLine(Me._FilePath)
            If Me._UseArtist Then sb.AppendLine(Me._Artist)
            If Me._UseAlbumArtist Then sb.AppendLine(Me._AlbumArtist)
            If Me._UseTitle Then sb.AppendLine(Me._Title)
            If Me._UseAlbum Then sb.AppendLine(Me._Album)
            If Me._UseGenre Then sb.AppendLine(Me._Genre)
            If Me._UseComments Then sb.AppendLine(Me._Comments)

            Dim s As String = sb.ToString

            For Each sa As String In Me._PodcastStrings
                If s.Contains(sa) Then Return True
            Next

            Return False
        End Get
    End Property

End Class
