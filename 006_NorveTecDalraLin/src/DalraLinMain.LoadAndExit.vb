Imports System.IO
Imports System.Threading
Imports NorveTec.DalraLin.Playlists
Imports NorveTec.DalraLin.ControlManager

''' <summary>
''' Start-up, shared state and shut-down of the main form: what the other parts read before use.
''' </summary>
Partial Public Class DalraLinMain

    ''' <summary>
    ''' Control.Invoke needs a concrete delegate type to carry a call and its arguments onto the UI
    ''' thread. These types give it one for each signature, and WriteErrorOnMainThreadDelegate is
    ''' used that way further down.
    ''' </summary>
    Private Delegate Sub UpdateThumbnailItemDelegate(ByVal td As ThumbnailData)
    Private Delegate Sub UpdateMiscDataItemDelegate(ByVal filepath As String, ByVal album As String, ByVal albumArtist As String, ByVal genre As String)
    Private Delegate Sub lmb_CallAsyncPluginAssignItemsOnMainThreadDelegate()
    Private Delegate Sub Pcm_DownloadThreadStatusChangedDelegate(ByVal isRunning As Boolean, ByVal isDownloading As Boolean, ByVal bytesRead As Integer, ByVal bytesSize As Integer)
    Private Delegate Sub Pcm_FileIsDownloadedDelegate(ByVal filePath As String)
    Private Delegate Sub WriteErrorOnMainThreadDelegate(ByVal err As String)

    ''' <summary>
    ''' A file's album-art thumbnail, handed from the loader to the list on the UI thread; or a
    ''' library menu entry waiting for the loader to find its thumbnail.
    ''' </summary>
    Private Class ThumbnailData
        ''' <summary>
        ''' The first constructor sets filepath and bmp. The second sets only entry, so the fields a
        ''' constructor doesn't set stay Nothing.
        ''' </summary>
        Public filepath As String
        Public bmp As Bitmap
        Public entry As Library.LibraryEntry

        ''' <summary>
        ''' A loaded thumbnail: the file's path and its bitmap. entry stays Nothing.
        ''' </summary>
        Public Sub New(ByVal filepath As String, ByVal bmp As Bitmap)
            Me.filepath = filepath
            Me.bmp = bmp
        End Sub

        ''' <summary>
        ''' A library entry still waiting for its thumbnail. filepath and bmp stay Nothing here.
        ''' </summary>
        Public Sub New(ByVal entry As Library.LibraryEntry)
            Me.entry = entry
        End Sub
    End Class

#Region "Set by Main"
    ''' <summary>
    ''' The engine is stored before Volume is set, so anything the Volume setter does with
    ''' _AudioEngine sees this engine and not the old one.
    ''' </summary>
    Public Sub SetAudioEngine(ByVal engine As AudioEngine)
        _AudioEngine = engine
        Volume = ControlButton.VolumePercent
    End Sub

    ''' <summary>
    ''' Because the WithEvents field is assigned, handlers declared with Handles _pcm, such as
    ''' WriteErrorOnMainThread below, are wired to this instance.
    ''' </summary>
    Public Sub SetPodcastManager(ByVal pcm As PodcastManager)
        _pcm = pcm
    End Sub

    ''' <summary>
    ''' False until ExitApplication or the Closing handler sets it. A caller can read it after the
    ''' form has closed to tell whether shut-down went through those paths.
    ''' </summary>
    Public ReadOnly Property GracefulExit() As Boolean
        Get
            Return _gracefulExit
        End Get
    End Property
#End Region

