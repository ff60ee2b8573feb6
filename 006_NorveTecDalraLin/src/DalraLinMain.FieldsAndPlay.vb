' Handles every click on the middle list of the main form and turns it into playback, navigation
' or an editor dialog. Long clicks only record the clicked entry or playlist path in shared fields
' and open a context menu. Normal clicks branch on `_currentIndex`, the tab the list is showing.
' From the library, a click can rebuild a now-playing list from the current menu, load a playlist
' file, or open a submenu. From a now-playing tab it replays an entry, from the editor it edits
' one, and from settings it opens a setting for editing. Every playback path follows the same
' order: abort any stream URL refresh, refill the list, load the entry through
' `LoadPLEIntoAudioEngine`, reshuffle, switch the button strip to `_playingIndex`, press Play,
' then restart the stream URL refresh.
Imports System.IO
Imports NorveTec.DalraLin.Playlists
Imports NorveTec.DalraLin.Library
Imports MobilePrettyGui
Imports OpenNETCF.WindowsCE
Imports NorveTec.DalraLin.ControlManager
Imports NorveTec.Utilities
Imports NorveTec.DalraLin.ControlManager.ControlFunctions

Partial Public Class DalraLinMain
    Inherits System.Windows.Forms.Form

#Region "Controls"

#End Region

#Region "Private Members"

#Region "Handles"

#End Region

#Region "State Flags"

#End Region

#Region "Current Playing Info"

#End Region

#Region "Now Playing Playlists"

#End Region

#Region "Tab Indexes"

#End Region

#Region "Context Menu Needed Vars"

#End Region

#Region "Breadcrumb"

