' Form code for playback and list handling: seeking, reshuffling, volume and mute, copying lists
' to and from the editor, and adding files, playlists or stream URLs to the active now-playing
' list. Changed lists are saved by one background worker. Callers push CacheSaveItems values onto
' _cacheSaveQueue, and the worker drains the queue and exits when it is empty. The queue and
' _cacheSaveThread are always changed together under the queue lock. A second worker thread checks
' whether the current song is memorized and sets the icon through the UI thread. Tab lookups fall
' back to another tab when the settings hide the requested one.
Imports System.Threading

Partial Public Class DalraLinMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Names which list file the save worker writes; each value maps to one playlist and one
    ''' Settings path in SaveNPCacheFilesThread.
    ''' </summary>
    Public Enum CacheSaveItems As Integer
        Music = 0
        Podcast = 1
        Radio = 2
        Editor = 3
    End Enum

    Private Sub TimerSeekSet_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerSeekSet.Tick
        ' Streams are never seeked; only files take the slider position.
        If Me._AudioEngine.IsStream = False Then
            Dim pos As Integer = ControlManager.ControlButton.TrackSliderPosition
            ' Keeps the seek point at least the timer interval plus one second before the end.
            ' Example: interval 500 ms and max 200 give a limit of 198.5, which CInt rounds to
            ' 198, so a slider at 199 seeks to 198.
            If pos + Me.TimerSeekSet.Interval / 1000 + 1.0 > ControlManager.ControlButton.TrackSliderMax Then
                pos = CInt(ControlManager.ControlButton.TrackSliderMax - ((Me.TimerSeekSet.Interval / 1000) + 1.0))
            ElseIf pos < 0 Then
                pos = 0
            End If
            Me._AudioEngine.Seek(pos)
        End If
    End Sub

    Private Sub ReshuffleCurrentPlaylist()
        If _menuItemControlShuffle.Checked = True AndAlso _currentPlaylist IsNot Nothing AndAlso Playlists.AVPLPlaylistEntry.CurrentPlayingItem IsNot Nothing Then
#If DEBUG Then
            Console.WriteLine("Shuffling!")