#Region "Load"
    ''' <summary>
    ''' The view indexes 0 to 5 follow the order in which the strip buttons and floating icons are
    ''' added below. Starting _currentIndex and _playingIndex at -1, outside that range, means no
    ''' view counts as current or playing yet.
    ''' </summary>
    Private Sub DalraLinMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        _musicIndex = 0
        _podcastIndex = 1
        _radioIndex = 2
        _libraryIndex = 3
        _editorIndex = 4
        _settingsIndex = 5
        _currentIndex = -1
        _playingIndex = -1
        _noItemLoaded = True
        ' The factor is measured against a 192-unit design height. An AutoScaleDimensions height
        ' of 96 gives 0.5, and 192 gives 1.0.
        _dpiFactor = Me.AutoScaleDimensions.Height / 192.0F
        _slidingStripHeight = SlidingButtonStripMain.Height

        ' All collections and stopwatches are created before anything later in Load can reach
        ' them.
        _streamStopWatch = New Stopwatch
        _streamSongStopWatch = New Stopwatch
        _longPressStopWatch = New Stopwatch
        _cacheSaveQueue = New Queue(Of CacheSaveItems)
        _libraryScrollPosition = New Stack(Of Integer)
        _libraryBreadcrumb = New Stack(Of String)
        _settingsBreadcrumb = New Stack(Of String)
        _nowPlayingEntries = New List(Of String)
        _thumbnailEntries = New List(Of ThumbnailData)
        _thumbnailCache = New List(Of ThumbnailData)
        _controlSourceSubMenuList = New List(Of MenuItem)
        _lastArtist = String.Empty
        _lastTitle = String.Empty
        _currentAlbumName = String.Empty

        ' _db must exist before the menu builder and the library monitor, because both take it in
        ' their constructors.
        _db = New DalraLinDB
        NewLibraryMenuBuilder()
        _libraryIsEnabled = True
        _smb = New SettingsMenuBuilder
        _em = New EventManager
        _dsm = New DeviceSleepManager
        _libraryMonitor = New Library.Monitor(_db)
        ' Each breadcrumb stack starts with its localized root label, so the first entry pushed
        ' later sits under it.
        _libraryBreadcrumb.Push(GetLanguageString("Library"))
        _settingsBreadcrumb.Push(GetLanguageString("Settings"))

        ' LoadNPCacheFile always returns a playlist object, even empty, so none of these four
        ' fields is Nothing after Load.
        _musicPlaylist = LoadNPCacheFile(Settings.NowPlayingMusicPath)
        _podcastPlaylist = LoadNPCacheFile(Settings.NowPlayingPodcastPath)
        _radioPlaylist = LoadNPCacheFile(Settings.NowPlayingRadioPath)
        _editorPlaylist = LoadNPCacheFile(Settings.EditorPath)
        _currentPlaylist = _musicPlaylist

        ' Each button carries its view index. Clicking a button raises SwitchToViewIndex with that
        ' index.
        _buttonStripItems = New MobilePrettyGui.EnumerableInterfaceList(Of BottomStripButton, MobilePrettyGui.iSlidingButtonStripItem)
        _buttonStripItems.Add(NewBottomStripButton("Music", _musicIndex, Skin.SkinBitmapBottomRow_Music, Skin.SkinBitmapBottomRowHL_Music))
        _buttonStripItems.Add(NewBottomStripButton("Podcasts", _podcastIndex, Skin.SkinBitmapBottomRow_Podcast, Skin.SkinBitmapBottomRowHL_Podcast))
        _buttonStripItems.Add(NewBottomStripButton("Radio", _radioIndex, Skin.SkinBitmapBottomRow_Radio, Skin.SkinBitmapBottomRowHL_Radio))
        _buttonStripItems.Add(NewBottomStripButton("Library", _libraryIndex, Skin.SkinBitmapBottomRow_DB, Skin.SkinBitmapBottomRowHL_DB))
        _buttonStripItems.Add(NewBottomStripButton("Editor", _editorIndex, Skin.SkinBitmapBottomRow_Playlist, Skin.SkinBitmapBottomRowHL_Playlist))
        _buttonStripItems.Add(NewBottomStripButton("Settings", _settingsIndex, Skin.SkinBitmapBottomRow_Settings, Skin.SkinBitmapBottomRowHL_Settings))
        SlidingButtonStripMain.Items = _buttonStripItems
        ' The icons are listed in the same order as the buttons, so an icon's list position equals
        ' its tab index.
        ControlContainerMain.FloatingMessageIcons = New List(Of Bitmap)(New Bitmap() {Skin.SkinBitmapFloatingIcon_Music, Skin.SkinBitmapFloatingIcon_Podcast, Skin.SkinBitmapFloatingIcon_Radio, _
                                                                                      Skin.SkinBitmapFloatingIcon_DB, Skin.SkinBitmapFloatingIcon_Playlist, Skin.SkinBitmapFloatingIcon_Settings})
        SetVisibleTabs()
        ApplySkinColors()
        PlaybackLabelTop.SetDefaultControlHeight()

        ' These handlers are attached only after the state above exists.
        AddHandler Me.Resize, AddressOf Me_Resize
        AddHandler Me.Activated, AddressOf Me_Activate

        PlaybackLabelTop.OverlayText = GetLanguageString("NoItemLoaded")
        ' Keys reach the form before the focused child control, which would otherwise take them.
        KeyPreview = True
        ContextMenuItemNowPlayingEditItem.Text = GetLanguageString("ContextMenuEditItem")
        ContextMenuItemNowPlayingRemoveItem.Text = GetLanguageString("ContextMenuRemoveItem")
        ContextMenuItemNowPlayingRefreshStreamURLs.Text = GetLanguageString("ContextMenuRefreshStreamURLs")
        ContextMenuItemNowPlayingMoveUp.Text = GetLanguageString("ContextMenuMoveUp")
        ContextMenuItemNowPlayingMoveDown.Text = GetLanguageString("ContextMenuMoveDown")
        ContextMenuItemEditorRemoveItem.Text = GetLanguageString("ContextMenuRemoveItem")
        ContextMenuItemEditorMoveUp.Text = GetLanguageString("ContextMenuMoveUp")
        ContextMenuItemEditorMoveDown.Text = GetLanguageString("ContextMenuMoveDown")
        ' _isFinishedLoading is set before the first tab switch below.
        CreateMenuItems()
        _isFinishedLoading = True
        Dim firstTab As Integer = GetMusicTabIndex()
        ' Start-up passes False here, while a button click passes True through
        ' BottomStripButton_SwitchToViewIndex.
        SetSlidingButtonStripIndex(firstTab, False)
        UpdateStatusMessage()
        ' The rest of start-up runs in TimerAfterLoad_Tick. That happens on a later tick, after
        ' Load has returned.
        TimerAfterLoad.Enabled = True
    End Sub

    ''' <summary>
    ''' The library's menus, read from Library.ini, with their plug-in callbacks joined.
    ''' </summary>
    Private Sub NewLibraryMenuBuilder()
        ' The handlers are joined as soon as the builder exists, so none of its events can be
        ' raised while unhandled.
        _lmb = New Library.MenuBuilder(_db)
        AddHandler _lmb.CallAsyncPluginAssignItemsOnMainThread, AddressOf lmb_CallAsyncPluginAssignItemsOnMainThread
        AddHandler _lmb.SetListEnabled, AddressOf lmb_SetListEnabled
    End Sub

    Private Function NewBottomStripButton(ByVal key As String, ByVal index As Integer, ByVal main As Bitmap, ByVal highlight As Bitmap) As BottomStripButton
        ' The caption comes from the language table by key. The source rectangles cover the whole
        ' bitmap: a 64x48 image gives Rectangle(0, 0, 64, 48).
        Dim b As New BottomStripButton(GetLanguageString(key), index, main, New Rectangle(0, 0, main.Width, main.Height), highlight, New Rectangle(0, 0, highlight.Width, highlight.Height))
        b.Visible = True
        AddHandler b.SwitchToViewIndex, AddressOf BottomStripButton_SwitchToViewIndex
        Return b
    End Function

    ''' <summary>
    ''' Every button click lands here and switches views with True as the second argument.
    ''' </summary>
    Private Sub BottomStripButton_SwitchToViewIndex(ByVal index As Integer)
        SetSlidingButtonStripIndex(index, True)
    End Sub

    ''' <summary>
    ''' When SaveNPCache is off or the file is missing, nothing is read and an empty playlist comes
    ''' back. A failed load is logged with its path, and the playlist object is still returned so
    ''' start-up can go on.
    ''' </summary>
    Private Function LoadNPCacheFile(ByVal path As String) As AVPLPlaylist
        Dim avpl As New AVPLPlaylist
        Try
            If Settings.SaveNPCache AndAlso File.Exists(path) Then avpl.LoadFromFile(path)
        Catch ex As Exception
            ErrorLog.WriteToErrorLog("DalraLinMain.LoadNPCacheFile :: " & path & " :: " & ex.ToString)
        End Try
        Return avpl
    End Function

    ''' <summary>
    ''' Copies the skin's colours and bitmaps onto the form and its child controls. The list's item
    ''' colours are gathered into one ListColors and assigned together through SuggestedItemColors.
    ''' </summary>
    Private Sub ApplySkinColors()
        Me.BackColor = Skin.FormBackgroundColor
        Me.ForeColor = Skin.FormForegroundColor
        PlaybackLabelTop.BackColor = Skin.FormBackgroundColor
        PlaybackLabelTop.ForeColor = Skin.TrackInfoMainTextColor
        PlaybackLabelTop.OverlayForeColor = Skin.TrackInfoOverlayTextColor
        PlaybackLabelTop.HugeOverlayForeColor = Skin.TrackInfoLargeTimerTextColor
        PlaybackLabelTop.BottomStatusStripForeColor = Skin.TrackInfoStatusStripTextColor
        PlaybackLabelTop.LongPressIndicatorColor = Skin.TrackInfoLongPressIndicatorColor
        PlaybackLabelTop.BackgroundBitmap = Skin.SkinBitmapTopLabel_Background
        PlaybackLabelTop.MemorizedIconBitmap = Skin.SkinBitmapTopLabel_MemorizedIcon
        PlaybackLabelTop.StatusBarTopBitmap = Skin.SkinBitmapStatusBar_Top
        PlaybackLabelTop.StatusBarBottomBitmap = Skin.SkinBitmapStatusBar_Bottom
        PlaybackLabelTop.StatusBarHighlightTopBitmap = Skin.SkinBitmapStatusBarHighlight_Top
        PlaybackLabelTop.StatusBarHighlightBottomBitmap = Skin.SkinBitmapStatusBarHighlight_Bottom
        BreadcrumbLabelMain.BackColor = Skin.ListBackgroundColorSelected
        BreadcrumbLabelMain.ForeColor = Skin.ListTextColorHighlight
        PrettyListMiddle.BackColor = Skin.ListBackgroundColorEmpty
        PrettyListMiddle.ForeColor = Skin.ListTextColorPrimary
        PrettyListMiddle.ScrollBarBackColor = Skin.ListScrollBarBackgroundColor
        PrettyListMiddle.ScrollBarForeColor = Skin.ListScrollBarForegroundColor
        PrettyListMiddle.ScrollBarHighlightBackColor = Skin.ListScrollBarBackgroundHighlightColor
        PrettyListMiddle.ScrollBarHighlightForeColor = Skin.ListScrollBarForegroundHighlightColor
        PrettyListMiddle.ListIsEmptyString = GetLanguageString("ListIsEmpty")
        Dim colors As New MobilePrettyGui.PrettyList.ListColors
        colors.BackgroundColor = Skin.ListBackgroundColor
        colors.BackgroundColorAlternate = Skin.ListBackgroundColorAlternate
        colors.BackgroundColorSelected = Skin.ListBackgroundColorSelected
        colors.TextColor1 = Skin.ListTextColorPrimary
        colors.TextColor2 = Skin.ListTextColorSecondary
        colors.TextColor3 = Skin.ListTextColorHighlight
        colors.TextColor4 = Skin.ListTextColorActive
        colors.TextcolorSelected = Skin.ListTextColorSelected
        colors.NavigationFrameColor = Skin.ListKeypadNavigationFrame
        PrettyListMiddle.SuggestedItemColors = colors
        ControlContainerMain.BackColor = Skin.ControlsBackgroundColor
        ControlContainerMain.ForeColor = Skin.ControlsOverlayTextColor
        SlidingButtonStripMain.BackColor = Skin.FormBackgroundColor
        SlidingButtonStripMain.ForeColor = Skin.FormForegroundColor
    End Sub

    ''' <summary>
    ''' The timer is turned off first, so this work runs only once.
    ''' </summary>
    Private Sub TimerAfterLoad_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerAfterLoad.Tick
        TimerAfterLoad.Enabled = False
        If Settings.SystemIdleTimerResetWhilePlaying Then _dsm.StartPreventDeviceSleep("DalraLin_Main_")
        ' The interval is set before the check. A value of 0 or less leaves the podcast manager
        ' unstarted.
        _pcm.IntervalHours = Settings.PodcastSubscriptionInterval
        ' An interval of 0 turns the checks off.
        If _pcm.IntervalHours > 0 Then _pcm.Start()
        ' A full scan on start-up takes precedence. When it is on, the realtime monitor is not
        ' started here.
        If Settings.PerformFullScanOnStartup Then
            TimerStartFullScan.Enabled = True
        ElseIf Settings.MonitorScannedPathsRealtime Then
            _libraryMonitor.StartRealtimeMonitor()
        End If
        ' The event manager hears of the start only after all the above has been set going.
        _em.OnApplicationStart()
    End Sub
#End Region

#Region "State shown on the screen"
    ''' <summary>
    ''' Sets every control button's play state from the state the form keeps.
    ''' </summary>
    Private Sub RefreshPlaybackStates()
        ' A call from another thread is passed synchronously to the UI thread and then returns.
        ' That way the body below runs only on the UI thread.
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf RefreshPlaybackStates))
            Return
        End If
        ' isStream is False when no engine has been set.
        Dim isStream As Boolean = _AudioEngine IsNot Nothing AndAlso _AudioEngine.IsStream
        Dim isPlaying As Boolean = (_lastStatus = AudioEngine.MAP_STATUS.PLAY)
        Dim isPaused As Boolean = (_lastStatus = AudioEngine.MAP_STATUS.PAUSE)
        ControlContainerMain.PlayStateCallback(_lastIsReady, Not _noItemLoaded, _lastIsWait, isPlaying, isPaused, isStream, PlaylistCountForControlFunctions)
        PlaybackLabelTop.IsReady = _lastIsReady
    End Sub

    ''' <summary>
    ''' The status line: the play state and bitrate, or for a stream its connection state,
    ''' alternating with the station's name.
    ''' </summary>
    Private Sub UpdateStatusMessage()
        ' The call is marshalled to the UI thread in the same way as RefreshPlaybackStates.
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf UpdateStatusMessage))
            Return
        End If
        Dim msg As String
        ' Each message key is built from an enum name. A _lastStatus of PLAY looks up
        ' "StatusPLAY", and a stream status looks up "Stream" followed by its name.
        If _noItemLoaded Then
            msg = GetLanguageString("NoItemLoaded")
        ElseIf _AudioEngine IsNot Nothing AndAlso _AudioEngine.IsStream AndAlso _lastStatus <> AudioEngine.MAP_STATUS.STOP Then
            ' The station's name is used only while the alternate flag is set and the name isn't
            ' empty. Otherwise the connection state is shown.
            If _showStatusMessageAlt AndAlso _AudioEngine.StationTitle.Length > 0 Then
                msg = _AudioEngine.StationTitle
            Else
                msg = GetLanguageString("Stream" & _lastStreamStatus.ToString())
            End If
        Else
            msg = GetLanguageString("Status" & _lastStatus.ToString())
        End If
        ' The bitrate is appended only while playing, for files and streams alike. A rate of 128
        ' gives the play-state text followed by " - 128 kbps".
        If _statusBitrate > 0 AndAlso _lastStatus = AudioEngine.MAP_STATUS.PLAY Then msg &= " - " & _statusBitrate & " kbps"
        PlaybackLabelTop.StatusMessage = msg
    End Sub

    ''' <summary>
    ''' Shows an artist and title; Nothing shows the current entry's own. The real values are what
    ''' is memorized; resetTimer restarts the song's stopwatch.
    ''' </summary>
    Private Sub UpdateTitle(ByVal artist As String, ByVal title As String, ByVal realArtist As String, ByVal realTitle As String, ByVal resetTimer As Boolean)
        ' Invoke reuses the engine's TitleDataChangedEventHandler type, whose parameter list must
        ' match this method's for the call to go through.
        If Me.InvokeRequired Then
            Me.Invoke(New AudioEngine.TitleDataChangedEventHandler(AddressOf UpdateTitle), New Object() {artist, title, realArtist, realTitle, resetTimer})
            Return
        End If
        Dim item As AVPLPlaylistEntry = AVPLPlaylistEntry.CurrentPlayingItem
        ' Only Nothing falls back to the current entry. An empty string passed in is shown as
        ' empty. For a stream the subtitle stands in for the artist.
        If artist Is Nothing Then artist = If(item Is Nothing, String.Empty, If(item.IsStream, item.StreamSubtitle, item.Artist))
        If title Is Nothing Then title = If(item Is Nothing, String.Empty, If(item.IsStream, item.StreamTitle, item.Title))
        PlaybackLabelTop.Artist = artist
        PlaybackLabelTop.Title = title
        ' The displayed and real values can differ. Nothing becomes an empty string, so
        ' _lastArtist and _lastTitle are never Nothing.
        _lastArtist = If(realArtist, String.Empty)
        _lastTitle = If(realTitle, String.Empty)
        If resetTimer Then
            _streamSongStopWatch.Reset()
            _streamSongStopWatch.Start()
        End If
        ' The memorize check runs only for streams, and only when no earlier check thread is still
        ' alive, so at most one runs at a time.
        If _AudioEngine IsNot Nothing AndAlso _AudioEngine.IsStream AndAlso (_checkMemorizeThread Is Nothing OrElse Not _checkMemorizeThread.IsAlive) Then
            _checkMemorizeThread = New Thread(AddressOf CheckMemorizeThread)
            _checkMemorizeThread.IsBackground = True
            ' Main.MainThreadPool is shared, so it is changed only under its lock. IsBackground
            ' keeps the thread from holding the process open.
            SyncLock Main.MainThreadPool
                Main.MainThreadPool.Add(_checkMemorizeThread)
            End SyncLock
            _checkMemorizeThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' The podcast manager may raise this from another thread. The call is marshalled to the UI
    ''' thread, where it re-enters and takes the Else branch.
    ''' </summary>
    Public Sub WriteErrorOnMainThread(ByVal err As String) Handles _pcm.WriteErrorOnMainThread
        If Me.InvokeRequired Then
            Me.Invoke(New WriteErrorOnMainThreadDelegate(AddressOf WriteErrorOnMainThread), New Object() {err})
        Else
            ErrorLog.WriteToErrorLog(err)
        End If
    End Sub