#End Region

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Each branch finds `pli` in the collection that backs the current tab using `IndexOf`, so an
    ''' item missing from that collection is ignored. In the library tab's normal click, a missing
    ''' item is reported and the menu is rebuilt. `_currentIndex` decides which collection is
    ''' searched and which action runs.
    ''' </summary>
    Private Sub PrettyListMiddle_ItemClicked(ByVal sender As Object, ByVal pli As iPrettyListItem, ByVal isLongClick As Boolean) Handles PrettyListMiddle.ItemClicked
        Dim aveIndex As Integer

        ' Long clicks never change playback. They store the target in `_contextMenuAVPLE` or
        ' `_contextMenuPlaylist` before calling `Show`, so the context menu handlers can read
        ' those fields when a command is picked.
        If isLongClick Then
            If PrettyListMiddle.Visible Then
                ' The music, podcast and radio tabs share one context menu; `ActiveNowPlayingList`
                ' supplies the list to search for the clicked entry.
                If (_currentIndex = _musicIndex) Or (_currentIndex = _podcastIndex) Or (_currentIndex = _radioIndex) Then
                    'active now playing list item clicked
                    Dim np As AVPLPlaylist = ActiveNowPlayingList()
                    If Not (np Is Nothing) Then
                        ' The list items are the playlist entries themselves, so `IndexOf(pli)`
                        ' finds the entry directly; -1 means the clicked item is not in this list
                        ' and no menu is shown.
                        aveIndex = np.Entries.IndexOf(pli)
                        If (aveIndex >= 0) Then
                            _contextMenuAVPLE = np.Entries(aveIndex)
                            ContextMenuNowPlayingItem.Show(PrettyListMiddle, PrettyListMiddle.PointToClient(Control.MousePosition))
                            PrettyListMiddle.InvalidateSmart()
                        End If
                    End If
                ElseIf (_currentIndex = _editorIndex) Then
                    'editor item clicked
                    If Not _editorPlaylist Is Nothing Then
                        aveIndex = _editorPlaylist.Entries.IndexOf(pli)
                        If (aveIndex >= 0) Then
                            _contextMenuAVPLE = _editorPlaylist.Entries(aveIndex)
                            ContextMenuEditorItem.Show(PrettyListMiddle, PrettyListMiddle.PointToClient(Control.MousePosition))
                            PrettyListMiddle.InvalidateSmart()
                        End If
                    End If
                ElseIf (_currentIndex = _libraryIndex) Then
                    'library long clicked
                    Dim lmbindex As Integer = _lmb.Items.IndexOf(pli)
                    ' Library items with an `AVPLRef` get the file/stream menu, and playlist items
                    ' get the playlist menu. Folders match neither test, so a long click on a
                    ' folder shows nothing.
                    If (lmbindex >= 0) Then
                        If Not (_lmb.Items(lmbindex).AVPLRef Is Nothing) Then
                            _contextMenuAVPLE = _lmb.Items(lmbindex).AVPLRef
                            ContextMenuLibraryAVPLItem.Show(PrettyListMiddle, PrettyListMiddle.PointToClient(Control.MousePosition))
                            PrettyListMiddle.InvalidateSmart()
                        ElseIf _lmb.Items(lmbindex).IsPlaylist Then
                            _contextMenuPlaylist = _lmb.Items(lmbindex).PlaylistPath
                            ContextMenuLibraryPlaylistItem.Show(PrettyListMiddle, PrettyListMiddle.PointToClient(Control.MousePosition))
                            PrettyListMiddle.InvalidateSmart()
                        End If
                    End If
                End If
            End If
        Else
            'normal item clicked
            Select Case _currentIndex
                Case _libraryIndex
                    'library
                    Dim lmbindex As Integer = _lmb.Items.IndexOf(pli)
                    If (lmbindex >= 0) Then
                        ' Both keys are trimmed so that whitespace-only values count as empty in
                        ' the length tests that pick the playlist and folder branches below.
                        Dim mnuKey As String = _lmb.Items(lmbindex).SubmenuKey.Trim
                        Dim plPath As String = _lmb.Items(lmbindex).PlaylistPath.Trim
                        'start with the item playable
                        'current music, podcast, radio?
                        'music is the default
                        _currentPlaylist = GetNowPlayingPlaylistByIndex(_musicIndex)
                        _playingIndex = GetNowPlayingIndexByIndex(_musicIndex)
                        'if menu item has AVPLE then likely file/stream
                        If Not (_lmb.Items(lmbindex).AVPLRef Is Nothing) Then
                            Select Case _lmb.Items(lmbindex).AVPLRef.Type
                                Case AVPLPlaylistEntry.EntryType.FILE
                                    'this is a file
                                    If _db.IsFilePodcast(_lmb.Items(lmbindex).AVPLRef.FilePath) Then
                                        'podcast
                                        _currentPlaylist = GetNowPlayingPlaylistByIndex(_podcastIndex)
                                        _playingIndex = GetNowPlayingIndexByIndex(_podcastIndex)
                                    Else
                                        'music
                                        _currentPlaylist = GetNowPlayingPlaylistByIndex(_musicIndex)
                                        _playingIndex = GetNowPlayingIndexByIndex(_musicIndex)
                                    End If
                                Case AVPLPlaylistEntry.EntryType.STREAM
                                    'radio
                                    _currentPlaylist = GetNowPlayingPlaylistByIndex(_radioIndex)
                                    _playingIndex = GetNowPlayingIndexByIndex(_radioIndex)
                            End Select
                            'stop refreshing streamURLs if occurring
                            _currentPlaylist.AbortRefreshStreamURLs()
                            'clear the playlist and load the current menu list
                            With _currentPlaylist
                                .Entries.Clear()
                                'tag the lastfile as a query so when track position
                                'is saved it will be put in context of the current query for
                                'similar restore
                                If _lmb.LastIsQuery Then
                                    .LastFileIsQuery = True
                                    .LastFileQueryWhereString = _lmb.LastQueryWhere.SQLCEWhereClause
                                    .LastFileQueryWhereParameters = _lmb.LastQueryWhere.SQLCEParameter
                                    .LastFileQueryOrder = _lmb.LastQueryOrder
                                    .LastFilePath = ""
                                Else
                                    'tag the lastfile as a folder/custom list
                                    .LastFileIsQuery = False
                                    .LastFileQueryWhereString = ""
                                    .LastFileQueryWhereParameters = Nothing
                                    .LastFileQueryOrder = ""
                                    .LastFilePath = _lmb.LastFilePath
                                End If

                                Dim NewEntry As AVPLPlaylistEntry
                                Dim NewEntry2 As AVPLPlaylistEntry = Nothing
                                'add the audio files of this dir that pass the filter
                                Dim allow As Boolean = (PrettyListMiddle.Filter.Count <= 0)

                                ' Menu items without an `AVPLRef` (subfolders, playlists) are
                                ' skipped, so the now-playing list holds only playable entries, in
                                ' menu order.
                                For i As Integer = 0 To _lmb.Items.Count - 1
                                    If Not _lmb.Items(i).AVPLRef Is Nothing Then
                                        If ((allow) OrElse (PrettyListMiddle.IsItemInFilteredList(_lmb.Items(i)))) Then
                                            NewEntry = New AVPLPlaylistEntry(_lmb.Items(i).AVPLRef, False)
                                            ' Matching on the loop index rather than the object
                                            ' picks out the new entry built for the clicked menu
                                            ' item.
                                            If i = lmbindex Then
                                                'this is the new one to play
                                                NewEntry2 = NewEntry
                                            End If
                                            .Entries.Add(NewEntry)
                                        End If
                                    End If
                                Next
                                ' The cache is written once the list is rebuilt and before
                                ' playback starts.
                                SaveNPCacheFiles(_currentPlaylist)
                                'load NewEntry2 into media engine and play, and setup reshuffle as necessary
                                If Not NewEntry2 Is Nothing Then
                                    LoadPLEIntoAudioEngine(NewEntry2)
                                    ReshuffleCurrentPlaylist()
                                End If
                                ' The sliding button strip is moved to the list that now plays
                                ' before Play is pressed.
                                SetSlidingButtonStripIndex(_playingIndex, False)
                                '(refreshingstreamurls for this array will grab the url of the new item in dir)
                                ProcessButtonPress(Functions.Play)
                                _currentPlaylist.RefreshStreamURLs(Me, Settings.RefreshStreamURLsFromPLSAfter)
                            End With
                        ElseIf plPath.Length > 0 Then
                            'this is a playlist on disk from library
                            'load it into the appropriate nowplaing playlist and play it

                            If System.IO.File.Exists(plPath) Then
                                Try
                                    ' The format and the `ContainsFiles`/`ContainsStreams` flags
                                    ' come from the database record for this playlist path, not
                                    ' from the file itself.
                                    Dim dbpl As DalraLinDB.PlaylistFileTable = _db.GetPlaylistFileDBData(plPath, False)
                                    Dim plataloaded As AVPLPlaylist = Nothing

                                    'stop refreshing streamURLs if occurring
                                    _currentPlaylist.AbortRefreshStreamURLs()
                                    'clear playlist before loading 
                                    _currentPlaylist.Entries.Clear()

                                    ' AVPL files are parsed directly. M3U and PLS files are parsed
                                    ' as standard playlists and converted with
                                    ' `AVPLPlaylist.FromStandardPlaylist`.
                                    Select Case dbpl.Format
                                        Case "AVPL"
                                            'the expensive call to avpl, otherwise us standard format, see below
                                            plataloaded = PlaylistReader.ParseAVPLFile(plPath)
                                        Case "M3U"
                                            plataloaded = AVPLPlaylist.FromStandardPlaylist(PlaylistReader.ParseM3UFile(plPath))
                                        Case "PLS"
                                            plataloaded = AVPLPlaylist.FromStandardPlaylist(PlaylistReader.ParsePLSFile(plPath))
                                        Case Else
                                            ' An unrecognised format throws into the `Catch`
                                            ' below, which shows an overlay message and writes the
                                            ' full exception to the error log.
                                            Throw New Exception(Language.GetLanguageString("UnknownPlaylistFormat"))
                                    End Select
                                    ' A playlist that parses to no entries shows
                                    ' `PlaylistEmptyNoLoad` and leaves the current playing item as
                                    ' it was.
                                    If plataloaded.Entries.Count > 0 Then
                                        'assign currentplaylist to correct var
                                        If dbpl.ContainsFiles Then
                                            'add entries to podcast
                                            _currentPlaylist = GetNowPlayingPlaylistByIndex(_podcastIndex)
                                            _playingIndex = GetNowPlayingIndexByIndex(_podcastIndex)
                                            'no podcast files, assume it is a file playlist
                                            For Each p As AVPLPlaylistEntry In plataloaded.Entries
                                                Dim isPodcast As Boolean? = _db.IsFilePodcastTristate(p.FilePath)
                                                If (Not isPodcast.HasValue) OrElse (Not isPodcast.Value) Then
                                                    _currentPlaylist = GetNowPlayingPlaylistByIndex(_musicIndex)
                                                    _playingIndex = GetNowPlayingIndexByIndex(_musicIndex)
                                                    Exit For
                                                End If
                                            Next
                                        ElseIf dbpl.ContainsStreams Then
                                            'stream found in playlist file, can't be containing files b/c caught by if above
                                            'so just assume it is a stream only playlist
                                            _currentPlaylist = GetNowPlayingPlaylistByIndex(_radioIndex)
                                            _playingIndex = GetNowPlayingIndexByIndex(_radioIndex)
                                        End If
                                        ' The parsed entry objects are added as they are to the
                                        ' chosen now-playing list.
                                        For Each ple As AVPLPlaylistEntry In plataloaded.Entries
                                            _currentPlaylist.Entries.Add(ple)
                                        Next
                                        ' This records a playlist-file context: the query fields
                                        ' are blanked and `LastFilePath` holds the playlist path,
                                        ' so a restore reopens this file.
                                        _currentPlaylist.LastFileIsQuery = False
                                        _currentPlaylist.LastFileQueryWhereString = ""
                                        _currentPlaylist.LastFileQueryWhereParameters = Nothing
                                        _currentPlaylist.LastFileQueryOrder = ""
                                        _currentPlaylist.LastFilePath = plPath
                                        'start playing track at start of assigned playlist
                                        If _currentPlaylist.Entries.Count > 0 Then
                                            Dim ple As AVPLPlaylistEntry = _currentPlaylist.Entries(0)
                                            If Not ple Is Nothing Then
                                                LoadPLEIntoAudioEngine(ple)
                                                ReshuffleCurrentPlaylist()
                                            End If
                                            SetSlidingButtonStripIndex(_playingIndex, False)
                                            ProcessButtonPress(Functions.Play)
                                            _currentPlaylist.RefreshStreamURLs(Me, Settings.RefreshStreamURLsFromPLSAfter)
                                        Else
                                            MessageBox.Show(Language.GetLanguageString("PlaylistEmptyNoLoad"))
                                        End If
                                    Else
                                        MessageBox.Show(Language.GetLanguageString("PlaylistEmptyNoLoad"))
                                    End If
                                Catch ex As Exception
                                    'error loading
                                    ShowOverlayTimedMessage(Language.GetLanguageString("UnableToLoadPlaylist") & " " & ex.Message)
                                    ErrorLog.WriteToErrorLog("PrettyListMiddle_ItemClicked :: Unable to load playlist on library menu click :: " & ex.ToString)
                                End Try
                            Else
                                ShowOverlayTimedMessage(Language.GetLanguageString("PlaylistFileNotFound"))
                            End If
                        ElseIf mnuKey.Length > 0 Then
                            'is a folder/menu
                            _nextMenuBreadcrumb = _lmb.Items(lmbindex).Text
                            If _lmb.NextMenu(mnuKey, _lmb.Items(lmbindex)) Then
                                _libraryBreadcrumb.Push(_nextMenuBreadcrumb)
                                BreadcrumbLabelMain.SetBreadcrumbTextFromStack(_libraryBreadcrumb)
                                _libraryScrollPosition.Push(PrettyListMiddle.ScrollPosition)
                                PrettyListMiddle.Items = _lmb.Items
                                PrettyListMiddle.ScrollPosition = 0
                                MenuItemLeft.Enabled = True
                            End If
                        End If
                    Else
                        ' The clicked item is not in the current menu, so the user is warned and
                        ' the menu is rebuilt and rebound to the list.
                        ErrorLog.WriteToErrorLog("PrettyListMiddle.ItemClicked :: LibraryItemInvalidError")
                        MessageBox.Show(Language.GetLanguageString("LibraryItemInvalidError"), "DalraLin", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                        _lmb.RefreshMenu()
                        PrettyListMiddle.Items = _lmb.Items
                    End If

                Case _musicIndex
                    'we know the clicked item is pli, need to get AVPLE from playlist it belongs to
                    'music now playing
                    LoadAndPlayPLEFromNowPlayingList(pli, _musicPlaylist)
                    If Settings.ShowControlsAfterNowPlayingSelect Then NowPlayingListHide()
                    ReshuffleCurrentPlaylist()
                Case _podcastIndex
                    'podcast now playing
                    LoadAndPlayPLEFromNowPlayingList(pli, _podcastPlaylist)
                    If Settings.ShowControlsAfterNowPlayingSelect Then NowPlayingListHide()
                    ReshuffleCurrentPlaylist()
                Case _radioIndex
                    'stream now playing
                    LoadAndPlayPLEFromNowPlayingList(pli, _radioPlaylist)
                    If Settings.ShowControlsAfterNowPlayingSelect Then NowPlayingListHide()
                    ReshuffleCurrentPlaylist()
                Case _editorIndex
                    'editor doen't stop RefreshStreamURLs
                    Dim pleIndex As Integer = _editorPlaylist.Entries.IndexOf(pli)
                    If (pleIndex >= 0) Then
                        Dim ePLEE As New PlaylistEntryEditor With {.Database = _db, .PlaylistEntry = _editorPlaylist.Entries(pleIndex)}
                        'apply skin default colors
                        ePLEE.SetColors(Skin.FormForegroundColor, Skin.FormBackgroundColor, Skin.FormBackgroundColorTextBox)
                        If ePLEE.ShowDialog = Windows.Forms.DialogResult.OK Then
                            _editorPlaylist.Entries(pleIndex).CopyInto(ePLEE.PlaylistEntry, False)
                            PrettyListMiddle.Items = _editorPlaylist
                            SaveNPCacheFiles(CacheSaveItems.Editor)
                        End If
                    End If
                Case _settingsIndex

                    Dim selIndex As Integer = _smb.Items.IndexOf(pli)
                    If (selIndex >= 0) Then
                        Dim selEntry As SettingsEntry = _smb.Items(selIndex)
                        ' At the sections level, a click opens that section's entries. The scroll
                        ' position is kept in the single field `_settingScrollPosition` rather
                        ' than a stack, and the section name is pushed onto the settings
                        ' breadcrumb.
                        If _smb.Location = SettingsMenuBuilder.SettingsLocation.Sections Then
                            _smb.LoadMenu(selEntry.Key)
                            _settingScrollPosition = PrettyListMiddle.ScrollPosition
                            PrettyListMiddle.ScrollPosition = 0
                            PrettyListMiddle.Items = _smb.Items
                            MenuItemLeft.Enabled = True
                            _settingsBreadcrumb.Push(selEntry.Text)
                            BreadcrumbLabelMain.SetBreadcrumbTextFromStack(_settingsBreadcrumb)
                        Else
                            ' Inside a section, the control editor schema opens `ControlEditor`;
                            ' every other schema type goes through `SettingsPropertyEditor`.
                            Select Case selEntry.Schema.SchemaType
                                Case SettingsEntry.SchemaSettings.SchemaTypeEnum.CONTROL_EDITOR
                                    'load the control editor
                                    'apply skin default colors for backgrounds and fores
                                    Dim ControlEdit As New ControlEditor
                                    ControlEdit.BackColor = Skin.FormBackgroundColor
                                    ControlEdit.BackColorTextbox = Skin.FormBackgroundColorTextBox
                                    ControlEdit.ForeColor = Skin.FormForegroundColor
                                    ControlEdit.InactiveForeColor = Skin.FormForegroundInactiveColor
                                    'pass a reference to the control manager ControlContainer object (not skin object) for
                                    'sorting heuristics determined by object types using THIS copy as guide
                                    ControlEdit.Surfaces = ControlContainerMain.Surfaces
                                    ' On OK, the controls are reloaded from the INI file and the
                                    ' playback states refreshed so the rebuilt controls show the
                                    ' current state; a wait cursor is shown meanwhile.
                                    If ControlEdit.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                        Cursor.Current = Cursors.WaitCursor
                                        ControlContainerMain.LoadControlsFromINI()
                                        RefreshPlaybackStates()
                                        Cursor.Current = Cursors.Default
                                    End If
                                Case Else
                                    Dim propEditor As New SettingsPropertyEditor(selEntry)
                                    'apply skin default colors
                                    propEditor.BackColor = Skin.FormBackgroundColor
                                    propEditor.BackColorTextBox = Skin.FormBackgroundColorTextBox
                                    propEditor.ForeColor = Skin.FormForegroundColor

                                    ' Any result other than Cancel is saved. Folder lists are
                                    ' stored joined with ':', string lists joined with carriage
                                    ' returns, and every other type as a single string.
                                    ' `SaveSettings` then writes the settings out.
                                    If propEditor.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
                                        If (selEntry.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.FOLDERS) Then
                                            Settings.ValueListString(selEntry.Schema.SectionKey, selEntry.Schema.SettingsKey, ":"c) = propEditor.Value
                                        ElseIf (selEntry.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.STRING_LIST) Then
                                            Settings.ValueListString(selEntry.Schema.SectionKey, selEntry.Schema.SettingsKey, ControlChars.Cr) = propEditor.Value
                                        Else
                                            Settings.ValueString(selEntry.Schema.SectionKey, selEntry.Schema.SettingsKey) = propEditor.Value
                                        End If
                                        Settings.SaveSettings()
                                        'update changes on the fly for these settings
                                        'podcast check interval
                                        If (String.Compare(selEntry.Schema.SectionKey, "podcasts", True) = 0) AndAlso (String.Compare(selEntry.Schema.SettingsKey, "PodcastSubscriptionInterval", True) = 0) Then
                                            ' Checks are started only when they were off before
                                            ' and the new interval is positive. Example: interval
                                            ' 0 changed to 6 calls `Start`; 4 changed to 6 only
                                            ' updates `IntervalHours`.
                                            Dim checksWereOff As Boolean = (_pcm.IntervalHours <= 0)
                                            _pcm.IntervalHours = Settings.PodcastSubscriptionInterval
                                            If checksWereOff AndAlso _pcm.IntervalHours > 0 Then _pcm.Start()
                                            'system idle timer blackout
                                        ElseIf (String.Compare(selEntry.Schema.SectionKey, "general", True) = 0) AndAlso (String.Compare(selEntry.Schema.SettingsKey, "SystemIdleTimerResetWhilePlaying", True) = 0) Then
                                            ' Sleep prevention is always stopped first and
                                            ' restarted only when the setting is on, so turning it
                                            ' on or off needs no separate path.
                                            _dsm.StopPreventDeviceSleep()
                                            If Settings.SystemIdleTimerResetWhilePlaying Then _dsm.StartPreventDeviceSleep("DalraLin_Main_")
                                            'monitor startup and restart
                                        ElseIf (String.Compare(selEntry.Schema.SettingsKey, "MonitorScannedPathsRealtime", True) = 0) Then
                                            If Settings.MonitorScannedPathsRealtime Then
                                                _libraryMonitor.StartRealtimeMonitor()
                                            Else
                                                _libraryMonitor.StopRealtimeMonitor()
                                            End If
                                        ElseIf (String.Compare(selEntry.Schema.SectionKey, "library", True) = 0) AndAlso _
                                            ((String.Compare(selEntry.Schema.SettingsKey, "ScanPath", True) = 0) OrElse (String.Compare(selEntry.Schema.SettingsKey, "ExcludePath", True) = 0)) Then
                                            'library scan and excludes path changed
                                            'if updating database, restart the scan afterwards
                                            'stop all monitors immediately
                                            'start up the new monitors
                                            If _lastMonitorIsUpdating Then _libraryRestartScan = True
                                            _libraryMonitor.StopAllMonitors()
                                            Settings.RefreshScanAndExcludePathsOnNextPropertyGet()
                                            _libraryMonitor.RescanMonitoredPaths()
                                            If Settings.MonitorScannedPathsRealtime Then _libraryMonitor.StartRealtimeMonitor()
                                        ElseIf (String.Compare(selEntry.Schema.SectionKey, "display", True) = 0) AndAlso _
                                                    (String.Compare(Strings.Left(selEntry.Schema.SettingsKey, 3), "tab", True) = 0) Then
                                            SetVisibleTabs()
                                        End If
                                    End If
                            End Select
                        End If
                    End If
            End Select
        End If
    End Sub

    Private Sub PrettyListMiddle_FilterChanged(ByVal sender As System.Object, ByVal filter As String) Handles PrettyListMiddle.FilterChanged
        ' The filter text is stored in the shared `AVPLPlaylistEntry.SearchTerm` and the list
        ' repainted, so the entries see the new term when drawn.
        AVPLPlaylistEntry.SearchTerm = PrettyListMiddle.Filter
        PrettyListMiddle.InvalidateSmart()
    End Sub
    ''' <summary>
    ''' Entries are matched by reference (`Is`), so only the exact object shown in the list is
    ''' played, and a click with no match does nothing. If the entry is already loaded, Stop then
    ''' Play restarts it without reloading; otherwise it is stopped, loaded and played. Only the
    ''' first match is used.
    ''' </summary>
    Private Sub LoadAndPlayPLEFromNowPlayingList(ByVal pli As iPrettyListItem, ByVal nowplaying As AVPLPlaylist)
        For Each ple As AVPLPlaylistEntry In nowplaying
            If ple Is pli Then
                'is this the currently playing entry in the audio engine?
                'if it is, then just play
                If ple Is AVPLPlaylistEntry.CurrentPlayingItem Then
                    ProcessButtonPress(Functions.Stop)
                    ProcessButtonPress(Functions.Play)
                Else
                    'otherwise stop, load, and play
                    ProcessButtonPress(Functions.Stop)
                    LoadPLEIntoAudioEngine(ple)
                    ProcessButtonPress(Functions.Play)
                End If
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' With Nothing, only marks that no item is loaded and refreshes states. Otherwise it stops and
    ''' closes the engine and clears the labels and slider. It then sets
    ''' `AVPLPlaylistEntry.CurrentPlayingItem` before any lookups, picks `_playingIndex` from the
    ''' entry type, and opens the file or starts resolving the stream. `_noItemLoaded` tells the
    ''' later steps whether anything can be played.
    ''' </summary>
    Private Sub LoadPLEIntoAudioEngine(ByVal ple As AVPLPlaylistEntry)
        Dim NewEntry As AVPLPlaylistEntry = ple
        If Not (NewEntry Is Nothing) Then
            ' Cleared up front; only the missing-file path below sets it back to True.
            _noItemLoaded = False
            ProcessButtonPress(Functions.Stop)
            _AudioEngine.Close()
            PlaybackLabelTop.OverlayText = ""
            PlaybackLabelTop.Artist = ""
            PlaybackLabelTop.Title = ""
            PlaybackLabelTop.TrackLength = 0
            PlaybackLabelTop.TrackTime = 0
            ControlButton.TrackSliderMax = 0
            ControlButton.TrackSliderPosition = 0
            ControlContainerMain.InvalidateSmart()
            PlaybackLabelTop.ShowMemorizeIcon = False
            PlaybackLabelTop.StatusMessage = Language.GetLanguageString("Loading")
            UpdateTitle(Nothing, Nothing, Nothing, Nothing, False)
            UpdateStatusMessage()
            ' Album and track are reset so a stream or a file without a database record does not
            ' keep the previous track's values.
            _currentAlbumName = String.Empty
            _currentTrackNumber = 0
            AVPLPlaylistEntry.CurrentPlayingItem = NewEntry
            'get setup details for artist, title, album, track, etc for playable object
            If (AVPLPlaylistEntry.CurrentPlayingItem.Type <> AVPLPlaylistEntry.EntryType.STREAM) Then
                If System.IO.File.Exists(NewEntry.FilePath) Then
                    If _db.IsFilePodcast(NewEntry.FilePath) Then
                        'podcast now playing
                        _playingIndex = GetNowPlayingIndexByIndex(_podcastIndex)
                    Else
                        _playingIndex = GetNowPlayingIndexByIndex(_musicIndex)
                    End If
                    'get the album name/trackname
                    Using album As DalraLinDB.AudioFileTable = _db.GetAudioFileAlbumAndTrackNumber(NewEntry.FilePath)
                        If Not album Is Nothing Then
                            _currentAlbumName = album.Album.Trim
                            _currentTrackNumber = album.TrackNumber
                        End If
                    End Using
                    _db.UpdateLastPlayedDateToNow(NewEntry.FilePath)
                Else
                    _db.SetAudioFileNotFoundStatus(NewEntry.FilePath) = True
                    PlaybackLabelTop.StatusMessage = Language.GetLanguageString("Stopped")
                    ShowOverlayTimedMessage(Language.GetLanguageString("FileNotFound"))
                    _noItemLoaded = True
                    RefreshPlaybackStates()
                End If
            Else
                'radio now playing
                _playingIndex = GetNowPlayingIndexByIndex(_radioIndex)
            End If

            ' Files are checked for existence again before `Open`, and the artist and title labels
            ' are set just before it. Non-file entries get their address through
            ' `LoadNextCurrentPlayingItemStreamURL` instead of opening a path here.
            If _noItemLoaded = False Then
                If AVPLPlaylistEntry.CurrentPlayingItem.IsFile Then
                    If System.IO.File.Exists(AVPLPlaylistEntry.CurrentPlayingItem.FilePath) Then
                        'setup labels for this type of object, file/stream differs for now
                        PlaybackLabelTop.Artist = AVPLPlaylistEntry.CurrentPlayingItem.Artist
                        PlaybackLabelTop.Title = AVPLPlaylistEntry.CurrentPlayingItem.Title
                        _AudioEngine.Open(AVPLPlaylistEntry.CurrentPlayingItem.FilePath)
                    End If
                Else
                    LoadNextCurrentPlayingItemStreamURL(-1)
                End If
            End If
            If PrettyListMiddle.Visible Then PrettyListMiddle.InvalidateSmart()
        Else
            _noItemLoaded = True
            RefreshPlaybackStates()
            If PrettyListMiddle.Visible Then PrettyListMiddle.InvalidateSmart()
        End If
        ' When nothing was loaded, the overlay is given an empty message; the alternate status
        ' display is then turned off and the status line refreshed.
        If _noItemLoaded Then ShowOverlayTimedMessage("")
        SetStatusMessageAltShow(False)
        UpdateStatusMessage()
    End Sub

    ''' <summary>
    ''' Trims all three inputs. If both title and artist are empty, it only reports
    ''' `MemorizeSongEmpty`. Otherwise it builds an item stamped with `Date.Now`, skips it if
    ''' `CheckForDupe` finds a match, and appends it to the list file at
    ''' `Settings.MemorizedSongsPath`. Messages and the memorize icon appear only when
    ''' `showMemorizeStatusMessages` is True.
    ''' </summary>
    Private Sub SaveToMemorizedSongList(ByVal artist As String, ByVal title As String, ByVal station As String, ByVal showMemorizeStatusMessages As Boolean)
        Dim savetitle As String
        Dim savestation As String
        Dim saveartist As String

        saveartist = artist.Trim
        savetitle = title.Trim
        savestation = station.Trim
        If (savetitle.Length <= 0) AndAlso (saveartist.Length <= 0) Then
            If showMemorizeStatusMessages Then ShowOverlayTimedMessage(Language.GetLanguageString("MemorizeSongEmpty"))
        Else
            ' A fresh `MemorizedSongsList` is created on each call from the path in settings.
            Dim s As New MemorizedSongsList(Settings.MemorizedSongsPath)
            Dim m As New MemorizedSongsList.MemorizedItem With {.Artist = saveartist, .Title = savetitle, .Station = savestation, .Time = Date.Now}
            'swap if title but no artist
            If (m.Artist.Length > 0) AndAlso (m.Title.Length <= 0) Then
                m.Title = m.Artist
                m.Artist = String.Empty
            End If
            If s.CheckForDupe(m) = False Then
                ' `AppendMemorizedSong` returning False reports `MemorizeSongError`; the memorize
                ' icon is set only on success.
                If s.AppendMemorizedSong(m) Then
                    If showMemorizeStatusMessages Then
                        ShowOverlayTimedMessage(Language.GetLanguageString("MemorizeSongSuccess"))
                        PlaybackLabelTop.ShowMemorizeIcon = True
                    End If
                Else
                    If showMemorizeStatusMessages Then ShowOverlayTimedMessage(Language.GetLanguageString("MemorizeSongError"))
                End If
            Else
                If showMemorizeStatusMessages Then ShowOverlayTimedMessage(Language.GetLanguageString("MemorizeSongDupe"))
            End If
        End If
    End Sub

#End Region

End Class