#End If
            ' Only the music and podcast lists are reshuffled; the radio or editor list is left in
            ' order. The playing item's hash is passed to ReShuffle.
            If Me._playingIndex = Me._musicIndex OrElse Me._playingIndex = Me._podcastIndex Then
                Me._currentPlaylist.ReShuffle(Playlists.AVPLPlaylistEntry.CurrentPlayingItem.GetHashCode)
            End If
        End If
    End Sub

    Private ReadOnly Property PlaylistCountForControlFunctions() As Integer
        Get
            ' Returns 0 when no now-playing list is active, so control functions see an empty list
            ' rather than Nothing.
            Dim avpl As Playlists.AVPLPlaylist = Me.ActiveNowPlayingList
            If avpl IsNot Nothing Then
                Return avpl.Count
            End If
            Return 0
        End Get
    End Property

    Private Sub ShowVolumeForm()
        Dim form As New Volume
        form.SetImages(Skin.VolumeForm_BitmapEmpty, Skin.VolumeForm_BitmapFull)
        form.BackColor = Skin.VolumeBackgroundColor
        form.Volume = Me.Volume
        form.Mute = Me.Mute
        ' Handlers apply each change live while the modal form is open, not only when it closes.
        AddHandler form.VolumeChanged, AddressOf VolumeForm_VolumeChanged
        AddHandler form.MuteChanged, AddressOf VolumeForm_MuteChanged
        Try
            form.ShowDialog()
        Finally
            ' Removed in Finally so the closed form holds no handlers into this form, even when
            ' ShowDialog throws.
            RemoveHandler form.VolumeChanged, AddressOf VolumeForm_VolumeChanged
            RemoveHandler form.MuteChanged, AddressOf VolumeForm_MuteChanged
        End Try
    End Sub

    Private Sub VolumeForm_VolumeChanged(ByVal level As Byte)
        Me.Volume = level
    End Sub
    Private Sub VolumeForm_MuteChanged(ByVal enabled As Boolean)
        Me.Mute = enabled
    End Sub

    Public Property Volume() As Byte
        Get
            Return ControlManager.ControlButton.VolumePercent
        End Get
        Set(ByVal value As Byte)
            ' Clamps out-of-range input, so 150 is stored and sent to the engine as 100.
            If value > 100 Then value = 100
            If value < 0 Then value = 0
            ControlManager.ControlButton.VolumePercent = value
            Me._AudioEngine.SetVolume(value)
            Me.ControlContainerMain.InvalidateSmart()
            ' Any volume change unmutes, and the Mute setter also updates the engine and control.
            If Me.Mute = True Then Me.Mute = False
        End Set
    End Property

    Public Property Mute() As Boolean
        Get
            Return ControlManager.ControlButton.Mute
        End Get
        Set(ByVal value As Boolean)
            ControlManager.ControlButton.Mute = value
            Me._AudioEngine.SetMute(value)
            Me.ControlContainerMain.InvalidateSmart()
        End Set
    End Property


    ''' <summary>
    ''' Returns False and changes nothing when the source is empty. The clear prompt defaults to No,
    ''' so accepting the default appends to the existing editor entries. Entries are added through
    ''' the entry copy constructor with IgnoreLoadedItem set, and the view refresh and cache save
    ''' happen only while the editor tab is current.
    ''' </summary>
    Private Function LoadIntoEditorPlaylist(ByVal src As Playlists.AVPLPlaylist) As Boolean
        If src.Count <= 0 Then
            MessageBox.Show(Language.GetLanguageString("EditorLoadListIsEmpty"), "DalraLin")
            Return False
        Else
            If _editorPlaylist.Count > 0 AndAlso _
              MessageBox.Show(Language.GetLanguageString("EditorClearCurrentList"), "DalraLin", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                _editorPlaylist.Entries.Clear()
            End If
            For Each entry As Playlists.AVPLPlaylistEntry In src.Entries

                Dim newEntry As New Playlists.AVPLPlaylistEntry(entry)
                newEntry.IgnoreLoadedItem = True
                _editorPlaylist.Entries.Add(newEntry)
            Next
            If Me._currentIndex = Me._editorIndex Then
                PrettyListMiddle.Items = Me._editorPlaylist
                SaveNPCacheFiles(CacheSaveItems.Editor)
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reverse of LoadIntoEditorPlaylist with IgnoreLoadedItem cleared. The destination's cache is
    ''' always queued, and declining the prompt appends to the destination.
    ''' </summary>
    Private Sub LoadFromEditorPlaylist(ByVal dest As Playlists.AVPLPlaylist)
        If dest.Count > 0 AndAlso _
          MessageBox.Show(Language.GetLanguageString("EditorClearDestinationList"), "DalraLin", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
            dest.Entries.Clear()
        End If
        For Each entry As Playlists.AVPLPlaylistEntry In _editorPlaylist.Entries
            Dim newEntry As New Playlists.AVPLPlaylistEntry(entry)
            newEntry.IgnoreLoadedItem = False
            dest.Entries.Add(newEntry)
        Next
        SaveNPCacheFiles(dest)
    End Sub

    ''' <summary>
    ''' Matches by reference identity against the four known lists; any other list queues nothing.
    ''' </summary>
    Private Overloads Sub SaveNPCacheFiles(ByRef avpl As Playlists.AVPLPlaylist)
        If avpl Is _musicPlaylist Then
            SaveNPCacheFiles(CacheSaveItems.Music)
        ElseIf avpl Is _podcastPlaylist Then
            SaveNPCacheFiles(CacheSaveItems.Podcast)
        ElseIf avpl Is _radioPlaylist Then
            SaveNPCacheFiles(CacheSaveItems.Radio)
        ElseIf avpl Is _editorPlaylist Then
            SaveNPCacheFiles(CacheSaveItems.Editor)
        End If
    End Sub

    ''' <summary>
    ''' Nothing is queued unless both cache settings are on.
    ''' </summary>
    Private Overloads Sub SaveNPCacheFiles(ByVal item As CacheSaveItems)
        If Settings.SaveNPCache AndAlso Settings.UpdateNPCacheAsListUpdated Then
            SyncLock _cacheSaveQueue
                _cacheSaveQueue.Enqueue(item)

                ' A worker is started only when none is registered. Checking this under the same
                ' lock the worker holds when it clears the field on an empty queue means no queued
                ' item is left without a worker.
                If _cacheSaveThread Is Nothing Then
                    _cacheSaveThread = New Thread(AddressOf SaveNPCacheFilesThread)
                    _cacheSaveThread.Name = "CacheSaveThread"
                    _cacheSaveThread.Priority = ThreadPriority.Lowest
                    SyncLock Main.MainThreadPool
                        Main.MainThreadPool.Add(_cacheSaveThread)
                    End SyncLock
                    _cacheSaveThread.Start()
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Drains the queue one item at a time and does the file write outside the lock, so producers
    ''' never wait on disk I/O. The queue is not deduplicated, so the same item queued twice is
    ''' saved twice.
    ''' </summary>
    Private Sub SaveNPCacheFilesThread()
        Try
            While _cacheSaveQuit = False
                Dim nextItem As CacheSaveItems
                SyncLock _cacheSaveQueue
                    If _cacheSaveQueue.Count = 0 Then
                        ' Cleared while still holding the queue lock, so the next SaveNPCacheFiles
                        ' call sees Nothing and starts a fresh worker.
                        _cacheSaveThread = Nothing
                        Exit While
                    End If
                    nextItem = _cacheSaveQueue.Dequeue
                End SyncLock
                Select Case nextItem
                    Case CacheSaveItems.Music : Me._musicPlaylist.SaveToFile(Settings.NowPlayingMusicPath)
                    Case CacheSaveItems.Podcast : Me._podcastPlaylist.SaveToFile(Settings.NowPlayingPodcastPath)
                    Case CacheSaveItems.Radio : Me._radioPlaylist.SaveToFile(Settings.NowPlayingRadioPath)
                    Case CacheSaveItems.Editor : Me._editorPlaylist.SaveToFile(Settings.EditorPath)
                End Select
            End While
        Catch ex As ThreadAbortException
        Catch ex As Exception
            WriteErrorOnMainThread("DalraLinMain.SaveNPCacheFilesThread :: " + ex.ToString)
        Finally
            ' Resets the quit flag so a later worker is not stopped at once.
            _cacheSaveQuit = False
            SyncLock _cacheSaveQueue
                SyncLock Main.MainThreadPool
                    Main.MainThreadPool.Remove(Thread.CurrentThread)
                End SyncLock
                ' A newer worker may already have been started after this one cleared the field,
                ' so only a reference to this thread is cleared.
                If _cacheSaveThread Is Thread.CurrentThread Then _cacheSaveThread = Nothing
            End SyncLock
        End Try
    End Sub

    Private Sub CheckMemorizeThread()
        ' Captured at entry so the Finally block removes this thread from the pool even if the
        ' field changes meanwhile.
        Dim currentThread As Thread = _checkMemorizeThread
        Try
            Dim item As New MemorizedSongsList.MemorizedItem
            item.Artist = Me._lastArtist
            item.Title = Me._lastTitle
            ' An artist with no title is treated as the title, for example artist "Intro" with
            ' empty title is checked as title "Intro" with empty artist.
            If item.Title.Length <= 0 AndAlso item.Artist.Length > 0 Then
                item.Title = item.Artist
                item.Artist = String.Empty
            End If
            If item.Artist.Length > 0 OrElse item.Title.Length > 0 Then
                ' The memorized list is read from its file on every check.
                Dim songList As New MemorizedSongsList(Settings.MemorizedSongsPath)
                SetMemorizeIcon(songList.CheckForDupe(item))
            Else
                SetMemorizeIcon(False)
            End If

        Catch ex As ThreadAbortException
            ' Any abort or failure turns the icon off rather than leaving a stale state.
            SetMemorizeIcon(False)
        Catch ex As Exception
            WriteErrorOnMainThread("DalraLinMain.CheckMemorize :: " + ex.ToString)
            SetMemorizeIcon(False)
        Finally
            If currentThread IsNot Nothing Then
                SyncLock Main.MainThreadPool
                    Main.MainThreadPool.Remove(currentThread)
                End SyncLock
            End If
        End Try
    End Sub

    Private Delegate Sub SetMemorizeIconDelegate(ByVal value As Boolean)
    Private Sub SetMemorizeIcon(ByVal value As Boolean)
        ' Called from the memorize worker, so it marshals itself back to the label's thread;
        ' Invoke blocks the worker until the UI has applied the value.
        If Me.PlaybackLabelTop.InvokeRequired Then
            Dim d As New SetMemorizeIconDelegate(AddressOf SetMemorizeIcon)
            Me.PlaybackLabelTop.Invoke(d, New Object() {value})
        Else
            Me.PlaybackLabelTop.ShowMemorizeIcon = value
        End If
    End Sub

    Private Sub TimerLongPressAnimation_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerLongPressAnimation.Tick
        Dim elapsed As Long = _longPressStopWatch.ElapsedMilliseconds
        ' Example with LongPressTime 1000: slice is 200 and comp is 250. Nothing is shown for the
        ' first 200 ms; at 600 ms the percentage is 400 / 750, about 0.53, and it reaches 1.0 at
        ' 950 ms.
        Dim slice As Long = Settings.LongPressTime / 5
        Dim comp As Long = slice + (slice / 4)
        ' Past the full press time the animation stops, and the stopwatch and percentage are reset
        ' for the next press.
        If elapsed > Settings.LongPressTime Then
            'yay, this is done, time to disable!
            Me.TimerLongPressAnimation.Enabled = False
            Me._longPressStopWatch.Reset()
            Me.PlaybackLabelTop.LongPressPercentage = 0.0
        ElseIf elapsed >= slice Then
            Me.PlaybackLabelTop.LongPressPercentage = CSng(elapsed - slice) / CSng(Settings.LongPressTime - comp)
        End If
    End Sub

    Private Sub OpenFileIntoNowPlaying()
        Dim avpl As Playlists.AVPLPlaylist = Me.ActiveNowPlayingList

        If avpl IsNot Nothing Then
            ' Nothing is added when the dialog returns no entry.
            Dim entry As Playlists.AVPLPlaylistEntry = FileSelectionDialogs.GetAudioFile(Me._db, "")

            If entry IsNot Nothing Then
                avpl.Entries.Add(entry)
                PrettyListMiddle.Items = avpl
                Me.SaveNPCacheFiles(avpl)
            End If
        End If
    End Sub
    Private Sub OpenPlaylistIntoNowPlaying()
        Dim avpl As Playlists.AVPLPlaylist = Me.ActiveNowPlayingList
        If avpl IsNot Nothing Then
            Dim newavpl As Playlists.AVPLPlaylist = FileSelectionDialogs.GetPlaylistFile()
            If newavpl IsNot Nothing Then
                ' Entries are appended after the existing ones; the view and cache save are
                ' refreshed inside the loop.
                For Each item As Playlists.AVPLPlaylistEntry In newavpl
                    avpl.Entries.Add(item)
                    PrettyListMiddle.Items = avpl
                    Me.SaveNPCacheFiles(avpl)
                Next
            End If
        End If
    End Sub

    Private Sub OpenURLIntoNowPlaying()
        Dim avpl As Playlists.AVPLPlaylist = Me.ActiveNowPlayingList
        If avpl IsNot Nothing Then
            Dim entry As New Playlists.AVPLPlaylistEntry
            ' The new entry is pre-typed as a stream, and it is added only if the editor dialog
            ' returns OK.
            entry.Type = Playlists.AVPLPlaylistEntry.EntryType.Stream
            Dim frm As New PlaylistEntryEditor
            frm.Database = Me._db
            frm.PlaylistEntry = entry
            frm.SetColors(Skin.FormForegroundColor, Skin.FormBackgroundColor, Skin.FormBackgroundColorTextBox)
            Dim dr As DialogResult = frm.ShowDialog()
            If dr = Windows.Forms.DialogResult.OK Then
                avpl.Entries.Add(frm.PlaylistEntry)
                PrettyListMiddle.Items = avpl
                Me.SaveNPCacheFiles(avpl)
            End If
        End If
    End Sub

    Private Sub SetVisibleTabs()
        ' Strip items 0, 1 and 2 are the music, podcasts and radio tabs, matching the index
        ' properties below.
        Me._buttonStripItems(0).Visible = Settings.TabMusicVisible
        Me._buttonStripItems(1).Visible = Settings.TabPodcastsVisible
        Me._buttonStripItems(2).Visible = Settings.TabRadioVisible
        ' Setting Visible does not redraw, so the strip is resnapped after all three changes.
        Me.SlidingButtonStripMain.ResnapToCurrentIndex()
    End Sub

    Public ReadOnly Property IsMusicTabVisible() As Boolean
        Get
            Return Me._buttonStripItems(0).Visible
        End Get
    End Property

    Public ReadOnly Property IsPodcastTabVisible() As Boolean
        Get
            Return Me._buttonStripItems(1).Visible
        End Get
    End Property

    Public ReadOnly Property IsRadioTabVisible() As Boolean
        Get
            Return Me._buttonStripItems(2).Visible
        End Get
    End Property

    ''' <summary>
    ''' Falls back from music to podcasts to radio. With music hidden and podcasts shown it returns
    ''' the podcast index; with all hidden it still returns the radio index.
    ''' </summary>
    Private Function GetMusicTabIndex() As Integer

        If Settings.TabMusicVisible = True Then Return Me._musicIndex
        If Settings.TabPodcastsVisible = True Then Return Me._podcastIndex
        Return Me._radioIndex
    End Function

    Private Function GetPodcastsTabIndex() As Integer

        If Settings.TabPodcastsVisible = True Then Return Me._podcastIndex
        If Settings.TabMusicVisible = True Then Return Me._musicIndex
        Return Me._radioIndex
    End Function

    ''' <summary>
    ''' With radio hidden and music shown this returns the music index; if both are hidden it
    ''' returns the podcast index whatever that tab's setting is.
    ''' </summary>
    Private Function GetRadioTabIndex() As Integer

        If Settings.TabRadioVisible = True Then Return Me._radioIndex
        If Settings.TabMusicVisible = True Then Return Me._musicIndex
        Return Me._podcastIndex
    End Function

    ''' <summary>
    ''' Picks the list of the tab a request resolves to. For example, a radio index with radio
    ''' hidden and music shown returns the music playlist.
    ''' </summary>
    Private Function GetNowPlayingPlaylistByIndex(ByVal idx As Integer) As Playlists.AVPLPlaylist
        Dim tabidx As Integer = Me.GetNowPlayingIndexByIndex(idx)
        If tabidx = Me._radioIndex Then Return Me._radioPlaylist
        If tabidx = Me._podcastIndex Then Return Me._podcastPlaylist
        Return Me._musicPlaylist
    End Function

    Private Function GetNowPlayingIndexByIndex(ByVal idx As Integer) As Integer
        ' Any index other than radio or podcast, including the editor index, takes the music
        ' fallback path.
        Select Case idx
            Case Me._radioIndex
                Return Me.GetRadioTabIndex
            Case Me._podcastIndex
                Return Me.GetPodcastsTabIndex
            Case Else
                Return Me.GetMusicTabIndex
        End Select
    End Function


End Class
