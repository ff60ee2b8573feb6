' Routes button events from the control surface and the bottom slide strip into playback, list
' navigation and soft-key menus. SetSlidingButtonStripIndex switches surfaces: music, podcast and
' radio show a control surface, while library, editor and settings show the shared middle list,
' whose scroll position is saved and restored per surface. After each switch, UpdateBottomMenu
' rebuilds the soft keys. Container button events flow through ProcessButtonDown,
' ProcessButtonDrag and ProcessButtonUp. A down event arms a long-press timer that later calls
' ProcessButtonLong with the stored function and parameter, and the up event cancels that timer.
' Multi-function codes are resolved to a concrete function from the current playback state and
' then handled recursively, and track changes go through LoadPreviousOrNextTrack, with play
' positions written to _db.
Imports System.Threading
Imports Microsoft.WindowsCE.Forms
Imports Microsoft.WindowsMobile.Status
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports LibraryPlugin
Imports Settings
Imports Language
Imports Ini
Imports Skin
Imports TagsMP3WMA
Imports TagXiph
Imports ErrorLog
Imports NorveTec.DalraLin.Playlists
Imports MobilePrettyGui
Imports System.Drawing
Imports System.Data.SqlServerCe
Imports NorveTec.DalraLin.ControlManager.ControlFunctions
Imports OpenNETCF
Imports OpenNETCF.GDIPlus
Imports OpenNETCF.WindowsCE
Imports OpenNETCF.Win32
Imports OpenNETCF.IO
Imports System.Drawing.Design
Imports System.Xml


Partial Public Class DalraLinMain
    Inherits Form


#Region "Surface Slide Handling"


    ''' <summary>
    ''' Sets the selected BottomMenuButton, sets the currently selected surface, updates the ListView
    ''' and draws the currently selected surface and the menu.
    ''' </summary>
    ''' <param name="index">Index of the item to select.</param>
    ''' <param name="showFloatingMessage">Whether the name of the selected item is shown as a floating message.</param>
    Private Sub SetSlidingButtonStripIndex(ByVal index As Integer, ByVal showFloatingMessage As Boolean)

        ' Selections that arrive before loading has finished are dropped entirely: nothing is
        ' saved or redrawn, and _currentIndex keeps its old value.
        If _isFinishedLoading = False Then Exit Sub

        ' Reselecting the current index does nothing, so saved scroll positions are not
        ' overwritten and the menus are not rebuilt.
        If index = _currentIndex Then Exit Sub

        ' Before leaving a list surface, remember how far its list was scrolled so the matching
        ' case below can restore it on return; the playback surfaces keep no position because they
        ' do not show the list.
        Select Case _currentIndex
            Case _libraryIndex
                _libraryScrollPositionSlide = PrettyListMiddle.ScrollPosition

            Case _editorIndex
                _editorScrollPositionSlide = PrettyListMiddle.ScrollPosition

            Case _settingsIndex
                _settingScrollPositionSlide = PrettyListMiddle.ScrollPosition

        End Select

        ' _currentIndex is updated first because the floating message, the surface checks and the
        ' final Select all read the new value.
        _currentIndex = index

        ' The floating message shows the strip's selected item name and is hidden after 500, with
        ' True passed for the three playback surfaces and False for the others.
        If showFloatingMessage Then
            ControlContainerMain.ShowFloatingMessage(index, SlidingButtonStripMain.SelectedItem.Name)
            If (_currentIndex = _musicIndex) OrElse _
                (_currentIndex = _podcastIndex) OrElse _
                (_currentIndex = _radioIndex) Then
                ControlContainerMain.HideFloatingMessage(500, True)
            Else
                ControlContainerMain.HideFloatingMessage(500, False)
            End If
        End If

        ' Give the container the new index only when it differs from the current surface and is
        ' within the surface count; otherwise the surface is cleared to -1. If the index already
        ' equals the current surface, it goes to -1 here, and only the playback cases below set it
        ' back.
        If _currentIndex <> ControlContainerMain.CurrentSurface AndAlso
            index < ControlContainerMain.Surfaces.Count Then
            ControlContainerMain.CurrentSurface = _currentIndex
        Else
            ControlContainerMain.CurrentSurface = -1
        End If

        ' The top label keeps the user's last size only when the input panel is off and a control
        ' surface is showing. The input panel state read here is the one from before this method
        ' disables it at the end.
        If InputPanelMain.Enabled = False AndAlso
            ControlContainerMain.CurrentSurface >= 0 Then
            PlaybackLabelTop.SmallMode = _lastSmallLabel
        Else
            PlaybackLabelTop.SmallMode = True
        End If

        ' Move the strip's selection only when it is not already on this index or no slide item is
        ' recorded, so a switch made from code is also reflected on the strip.
        If SlidingButtonStripMain.LastSlideItem Is Nothing OrElse _currentIndex <> SlidingButtonStripMain.LastSlideItemIndex Then
            SlidingButtonStripMain.SetSelectedItemIndexNoRaise(index)
        End If

        ' Playback surfaces show their control surface and clear _prettyListMiddleShouldBeVisible,
        ' so the delayed-hide handler will not bring the list back. List surfaces clear the
        ' surface to -1 and set that flag, so the list reappears once the floating message has
        ' gone.
        Select Case _currentIndex
            Case _musicIndex
                ControlContainerMain.CurrentSurface = _currentIndex
                _prettyListMiddleShouldBeVisible = False
                PrettyListMiddleHide()
                PrettyListMiddle.Enabled = True

            Case _podcastIndex
                ControlContainerMain.CurrentSurface = _currentIndex
                _prettyListMiddleShouldBeVisible = False
                PrettyListMiddleHide()
                PrettyListMiddle.Enabled = True

            Case _radioIndex
                ControlContainerMain.CurrentSurface = _currentIndex
                _prettyListMiddleShouldBeVisible = False
                PrettyListMiddleHide()
                PrettyListMiddle.Enabled = True

            Case _libraryIndex
                ControlContainerMain.CurrentSurface = -1
                _prettyListMiddleShouldBeVisible = True
                PrettyListMiddleHide()
                BreadcrumbLabelMain.SetBreadcrumbTextFromStack(_libraryBreadcrumb)
                ' The library list takes its items from _lmb and the scroll position saved when
                ' the library was last left.
                PrettyListMiddle.Items = _lmb.Items
                PrettyListMiddle.ScrollPosition = _libraryScrollPositionSlide

                'When PrettyList.ClearFocus gets called by PrettyListMiddleHide it doesn't
                'properly reset the list's Enabled value. It would always be true.
                'We wait for a convenient time to set the correct value once the prettylist is loaded.
                SyncLock PrettyListMiddle
                    PrettyListMiddle.Enabled = _libraryIsEnabled
                End SyncLock

                'Refresh dynamic lists like albums and track lists
                If Settings.RefreshItemListAfter >= 0 Then
                    ' Only lists made of playlist entries are refreshed, and a negative
                    ' RefreshItemListAfter disables the refresh.
                    If _lmb.ItemsAreAVPLEntries Then
                        ' For example, with a setting of 10 and a last refresh 12 minutes ago, the
                        ' menu is rebuilt and the list jumps to the top instead of keeping the
                        ' restored position.
                        If DateTime.Now.Subtract(_lmb.LastRefreshTime).TotalMinutes >= Settings.RefreshItemListAfter Then
                            _lmb.RefreshMenu()
                            PrettyListMiddle.Items = _lmb.Items
                            PrettyListMiddle.ScrollPosition = 0
                        End If
                    End If
                End If

            ' The editor is always enabled, shows _editorPlaylist, and leaves the breadcrumb
            ' untouched.
            Case _editorIndex
                ControlContainerMain.CurrentSurface = -1
                _prettyListMiddleShouldBeVisible = True
                PrettyListMiddleHide()
                PrettyListMiddle.Enabled = True
                PrettyListMiddle.Items = _editorPlaylist
                PrettyListMiddle.ScrollPosition = _editorScrollPositionSlide

            Case _settingsIndex
                ControlContainerMain.CurrentSurface = -1
                _prettyListMiddleShouldBeVisible = True
                PrettyListMiddleHide()
                ' DalraLin 4.0 - Optimization: UI scroll should work
                PrettyListMiddle.Enabled = True
                ' Settings items come from _smb, and the breadcrumb is set from the settings stack
                ' after the items are in place.
                PrettyListMiddle.Items = _smb.Items
                PrettyListMiddle.ScrollPosition = _settingScrollPositionSlide
                BreadcrumbLabelMain.SetBreadcrumbTextFromStack(_settingsBreadcrumb)

        End Select

        ' Every completed switch ends with the input panel off, refreshed playback states, and
        ' soft keys rebuilt for the new surface.
        InputPanelMain.Enabled = False
        RefreshPlaybackStates()
        UpdateBottomMenu()
    End Sub
