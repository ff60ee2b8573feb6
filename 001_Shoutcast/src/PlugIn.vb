' Drives a SHOUTcast browser as a library plugin: a fixed base menu leads to genre lists, station
' lists, a Top 50 list and a text search. NextMenu moves the menu state from the chosen key. When
' data must be fetched, it hands the key to a background thread running NextMenuThread and returns
' False. Items then returns the list that matches _menuLocation, or a single error item.
' PreviousMenu and CancelAsync move that state back. SetLanguageStrings must run before the base
' menu exists, because it is what builds _menu.
Imports NorveTec.DalraLin.Library.Plugin
Imports NorveTec.DalraLin.Language
Imports System.Threading
Imports System.Collections.Generic

Partial Public Class Plugin
    Implements NorveTec.DalraLin.Library.Plugin.iLibraryPlugin

    ''' <summary>
    ''' Position in the menu tree; Items uses it to choose between _menu, _genres and _stations.
    ''' </summary>
    Private Enum MenuLocationItems
        Base
        AllGenres
        PrimaryGenres
        Top50
        AllGenres_Stations
        PrimaryGenres_Stations
        Search_Stations
    End Enum

    ''' <summary>
    ''' Built by SetLanguageStrings; _genres and _stations are read by Items but are not assigned in
    ''' this file.
    ''' </summary>
    Private _menu As List(Of ShoutcastItem)
    Private _genres As List(Of ShoutcastItem)
    Private _stations As List(Of ShoutcastItem)

    Private _refreshString As String = ""
    ''' <summary>
    ''' The first NextMenu call only enters Base, whatever key it receives.
    ''' </summary>
    Private _firstNextMenuCalled As Boolean = False
    Private _inSearch As Boolean = False

    ''' <summary>
    ''' While set, Items returns only _errorItem; NextMenu and PreviousMenu clear it.
    ''' </summary>
    Private _errorState As Boolean = False
    ''' <summary>
    ''' While set, Items returns Nothing, so a cancelled search dialog or the web link leaves no
    ''' list to show.
    ''' </summary>
    Private _noMenuProgression As Boolean = False
    Private _errorItem As New ShoutcastItem

    ''' <summary>
    ''' A non-Nothing thread blocks NextMenu from starting another fetch.
    ''' </summary>
    Private _workerThread As Thread = Nothing
    Private _workerKey As String = ""

    Private _api As New ShoutcastAPI
    Private _lang As LanguageReader = Nothing
    Private _col As New Colors

    Private _menuLocation As MenuLocationItems = MenuLocationItems.Base
    ''' <summary>
    ''' Location saved before a fetch starts so that CancelAsync can restore it.
    ''' </summary>
    Private _cancelMenuLocation As MenuLocationItems = MenuLocationItems.Base

    ''' <summary>
    ''' Returns False only at Base outside a search. Leaving a search goes to Base. Station lists
    ''' under genres step back to their genre list, for example PrimaryGenres_Stations goes to
    ''' PrimaryGenres. Every other location falls through to Base.
    ''' </summary>
    Public Function PreviousMenu() As Boolean Implements iLibraryPlugin.PreviousMenu
        _errorState = False
        _refreshString = ""
        If _inSearch = True Then
            _inSearch = False
        Else
            Select Case _menuLocation
                Case MenuLocationItems.PrimaryGenres_Stations
                    _menuLocation = MenuLocationItems.PrimaryGenres
                    Return True
                Case MenuLocationItems.AllGenres_Stations
                    _menuLocation = MenuLocationItems.AllGenres
                    Return True
                Case MenuLocationItems.Base
                    Return False
            End Select
        End If
        _menuLocation = MenuLocationItems.Base
        Return True
    End Function

    ''' <summary>
    ''' Returns False when a background fetch was started and the caller must wait for it, and True
    ''' when the new state is already readable through Items.
    ''' </summary>
    Public Function NextMenu(ByVal key As String) As Boolean Implements iLibraryPlugin.NextMenu
        Dim goDo As Boolean = False

        'Reset
        _errorState = False
        _refreshString = ""
        _noMenuProgression = False

        If _firstNextMenuCalled = False Then
            _menuLocation = MenuLocationItems.Base
            _firstNextMenuCalled = True
        ElseIf _menuLocation = MenuLocationItems.Base Then
            If key = "browseall" Then
                goDo = True
            ElseIf key = "browseprimary" Then
                goDo = True
            ElseIf key = "top50" Then
                goDo = True
            ElseIf key = "search" Then
                Dim input As New SearchInputForm
                input.LabelSearch.Text = GetLanguageString("SHOUTcast_SearchTerms")
                input.MenuItemSearch.Text = GetLanguageString("SHOUTcast_Search")
                input.MenuItemCancel.Text = GetLanguageString("Cancel")
                input.BackColor = _col.BackgroundColor
                input.LabelSearch.BackColor = _col.BackgroundColor
                input.TextBoxSearch.BackColor = _col.BackgroundTextboxColor
                input.ForeColor = _col.ForegroundColor
                input.TextBoxSearch.ForeColor = _col.ForegroundColor
                ' Any result other than Cancel counts as a search, even with a short term.
                If input.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
                    _inSearch = True
                    ' Terms under three characters never reach the thread; "ab", for example, sets
                    ' the error item instead.
                    If input.TextBoxSearch.Text.Length >= 3 Then
                        key = input.TextBoxSearch.Text
                        goDo = True
                    Else
                        _errorState = True
                        _errorItem.Text = GetLanguageString("SHOUTcast_SearchTooShort")
                        _errorItem.Subtext = GetLanguageString("SHOUTcast_SearchTooShort_desc")
                    End If
                Else
                    _noMenuProgression = True
                End If
                input.Dispose()
            ElseIf key = "link" Then
                ' Mono's shell execute hands no address to a browser, so xdg-open is run with it.
                Process.Start("xdg-open", "http://www.shoutcast.com")
                _noMenuProgression = True
            End If
        Else
            ' Outside Base, every key, such as a genre picked from a genre list, is passed to the
            ' worker thread.
            goDo = True
        End If

        ' If a thread is still held, the request is dropped and True is returned with the state
        ' unchanged.
        If goDo = True AndAlso _workerThread Is Nothing Then
            ' Saved before the worker runs, because the worker may change _menuLocation.
            _cancelMenuLocation = _menuLocation
            _workerThread = New Thread(AddressOf NextMenuThread)
            _workerThread.Priority = ThreadPriority.BelowNormal
            _workerKey = key
            _workerThread.Start()
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Error state wins first. After that, a list is returned only once NextMenu has run and the
    ''' menu may progress. Base, genre and station locations map to their own lists.
    ''' </summary>
    Public ReadOnly Property Items() As iLibraryItem() Implements iLibraryPlugin.Items
        Get
            If _errorState = True Then
                Dim errorLibs As New List(Of ShoutcastItem)
                errorLibs.Add(_errorItem)
                Return errorLibs.ToArray
            End If
            If _firstNextMenuCalled = True AndAlso _noMenuProgression = False Then
                Select Case _menuLocation
                    Case MenuLocationItems.Base
                        If _menu IsNot Nothing Then
                            Return _menu.ToArray
                        End If
                    Case MenuLocationItems.AllGenres, MenuLocationItems.PrimaryGenres
                        If _genres IsNot Nothing Then
                            Return _genres.ToArray
                        End If
                    Case MenuLocationItems.AllGenres_Stations, _
                        MenuLocationItems.PrimaryGenres_Stations, MenuLocationItems.Search_Stations, _
                        MenuLocationItems.Top50
                        If _stations IsNot Nothing Then
                            Return _stations.ToArray
                        End If
                End Select
            End If
            ' Also reached when the matching list has not been filled yet.
            Return Nothing
        End Get
    End Property

    Public Function GetRefreshListString() As String Implements iLibraryPlugin.GetRefreshListString
        Return _refreshString
    End Function

    ''' <summary>
    ''' Stores the reader, then rebuilds the five base entries. Their keys must match the strings
    ''' that NextMenu compares at Base.
    ''' </summary>
    Public Sub SetLanguageStrings(ByVal lang As NorveTec.DalraLin.Language.LanguageReader) Implements iLibraryPlugin.SetLanguageStrings
        _lang = lang

        _menu = New List(Of ShoutcastItem)

        Dim sc As New ShoutcastItem
        sc.Text = GetLanguageString("SHOUTcast_BrowsePrimaryGenres")
        sc.Subtext = GetLanguageString("SHOUTcast_BrowsePrimaryGenres_desc")
        sc.Key = "browseprimary"
        _menu.Add(sc)

        sc = New ShoutcastItem
        sc.Text = GetLanguageString("SHOUTcast_BrowseAllGenres")
        sc.Subtext = GetLanguageString("SHOUTcast_BrowseAllGenres_desc")
        sc.Key = "browseall"
        _menu.Add(sc)

        sc = New ShoutcastItem
        sc.Text = GetLanguageString("SHOUTcast_ListTop50")
        sc.Subtext = GetLanguageString("SHOUTcast_ListTop50_desc")
        sc.Key = "top50"
        _menu.Add(sc)

        sc = New ShoutcastItem
        sc.Text = GetLanguageString("SHOUTcast_Search")
        sc.Subtext = GetLanguageString("SHOUTcast_Search_desc")
        sc.Key = "search"
        _menu.Add(sc)

        sc = New ShoutcastItem
        sc.Text = GetLanguageString("SHOUTcast_Online")
        sc.Subtext = GetLanguageString("SHOUTcast_Online_desc")
        sc.Key = "link"
        _menu.Add(sc)

    End Sub

    Public Sub SetColors(ByVal col As Colors) Implements iLibraryPlugin.SetColors
        _col = col
    End Sub

    ''' <summary>
    ''' Falls back to an empty string when no LanguageReader has been set, so labels built early
    ''' come out blank.
    ''' </summary>
    Private Function GetLanguageString(ByVal key As String) As String
        If _lang IsNot Nothing Then
            Return _lang.GetString(key)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Only acts while a worker thread is held. It aborts the thread, puts back the location saved
    ''' in NextMenu and leaves search mode.
    ''' </summary>
    Public Sub CancelAsync() Implements iLibraryPlugin.CancelAsync
        If _workerThread IsNot Nothing Then
            _workerThread.Abort()
            _menuLocation = _cancelMenuLocation
            _inSearch = False
        End If
    End Sub

    Public Event NextMenuAsyncCompleted As iLibraryPlugin.NextMenuAsyncCompletedEventHandler Implements iLibraryPlugin.NextMenuAsyncCompleted
    Public Event GetApplicationSetting As iLibraryPlugin.GetApplicationSettingEventHandler Implements iLibraryPlugin.GetApplicationSetting
End Class