#End Region

#Region "Exit"
    ''' <summary>
    ''' The program's own way out: the form closes on the next tick, and the closing handler
    ''' saves and stops what runs; Main then ends the engine and logs the end.
    ''' </summary>
    Private Sub ExitApplication()
        ' The flag is set before the timer starts, so it is already True when the Closing handler
        ' runs. Closing from a timer tick lets the current call return before the form closes.
        _gracefulExit = True
        TimerClosing.Enabled = True
    End Sub

    Private Sub TimerClosing_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerClosing.Tick
        ' The timer is turned off before Close, so Close is called once from here.
        TimerClosing.Enabled = False
        Me.Close()
    End Sub

    Private Sub DalraLinMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' A second Closing event returns at once, so shut-down work never runs twice. e.Cancel is
        ' never set, so the close always proceeds.
        If _isExiting Then Return
        _isExiting = True
        _gracefulExit = True
        Try
            ' These timers are stopped first, so none of their ticks fire while the rest is torn
            ' down.
            For Each t As System.Windows.Forms.Timer In New System.Windows.Forms.Timer() {TimerTrackCounter, TimerStreamRetry, TimerUpdateTrackPositionInDB, TimerFwdRewind, TimerStartFullScan, TimerStreamTitleFlip}
                t.Enabled = False
            Next
            If _em IsNot Nothing Then _em.OnApplicationExit()
            If _AudioEngine IsNot Nothing Then
                _AudioEngine.GracefulExit = True
                ' The position is saved only for a file that is playing, using the time the top
                ' label shows.
                If _lastStatus = AudioEngine.MAP_STATUS.PLAY AndAlso AVPLPlaylistEntry.CurrentPlayingItem IsNot Nothing AndAlso AVPLPlaylistEntry.CurrentPlayingItem.IsFile Then
                    UpdateDatabaseLastPlayPosition(AVPLPlaylistEntry.CurrentPlayingItem, PlaybackLabelTop.TrackTime)
                End If
            End If
            If _libraryMonitor IsNot Nothing Then _libraryMonitor.StopAllMonitors()
            If _dsm IsNot Nothing Then _dsm.StopPreventDeviceSleep()
            ' The quit flag is set before the join, so the cache-save thread can end on its own.
            ' Join waits at most 2000 ms, and closing continues whether or not the thread has
            ' finished.
            _cacheSaveQuit = True
            If _cacheSaveThread IsNot Nothing Then _cacheSaveThread.Join(2000)
            ' Each playlist is saved to the path Load read it from, so the next start picks it up
            ' again.
            If Settings.SaveNPCache AndAlso _musicPlaylist IsNot Nothing Then
                _musicPlaylist.SaveToFile(Settings.NowPlayingMusicPath)
                _podcastPlaylist.SaveToFile(Settings.NowPlayingPodcastPath)
                _radioPlaylist.SaveToFile(Settings.NowPlayingRadioPath)
                _editorPlaylist.SaveToFile(Settings.EditorPath)
            End If
        Catch ex As Exception
            ' Any exception is logged and the close goes on. Steps after the failing one are
            ' skipped.
            ErrorLog.WriteToErrorLog("DalraLinMain.Closing :: " & ex.ToString)
        End Try
    End Sub
#End Region

End Class
