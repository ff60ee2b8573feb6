Imports NorveTec.DalraLin.Library.Plugin
Imports System.Threading

Partial Public Class Plugin

    ''' <summary>
    ''' Runs on _workerThread: loads the level that _workerKey opens from _menuLocation. On an error
    ''' the new level shows the error item, so Back still returns to the list the key was chosen
    ''' on. A cancelled load (CancelAsync aborts the thread) raises nothing.
    ''' </summary>
    Private Sub NextMenuThread()
        Dim location As MenuLocationItems = _menuLocation
        Try
            location = NextLocation(location, _workerKey)
            LoadLevel(location, _workerKey)
        Catch ex As ThreadAbortException
            _workerThread = Nothing
            Throw
        Catch ex As Exception
            SetError(location, ex)
        End Try
        _workerThread = Nothing
        RaiseEvent NextMenuAsyncCompleted()
    End Sub

    ''' <summary>
    ''' The level a key opens: at Base the menu's keys, or the search terms while _inSearch; a genre
    ''' opens its stations; in a station list the same list is loaded again.
    ''' </summary>
    Private Function NextLocation(ByVal location As MenuLocationItems, ByVal key As String) As MenuLocationItems
        Select Case location
            Case MenuLocationItems.Base
                If _inSearch Then Return MenuLocationItems.Search_Stations
                If key = "browseall" Then Return MenuLocationItems.AllGenres
                If key = "browseprimary" Then Return MenuLocationItems.PrimaryGenres
                Return MenuLocationItems.Top50
            Case MenuLocationItems.AllGenres
                Return MenuLocationItems.AllGenres_Stations
            Case MenuLocationItems.PrimaryGenres
                Return MenuLocationItems.PrimaryGenres_Stations
        End Select
        Return location
    End Function

    ''' <summary>
    ''' Fills the level's list through _api, then makes it the current level. The refresh string
    ''' is the level's name and the key, split by "|", e.g. "AllGenres_Stations|Rock".
    ''' </summary>
    Private Sub LoadLevel(ByVal location As MenuLocationItems, ByVal key As String)
        _api.APIBaseURL = DirectorySetting("APIBaseURL", _api.APIBaseURL)
        _api.TuneInBaseURL = DirectorySetting("TuneInBaseURL", _api.TuneInBaseURL)
        Select Case location
            Case MenuLocationItems.AllGenres
                _genres = _api.GetAllGenres
            Case MenuLocationItems.PrimaryGenres
                _genres = _api.GetPrimaryGenres
            Case MenuLocationItems.Top50
                _stations = _api.GetTopStations(50)
            Case MenuLocationItems.Search_Stations
                _stations = _api.GetStationsBySearch(key)
            Case Else
                _stations = _api(key)
        End Select
        _menuLocation = location
        _refreshString = location.ToString & "|" & key
    End Sub

    Private Sub SetError(ByVal location As MenuLocationItems, ByVal ex As Exception)
        _menuLocation = location
        _errorState = True
        _errorItem.Text = GetLanguageString("SHOUTcast_Error")
        _errorItem.Subtext = ex.Message
    End Sub

    ''' <summary>
    ''' A directory address from the program's settings ([Shoutcast] in Settings.ini); the address
    ''' given is kept when the program has none.
    ''' </summary>
    Private Function DirectorySetting(ByVal key As String, ByVal address As String) As String
        Dim value As String = ""
        Dim keyFound As Boolean = False
        RaiseEvent GetApplicationSetting("Shoutcast", key, value, keyFound)
        If keyFound AndAlso value.Length > 0 Then Return value
        Return address
    End Function

    ''' <summary>
    ''' Loads again, on the caller's thread, the level a GetRefreshListString value names and
    ''' returns its items, or the error item. A string naming no level gives Nothing.
    ''' </summary>
    Public Function RefreshListFromString(ByVal RefreshString As String) As iLibraryItem() Implements iLibraryPlugin.RefreshListFromString
        Dim parts As String() = RefreshString.Split(New Char() {"|"c}, 2)
        If parts.Length < 2 OrElse Not [Enum].IsDefined(GetType(MenuLocationItems), parts(0)) Then Return Nothing
        Dim location As MenuLocationItems = CType([Enum].Parse(GetType(MenuLocationItems), parts(0)), MenuLocationItems)
        _errorState = False
        _noMenuProgression = False
        Try
            LoadLevel(location, parts(1))
        Catch ex As Exception
            SetError(location, ex)
            Return New iLibraryItem() {_errorItem}
        End Try
        If location = MenuLocationItems.AllGenres OrElse location = MenuLocationItems.PrimaryGenres Then
            Return _genres.ToArray
        End If
        Return _stations.ToArray
    End Function

End Class