#End Region

#Region "Menu Handling"


    ''' <summary>
    ''' Rebuilds both soft keys for the current surface. The right key starts enabled with "Menu",
    ''' and its submenu is filled by the surface-specific SetMenu call.
    ''' </summary>
    Private Sub UpdateBottomMenu()

        MenuItemRight.Enabled = True
        MenuItemRight.Text = GetLanguageString("Menu")
        Select Case _currentIndex
            Case _musicIndex, _podcastIndex, _radioIndex

                ' On playback surfaces, the middle list's visibility chooses between now-playing
                ' mode and control mode for the left key's caption and the right key's submenu.
                If PrettyListMiddle.Visible Then
                    MenuItemLeft.Enabled = True
                    MenuItemRight.Enabled = True
                    MenuItemLeft.Text = GetLanguageString("SoftKeyControls")
                Else
                    MenuItemLeft.Enabled = True
                    MenuItemRight.Enabled = True
                    MenuItemLeft.Text = GetLanguageString("SoftKeyNowPlaying")
                End If


                Select Case _currentIndex
                    Case _musicIndex
                        If PrettyListMiddle.Visible Then
                            ' Music and podcast pass False to SetMenuNowPlaying, while radio
                            ' passes True.
                            SetMenuNowPlaying(MenuItemRight.MenuItems, False)
                        Else
                            SetMenuMusic(MenuItemRight.MenuItems)
                        End If

                    Case _podcastIndex
                        If PrettyListMiddle.Visible Then
                            SetMenuNowPlaying(MenuItemRight.MenuItems, False)
                        Else
                            SetMenuPodcast(MenuItemRight.MenuItems)
                        End If

                    Case _radioIndex
                        If PrettyListMiddle.Visible Then
                            SetMenuNowPlaying(MenuItemRight.MenuItems, True)
                        Else
                            SetMenuRadio(MenuItemRight.MenuItems)
                        End If

                End Select

            Case _libraryIndex
                ' Back is enabled only while the library menu builder can go up a level.
                MenuItemLeft.Enabled = _lmb.CanGoPreviousMenu
                MenuItemLeft.Text = GetLanguageString("Back")
                SetMenuLibrary(MenuItemRight.MenuItems)

            Case _editorIndex
                MenuItemLeft.Enabled = True
                MenuItemLeft.Text = GetLanguageString("SoftKeyOrganize")
                SetMenuEditor(MenuItemRight.MenuItems)

            Case _settingsIndex
                ' Back is enabled only while the settings menu builder can go up a level.
                MenuItemLeft.Enabled = _smb.CanGoPreviousMenu
                MenuItemLeft.Text = GetLanguageString("Back")
                SetMenuSettings(MenuItemRight.MenuItems)

            ' An index matching no known surface leaves both soft keys disabled, blank and without
            ' submenus.
            Case Else
                MenuItemLeft.Enabled = False
                MenuItemLeft.Text = ""
                MenuItemLeft.MenuItems.Clear()
                MenuItemRight.Enabled = False
                MenuItemRight.Text = ""
                MenuItemRight.MenuItems.Clear()

        End Select
    End Sub

#End Region

#Region "Control Processing"
    ''' <summary>
    ''' The container reports functions as raw integers. They are passed to the enum-typed handlers,
    ''' so codes in the multi-function range reach the range cases there.
    ''' </summary>
    Private Sub ControlContainerMain_ButtonDown(ByVal func As Integer, ByVal param As Integer) Handles ControlContainerMain.ButtonDown
        ProcessButtonDown(func, param)
    End Sub

    Private Sub ControlContainerMain_ButtonDrag(ByVal func As Integer, ByVal param As Integer) Handles ControlContainerMain.ButtonDrag
        ProcessButtonDrag(func, param)
    End Sub

    Private Sub ControlContainerMain_ButtonUp(ByVal func As Integer, ByVal param As Integer) Handles ControlContainerMain.ButtonUp
        ProcessButtonUp(func, param)
    End Sub

    Private Sub ControlContainerMain_RefreshPlayStates() Handles ControlContainerMain.RefreshPlayStates
        'We force the overlay for a refresh, as adding attached ControlState objects using XML edits
        'does not cause a reset of the displayed state. We change the Status message (preserving the
        'Overlay and resetting the topbar state) to keep the overlay message correct.
        UpdateStatusMessage()
        RefreshPlaybackStates()
    End Sub

    ''' <summary>
    ''' Runs when the container's delayed hide completes and shows the middle list only if the last
    ''' surface switch asked for it.
    ''' </summary>
    Private Sub ControlContainerMain_DelayedHideFinished() Handles ControlContainerMain.DelayedHideFinished
        If _prettyListMiddleShouldBeVisible Then
            PrettyListMiddleShow()
        End If
    End Sub


    ''' <summary>
    ''' The parameterless overloads pass 0, which, for example, makes MuteToggle a plain mute
    ''' instead of volume stepping.
    ''' </summary>
    Private Sub ProcessButtonPress(ByVal func As ControlManager.ControlFunctions.Functions)
        ProcessButtonPress(func, 0)
    End Sub

    Private Sub ProcessButtonDown(ByVal func As ControlManager.ControlFunctions.Functions)
        ProcessButtonDown(func, 0)
    End Sub

    Private Sub ProcessButtonUp(ByVal func As ControlManager.ControlFunctions.Functions)
        ProcessButtonUp(func, 0)
    End Sub

    ''' <summary>
    ''' A press is a down followed at once by an up. The down may arm the long-press timer, but the
    ''' up cancels it immediately, so a press never triggers a long action.
    ''' </summary>
    Private Sub ProcessButtonPress(ByVal func As ControlManager.ControlFunctions.Functions, ByVal param As Integer)
        ProcessButtonDown(func, param)
        ProcessButtonUp(func, param)
    End Sub

    ''' <summary>
    ''' Returns whether the function acts on button down. Only navigation, menu moves, SeekSet and
    ''' multi-function codes do; everything else acts on release. The long-press timer is armed
    ''' afterwards for any function that has a long action, whether or not it acted here.
    ''' </summary>
    Private Function ProcessButtonDown(ByVal func As ControlManager.ControlFunctions.Functions, ByVal param As Integer, Optional ByVal skipLongPress As Boolean = False) As Boolean

        Dim found As Boolean = True
        Select Case func

            ' Navigation first brings up the now-playing list if it is hidden, then moves the list
            ' selection.
            Case ControlManager.ControlFunctions.Functions.NavigateUp
                If PrettyListMiddle.Visible = False Then
                    NowPlayingListShow()
                End If
                PrettyListMiddle.NavPreviousPLI()

            Case ControlManager.ControlFunctions.Functions.NavigateDown
                If PrettyListMiddle.Visible = False Then
                    NowPlayingListShow()
                End If
                PrettyListMiddle.NavNextPLI()

            ' Menu moves act only while the middle list is showing, and each works as a pair with
            ' the up handler: one list call on press and another on release.
            Case (ControlManager.ControlFunctions.Functions.MoveMenuItemUp)
                If PrettyListMiddle.Visible = True Then
                    PrettyListMiddle.NavSelectDownPLI()
                End If

            Case (ControlManager.ControlFunctions.Functions.MoveMenuItemDown)
                If PrettyListMiddle.Visible = True Then
                    PrettyListMiddle.NavSelectDownPLI()
                End If

            ' Multi-function codes cover 200 values starting at ExecuteMultiFunction. Each is
            ' resolved from the ready, wait, playing, paused, stream and list-visible state, and
            ' the result is handled recursively with skipLongPress set, so only this outer call
            ' arms the long press, storing the original multi-function code.
            Case ControlManager.ControlFunctions.Functions.ExecuteMultiFunction To ControlManager.ControlFunctions.Functions.ExecuteMultiFunction + 199
                found = ProcessButtonDown(ControlManager.ControlFunctions.GetControlFunctionFromMultiFunction(func, _lastIsReady, _lastIsWait, CBool(_lastStatus = AudioEngine.MAP_STATUS.PLAY), CBool(_lastStatus = AudioEngine.MAP_STATUS.PAUSE), _AudioEngine.IsStream, PrettyListMiddle.Visible), param, True)

            ' For files, SeekSet starts the preview timer and shows the slider position as a large
            ' overlay. While the timer runs, drags update the overlay, and release applies the
            ' position early; streams ignore it.
            Case (ControlManager.ControlFunctions.Functions.SeekSet)
                If _AudioEngine.IsStream Then
                Else
                    TimerSeekSet.Interval = Settings.SeekPreviewWindow
                    TimerSeekSet.Enabled = True
                    PlaybackLabelTop.OverlayTextHuge = PlaybackLabel.GetFormattedTimerString(ControlManager.ControlButton.TrackSliderPosition, ControlManager.ControlButton.TrackSliderMax)
                End If

            Case Else
                found = False

        End Select

        ' The function and parameter are stored for the long-press tick. The progress animation is
        ' started only for functions whose long action counts as visible, with the stopwatch and
        ' percentage both starting from zero.
        If skipLongPress = False AndAlso HasLongPressFunction(func) Then
            _lastButtonDownFunc = func
            _lastButtonDownParam = param
            TimerControlsButtonLongPress.Interval = Settings.LongPressTime
            TimerControlsButtonLongPress.Enabled = True
            If HasLongPressFunctionVisible(func) Then
                _longPressStopWatch.Reset()
                _longPressStopWatch.Start()
                TimerLongPressAnimation.Enabled = True
                PlaybackLabelTop.LongPressPercentage = 0
            End If
        End If
        Return found
    End Function

    ''' <summary>
    ''' Only SeekSet reacts to dragging, keeping the overlay in step with the slider; other
    ''' functions ignore drags.
    ''' </summary>
    Private Sub ProcessButtonDrag(ByVal func As ControlManager.ControlFunctions.Functions, ByVal param As Integer)
        Select Case func
            Case (ControlManager.ControlFunctions.Functions.SeekSet)
                PlaybackLabelTop.OverlayTextHuge = PlaybackLabel.GetFormattedTimerString(ControlManager.ControlButton.TrackSliderPosition, ControlManager.ControlButton.TrackSliderMax)
        End Select
    End Sub

    ''' <summary>
    ''' Any pending long press and its animation are cancelled first. The up action below still runs
    ''' even if the long action has already fired, and Previous and Next detect that case themselves
    ''' through TimerFwdRewind.
    ''' </summary>
    Private Sub ProcessButtonUp(ByVal func As ControlManager.ControlFunctions.Functions, ByVal param As Integer)

        If TimerControlsButtonLongPress.Enabled = True OrElse _
            TimerLongPressAnimation.Enabled = True Then
            TimerControlsButtonLongPress.Enabled = False
            _longPressStopWatch.Reset()
            TimerLongPressAnimation.Enabled = False
            PlaybackLabelTop.LongPressPercentage = 0
        End If

        Select Case func
            Case ControlManager.ControlFunctions.Functions.MoveMenuItemUp
                If PrettyListMiddle.Visible = True Then
                    PrettyListMiddle.NavSelectUpPLI()
                End If

            Case ControlManager.ControlFunctions.Functions.MoveMenuItemDown
                If PrettyListMiddle.Visible = True Then
                    PrettyListMiddle.NavContextPLI()
                End If

            Case ControlManager.ControlFunctions.Functions.Stop

                'Catch some knobs playing with the track timer to fast
                TimerUpdateTrackPositionInDB.Enabled = False
                ' The position is stored only if the engine's last button was Play; a pause
                ' already stored it at the moment of pausing.
                If _AudioEngine.LastButton = AudioEngine.MAP_STATUS.PLAY Then
                    UpdateDatabaseLastPlayPosition(AVPLPlaylistEntry.CurrentPlayingItem, PlaybackLabelTop.TrackTime)
                End If

                _AudioEngine.Stop(False)

                'Cancel any retries of the stream after an stop.
                TimerStreamRetry.Enabled = False
                ' Stopping also cancels stream retries and resets the retry counter to its start
                ' value, so a later retry does not restart playback.
                TimerUpdateTrackPositionInDB.Enabled = False
                _streamRetry = _streamRetryStart

                ' The track time and slider return to 0, and the alternate time is set back to -1.
                PlaybackLabelTop.TrackTime = 0
                ControlManager.ControlButton.TrackSliderPosition = 0
                PlaybackLabelTop.TrackTimeAlternate = -1

                ' Streams also rebuild the status message after stopping.
                If _AudioEngine.IsStream Then
                    UpdateStatusMessage()
                End If

            ' Unload runs a full Stop press first, so the position is saved, then closes the
            ' engine and clears the current item. _noItemLoaded makes Play ignore presses until
            ' something is loaded again.
            Case ControlManager.ControlFunctions.Functions.Unload
                ProcessButtonPress(ControlManager.ControlFunctions.Functions.Stop)
                _AudioEngine.Close()
                AVPLPlaylistEntry.CurrentPlayingItem = Nothing
                _noItemLoaded = True

                _currentAlbumName = String.Empty
                _currentTrackNumber = 0

                ' The top label is cleared to an empty track with the "NoItemLoaded" overlay.
                PlaybackLabelTop.OverlayText = GetLanguageString("NoItemLoaded")
                PlaybackLabelTop.Artist = String.Empty
                PlaybackLabelTop.Title = String.Empty
                PlaybackLabelTop.TrackLength = 0
                PlaybackLabelTop.TrackTime = 0
                PlaybackLabelTop.TrackTimeAlternate = -1

                UpdateStatusMessage()
                RefreshPlaybackStates()

            Case ControlManager.ControlFunctions.Functions.Play
                ' Play is ignored while nothing is loaded.
                If _noItemLoaded = False Then
                    'If a stream retry fires after a play button press cancel the retry and reset.
                    TimerStreamRetry.Enabled = False
                    _streamRetry = _streamRetryStart

                    'Forcelly reset the stream status if the button is pressed
                    If _AudioEngine.IsStream Then
                        _lastStreamStatus = AudioEngine.MAP_STREAMING_STATUS.CONNECTING
                    End If

                    ' Resume from the stored position only for music or podcast with the matching
                    ' tracking setting, and only when starting from Stop. For example, a podcast
                    ' stopped with 754 saved seeks to 754, and both the label and the slider show
                    ' 754 before Play.
                    If (_playingIndex = _musicIndex AndAlso Settings.TrackMusicPosition) OrElse _
                        (_playingIndex = _podcastIndex AndAlso Settings.TrackPodcastPosition) Then
                        If _lastStatus = AudioEngine.MAP_STATUS.STOP Then
                            Dim previousLastPlayPostition = _db.GetLastPlayPosition(AVPLPlaylistEntry.CurrentPlayingItem.FilePath)
                            ' With UnloadOnStop, the file is reopened before seeking.
                            If Settings.UnloadOnStop Then
                                _AudioEngine.OpenUnloadedFile()
                            End If
                            _AudioEngine.Seek(previousLastPlayPostition)
                            PlaybackLabelTop.TrackTime = previousLastPlayPostition
                            ControlManager.ControlButton.TrackSliderPosition = previousLastPlayPostition
                            ControlContainerMain.InvalidateSmart()
                        End If
                        ' Fail-safe tracking keeps writing the position to the database
                        ' periodically while playing.
                        If Settings.FailSafePositionTracking Then
                            TimerUpdateTrackPositionInDB.Enabled = True
                        End If
                    End If
                    _AudioEngine.Play(True)
                End If

            Case ControlManager.ControlFunctions.Functions.Pause
                ' Whether playback was running is captured before Pause is called.
                Dim wasPlaying As Boolean = (_AudioEngine.LastButton = AudioEngine.MAP_STATUS.PLAY)
                _AudioEngine.Pause()

                'Update the last position of a file
                'Stations can be switched while in pause mode, so update the status now
                _AudioEngine.UpdateTrackPosition()

                ' Only a pause from playing on a file entry writes the position, the same rule
                ' UpdateDatabaseLastPlayPosition applies.
                If wasPlaying AndAlso
                    AVPLPlaylistEntry.CurrentPlayingItem IsNot Nothing AndAlso
                    AVPLPlaylistEntry.CurrentPlayingItem.IsFile Then
                    _db.UpdateLastPlayPosition(AVPLPlaylistEntry.CurrentPlayingItem.FilePath, PlaybackLabelTop.TrackTime)
                End If

            Case ControlManager.ControlFunctions.Functions.Previous, ControlManager.ControlFunctions.Functions.Next
                ' If a long press started fast-forward or rewind, the release only stops it and
                ' clears the overlay; no track change happens.
                If TimerFwdRewind.Enabled Then
                    TimerFwdRewind.Enabled = False
                    PlaybackLabelTop.OverlayText = ""
                Else
                    ' A playback surface uses its own playlist. Otherwise the playlist that is
                    ' playing is used, and music is the fallback.
                    Select Case _currentIndex
                        Case _musicIndex
                            _currentPlaylist = _musicPlaylist
                        Case _podcastIndex
                            _currentPlaylist = _podcastPlaylist
                        Case _radioIndex
                            _currentPlaylist = _radioPlaylist

                        Case Else
                            Select Case _playingIndex
                                Case _musicIndex
                                    _currentPlaylist = _musicPlaylist
                                Case _podcastIndex
                                    _currentPlaylist = _podcastPlaylist
                                Case _radioIndex
                                    _currentPlaylist = _radioPlaylist
                                Case Else
                                    _currentPlaylist = _musicPlaylist
                            End Select
                    End Select

                    ' Next always changes track, as does Previous on streams, and the stream
                    ' stopwatches are reset first. For files, Previous goes back a track only
                    ' early in the current one. For example, with a limit of 5, a track time of 3
                    ' loads the previous track, while 40 seeks back to 0.
                    If _AudioEngine.IsStream OrElse func = ControlManager.ControlFunctions.Functions.Next Then
                        _streamStopWatch.Reset()
                        _streamSongStopWatch.Reset()
                        LoadPreviousOrNextTrack(func = ControlManager.ControlFunctions.Functions.Previous, False)
                    Else
                        If PlaybackLabelTop.TrackTime <= Settings.PreviousButtonResetsTrackTimerAfter Then
                            LoadPreviousOrNextTrack(True, False)
                        Else
                            _AudioEngine.Seek(0)
                        End If
                    End If
                End If

            ' The skip amount is the parameter, which is 0 when called through the parameterless
            ' overloads.
            Case ControlManager.ControlFunctions.Functions.SkipTickForward
                _AudioEngine.SkipAhead(param)

            Case ControlManager.ControlFunctions.Functions.SkipTickBackward
                _AudioEngine.SkipBack(param)

            ' Only a stream with a current item saves the last artist and title together with the
            ' station title.
            Case ControlManager.ControlFunctions.Functions.AddStationtoFavoritelist
                If _AudioEngine.IsStream Then
                    If AVPLPlaylistEntry.CurrentPlayingItem IsNot Nothing Then
                        SaveToMemorizedSongList(_lastArtist, _lastTitle, _AudioEngine.StationTitle, True)
                    End If
                End If

            ' The parameter is a 1-based position, so 1 loads Entries(0). Zero or out-of-range
            ' values, and surfaces other than the three playback ones, do nothing.
            Case ControlManager.ControlFunctions.Functions.LoadTrackFromNowPlayingListByIndex

                Select Case _currentIndex
                    Case _musicIndex
                        If param > 0 AndAlso param <= _musicPlaylist.Count Then
                            LoadAndPlayPLEFromNowPlayingList(_musicPlaylist.Entries(param - 1), _musicPlaylist)
                        End If
                    Case _podcastIndex
                        If param > 0 AndAlso param <= _podcastPlaylist.Count Then
                            LoadAndPlayPLEFromNowPlayingList(_podcastPlaylist.Entries(param - 1), _podcastPlaylist)
                        End If
                    Case _radioIndex
                        If param > 0 AndAlso param <= _radioPlaylist.Count Then
                            LoadAndPlayPLEFromNowPlayingList(_radioPlaylist.Entries(param - 1), _radioPlaylist)
                        End If
                End Select


            Case ControlManager.ControlFunctions.Functions.MuteToggle
                ' When muted, the button only unmutes.
                If Mute Then
                    Mute = False
                Else
                    ' A parameter of 0 mutes. Otherwise the parameter is a step count, with
                    ' increment = CInt(100 / param), so a parameter whose size exceeds 200 rounds
                    ' the increment to 0 and changes nothing.
                    If param <> 0 Then
                        Dim increment As Integer = CInt(100 / param)
                        Dim j As Integer = 0
                        ' Stepping up moves to the first multiple of the increment above the
                        ' current volume, capped at 100, and wraps from 100 to 0. For example,
                        ' with a parameter of 4 the increment is 25, so volume 30 becomes 50 and
                        ' volume 75 becomes 100.
                        If increment > 0 Then
                            If Me.Volume = 100 Then
                                Me.Volume = 0
                            Else
                                While j < 100
                                    If j > Me.Volume Then Exit While
                                    j += increment
                                End While
                                If j > 100 Then j = 100
                                Me.Volume = CByte(j)
                            End If
                        ElseIf increment < 0 Then
                            ' Stepping down moves to the first value below the current volume
                            ' counting down from 100, floored at 0, and wraps from 0 to 100. For
                            ' example, with a parameter of -4, volume 60 becomes 50.
                            If Me.Volume = 0 Then
                                Me.Volume = 100
                            Else
                                j = 100
                                While j > 0
                                    If j < Me.Volume Then Exit While
                                    j += increment
                                End While
                                If j < 0 Then j = 0
                                Me.Volume = CByte(j)
                            End If
                        End If
                    Else
                        Mute = True
                    End If
                End If

            Case ControlManager.ControlFunctions.Functions.PreviousScene
                PreviousScene()

            Case ControlManager.ControlFunctions.Functions.NextScene
                NextScene()

            Case ControlManager.ControlFunctions.Functions.OpenFileIntoNowPlaying
                OpenFileIntoNowPlaying()

            Case ControlManager.ControlFunctions.Functions.OpenPlaylistIntoNowPlaying
                OpenPlaylistIntoNowPlaying()

            Case ControlManager.ControlFunctions.Functions.OpenURLintoNowPlaying
                OpenURLIntoNowPlaying()

            ' On release, the multi-function code is resolved again from the state at that moment,
            ' which need not match what the press resolved to.
            Case ControlManager.ControlFunctions.Functions.ExecuteMultiFunction To ControlManager.ControlFunctions.Functions.ExecuteMultiFunction + 199
                ProcessButtonUp(ControlManager.ControlFunctions.GetControlFunctionFromMultiFunction(func, _lastIsReady, _lastIsWait, CBool(_lastStatus = AudioEngine.MAP_STATUS.PLAY), CBool(_lastStatus = AudioEngine.MAP_STATUS.PAUSE), _AudioEngine.IsStream, PrettyListMiddle.Visible), param)

            Case ControlManager.ControlFunctions.Functions.SeekSet
                ' For files with the preview still pending, the timer is stopped and its tick
                ' handler is run at once instead of waiting for the interval. In both branches the
                ' overlay is cleared.
                If Not _AudioEngine.IsStream AndAlso TimerSeekSet.Enabled Then
                    TimerSeekSet.Enabled = False
                    TimerSeekSet_Tick(Me, EventArgs.Empty)
                    PlaybackLabelTop.OverlayText = ""
                Else
                    TimerSeekSet.Enabled = False
                    PlaybackLabelTop.OverlayText = ""
                End If

        End Select
    End Sub

    Private Sub ProcessButtonLong(ByVal func As ControlManager.ControlFunctions.Functions)
        ProcessButtonLong(func, 0)
    End Sub

    ''' <summary>
    ''' Runs when the long-press timer fires. The exact ExecuteMultiFunction code stops playback
    ''' through the Stop release path. Previous and Next on files start timed rewind or forward,
    ''' which the release later stops. MuteToggle opens the volume form. Only the stop and volume
    ''' cases clear the button states and repaint.
    ''' </summary>
    Private Sub ProcessButtonLong(ByVal func As ControlManager.ControlFunctions.Functions, ByVal param As Integer)
        Dim clearButtonStates As Boolean = False
        Select Case func
            Case ControlManager.ControlFunctions.Functions.ExecuteMultiFunction
                ProcessButtonUp(ControlManager.ControlFunctions.Functions.Stop)
                clearButtonStates = True
            Case ControlManager.ControlFunctions.Functions.Previous
                If Not _AudioEngine.IsStream Then
                    TimerFwdRewind.Interval = Settings.RewTimerInterval
                    _forwardRewindIsRewind = True
                    TimerFwdRewind.Enabled = True
                End If
            Case ControlManager.ControlFunctions.Functions.Next
                If Not _AudioEngine.IsStream Then
                    TimerFwdRewind.Interval = Settings.FwdTimerInterval
                    _forwardRewindIsRewind = False
                    TimerFwdRewind.Enabled = True
                End If

            Case ControlManager.ControlFunctions.Functions.MuteToggle
                ShowVolumeForm()
                clearButtonStates = True

            ' This range case comes after the exact ExecuteMultiFunction case, so only the codes
            ' above it are resolved and handled recursively here.
            Case ControlManager.ControlFunctions.Functions.ExecuteMultiFunction To ControlManager.ControlFunctions.Functions.ExecuteMultiFunction + 199
                ProcessButtonLong(ControlManager.ControlFunctions.GetControlFunctionFromMultiFunction(func, _lastIsReady, _lastIsWait, CBool(_lastStatus = AudioEngine.MAP_STATUS.PLAY), CBool(_lastStatus = AudioEngine.MAP_STATUS.PAUSE), _AudioEngine.IsStream, PrettyListMiddle.Visible), param)
        End Select

        If clearButtonStates Then
            ControlContainerMain.ClearButtonStates()
            ControlContainerMain.InvalidateSmart()
        End If

    End Sub


    ''' <summary>
    ''' The exact ExecuteMultiFunction code, Previous, Next and MuteToggle have long actions. Other
    ''' multi-function codes are resolved from the current state and asked again.
    ''' </summary>
    Public Function HasLongPressFunction(ByVal func As ControlManager.ControlFunctions.Functions) As Boolean
        Select Case func
            Case ControlManager.ControlFunctions.Functions.ExecuteMultiFunction, _
                    ControlManager.ControlFunctions.Functions.Previous, _
                    ControlManager.ControlFunctions.Functions.Next, _
                    ControlManager.ControlFunctions.Functions.MuteToggle
                Return True

            Case ControlManager.ControlFunctions.Functions.ExecuteMultiFunction To ControlManager.ControlFunctions.Functions.ExecuteMultiFunction + 199
                Return HasLongPressFunction(ControlManager.ControlFunctions.GetControlFunctionFromMultiFunction(func, _lastIsReady, _lastIsWait, CBool(_lastStatus = AudioEngine.MAP_STATUS.PLAY), CBool(_lastStatus = AudioEngine.MAP_STATUS.PAUSE), _AudioEngine.IsStream, PrettyListMiddle.Visible))


            Case Else
                Return False

        End Select
    End Function

    ''' <summary>
    ''' Previous and Next get no progress animation. A multi-function code that resolves to either
    ''' of them still counts as visible, because only the direct codes are excluded before
    ''' resolving.
    ''' </summary>
    Public Function HasLongPressFunctionVisible(ByVal func As ControlManager.ControlFunctions.Functions) As Boolean
        Select Case func
            Case ControlManager.ControlFunctions.Functions.Previous, _
                    ControlManager.ControlFunctions.Functions.Next
                Return False

            Case Else
                Return HasLongPressFunction(func)

        End Select
    End Function

    Private Sub TimerControlsButtonLongPress_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerControlsButtonLongPress.Tick

        ' The timer is turned off first, so the long action runs once per press with the function
        ' and parameter stored at button down.
        TimerControlsButtonLongPress.Enabled = False
        ProcessButtonLong(_lastButtonDownFunc, _lastButtonDownParam)

    End Sub

    ''' <summary>
    ''' Returns False only when an automatic advance must stop because repeat is off, and True
    ''' otherwise. The status and last button are captured before anything loads, so the resume
    ''' decision below uses the state from before the change.
    ''' </summary>
    Private Function LoadPreviousOrNextTrack(ByVal previous As Boolean, ByVal automatic As Boolean) As Boolean
        Dim lastLastStatus = _lastStatus
        Dim lastLastButton = _AudioEngine.LastButton
        Dim loaded As Boolean = False
        Dim repeatReachedEndOfList = False
        _playingIndex = GetNowPlayingIndexByIndex(_playingIndex)
        Dim avpl As AVPLPlaylist
        ' Any playing index other than radio or podcast uses the music playlist.
        Select Case _playingIndex
            Case _radioIndex
                avpl = _radioPlaylist
            Case _podcastIndex
                avpl = _podcastPlaylist
            Case Else
                avpl = _musicPlaylist
        End Select

        ' The end-of-list check uses shuffle order, looking up the current item's hash code, when
        ' shuffle is on, and otherwise compares the current item by reference with the last entry.
        If _menuItemControlShuffle.Checked Then
            ' With nothing playing, no item is the last.
            If AVPLPlaylistEntry.CurrentPlayingItem IsNot Nothing Then
                repeatReachedEndOfList = avpl.IsItemLastInShuffleList(AVPLPlaylistEntry.CurrentPlayingItem.GetHashCode())
            End If
        Else
            repeatReachedEndOfList = (avpl.Entries.LastOrDefault Is AVPLPlaylistEntry.CurrentPlayingItem)
        End If

        ' An empty list shows the "NPEmpty" overlay and loads nothing.
        If avpl.Entries.Count <= 0 Then
            ShowOverlayTimedMessage(GetLanguageString("NPEmpty"))

        ElseIf avpl.Entries.Count = 1 Then
            ' With a single entry, streams do nothing. For files, an automatic advance with repeat
            ' off stops, and anything else restarts the same track. loaded stays False, so Play is
            ' not pressed again.
            If _AudioEngine.IsStream Then
            Else
                If automatic = True AndAlso _menuItemControlRepeat.Checked = False Then
                    'If we have repeat off, don't force the loop
                    Return False
                Else
                    _AudioEngine.Seek(0)
                End If
            End If


        Else
            ' With two or more entries, only an automatic forward advance at the end of the list
            ' with repeat off stops; manual presses always wrap.
            Dim avple = FindPreviousOrNextTrack(avpl, previous, AVPLPlaylistEntry.CurrentPlayingItem)

            If automatic Then
                If previous OrElse Not repeatReachedEndOfList OrElse _menuItemControlRepeat.Checked = True Then
                    'If we have not hit the end of the list, or loop has been enabled, allow it to go on
                Else
                    'If we have repeat off, don't force the loop
                    Return False
                End If
            End If

            LoadPLEIntoAudioEngine(avple)
            loaded = True

        End If

        If loaded Then
            ' Playback continues on the new track only if it was playing, or was waiting after
            ' Play was pressed; otherwise the track stays loaded but idle.
            If lastLastStatus = AudioEngine.MAP_STATUS.PLAY OrElse (lastLastStatus = AudioEngine.MAP_STATUS.WAIT AndAlso lastLastButton = AudioEngine.MAP_STATUS.PLAY) Then
                ProcessButtonPress(ControlManager.ControlFunctions.Functions.Play)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing list or one with fewer than two entries. Shuffle order applies
    ''' to every list except radio. Otherwise the current entry is found by reference and the result
    ''' wraps: in a list of 3, the next after index 2 is index 0, and the previous before index 0 is
    ''' index 2. An entry not in the list yields the first entry.
    ''' </summary>
    Private Function FindPreviousOrNextTrack(ByVal avpl As AVPLPlaylist, ByVal previous As Boolean, ByVal ple As AVPLPlaylistEntry) As AVPLPlaylistEntry
        If avpl IsNot Nothing AndAlso avpl.Entries.Count > 1 Then

            If _menuItemControlShuffle.Checked AndAlso avpl IsNot _radioPlaylist Then
                If previous Then
                    Return avpl.GetPreviousItemShuffled(ple)
                Else
                    Return avpl.GetNextItemShuffled(ple)
                End If
            Else
                For i As Integer = 0 To avpl.Entries.Count - 1

                    If avpl.Entries.Item(i) Is ple Then
                        If previous Then
                            If i > 0 Then
                                Return avpl.Entries.Item(i - 1)
                            Else
                                Return avpl.Entries.Item(avpl.Entries.Count - 1)
                            End If
                        Else
                            If i < avpl.Entries.Count - 1 Then
                                Return avpl.Entries.Item(i + 1)
                            Else
                                Return avpl.Entries.Item(0)
                            End If
                        End If
                    End If
                Next
                Return avpl.Entries.Item(0)
            End If

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Only file entries get a stored position, and a null entry is ignored.
    ''' </summary>
    Private Sub UpdateDatabaseLastPlayPosition(ByVal avple As AVPLPlaylistEntry, ByVal trackTime As Integer)
        If avple IsNot Nothing AndAlso avple.IsFile Then
            _db.UpdateLastPlayPosition(avple.FilePath, trackTime)
        End If
    End Sub

#End Region
End Class
