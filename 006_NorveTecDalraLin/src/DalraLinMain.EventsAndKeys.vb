' Routes key presses, timer ticks and background notifications on the main form into playback and
' list display. Keys go to the event manager (_em), which calls back into the Em_* handlers to ask
' about list visibility, play state and item type, then into Em_ExecuteControlFunction, which
' sends the action on to the button down, up or press handlers. Timers drive the track clock, the
' alternating status message, overlay hiding, fast-forward and rewind, and periodic saving of the
' play position; all of them read the shared _lastStatus, _noItemLoaded and PlaybackLabelTop
' state. Podcast and library-plugin callbacks re-invoke themselves on the UI thread when
' InvokeRequired is set, before they touch controls. The now-playing helpers pick the playlist for
' the current tab, edit it without removing the playing entry, then save the cache and refresh the
' playback states.
Imports System.Threading
Imports System.Data.SqlServerCe
Imports System.Drawing
Imports System.Drawing.Text
Imports System.IO
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Data.Common
Imports Microsoft.WindowsCE.Forms
Imports Microsoft.WindowsMobile
Imports NorveTec.DalraLin.Playlists
Imports Microsoft.WindowsMobile.Status
Imports OpenNETCF.IO
Imports MobilePrettyGui
Imports NorveTec.DalraLin.ControlManager
Imports LibraryPlugin


Partial Public Class DalraLinMain
#Region "NextCurrentPlayingItemStreamURL"

    ''' <summary>
    ''' Sets _lastStreamURLIndex to it's proper location and plays the nuext stream location (if relavant)
    ''' </summary>
    ''' <param name="specificIndex">Most items will auto adjust the index, however if you specify this, it will set the index to the value you specify.</param>
    ''' <remarks></remarks>
    Private Sub LoadNextCurrentPlayingItemStreamURL(Optional ByVal specificIndex As Integer = -1)
        ' Static, so it keeps its value between calls and holds the entry seen on the previous
        ' call. A different CurrentPlayingItem (compared by reference) starts again at URL index 0
        ' and counts as a first play. Repeated calls for the same entry step through its stream
        ' URLs.
        Static snCurrentPlayingItem As AVPLPlaylistEntry = Nothing
        Dim firstPlay As Boolean = False
        If Not AVPLPlaylistEntry.CurrentPlayingItem Is Nothing Then
            If Not AVPLPlaylistEntry.CurrentPlayingItem Is snCurrentPlayingItem Then
                snCurrentPlayingItem = AVPLPlaylistEntry.CurrentPlayingItem
                _lastStreamURLIndex = 0
                firstPlay = True
            Else
                ' specificIndex only counts when the entry is unchanged. For a newly playing entry
                ' the index was just reset to 0, and any specificIndex is ignored.
                If specificIndex >= 0 Then
                    _lastStreamURLIndex = specificIndex
                Else
                    _lastStreamURLIndex += 1
                End If
            End If

            ' Wraps past the last URL. For example, with 3 URLs and index 2, the increment gives
            ' 3, which is greater than 2, so the index goes back to 0. With no URLs, Count - 1 is
            ' -1, so any index resets to 0.
            If _lastStreamURLIndex > AVPLPlaylistEntry.CurrentPlayingItem.StreamURLs.Count - 1 Then
                _lastStreamURLIndex = 0
            End If

            ' With no URLs cached, they are fetched from the entry's playlist URL before anything
            ' can be opened.
            If AVPLPlaylistEntry.CurrentPlayingItem.StreamURLs.Count <= 0 Then
                ' need to grab the stream info
                _lastStreamURLIndex = 0
                PlaybackLabelTop.OverlayText = Language.GetLanguageString("LoadingStreamPlaylist")
                Try
                    Cursor.Current = Cursors.WaitCursor
                    ' DoEvents pumps pending messages so the loading text and wait cursor appear
                    ' before the refresh, which blocks this thread.
                    Application.DoEvents()
                    AVPLPlaylistEntry.CurrentPlayingItem.RefreshStreamURLsFromPlaylistURL()
                Catch ex As System.Threading.ThreadAbortException
                    ' doesn't matter
                Catch ex As Exception
                    ' Any other failure is logged and reported in the timed overlay. Execution
                    ' then goes on, and the Count check below decides whether anything is opened.
                    ErrorLog.WriteToErrorLog("Unable to refresh stream URLs (LoadNextCurrentPlayingItemStreamURL) :: " & ex.ToString)
                    ShowOverlayTimedMessage(Language.GetLanguageString("UnableToRefreshStreamURLs"))
                Finally
                    ' Runs whether or not the refresh threw, so the loading text and the wait
                    ' cursor are always cleared.
                    PlaybackLabelTop.OverlayText = ""
                    Cursor.Current = Cursors.Default
                End Try
            End If

            ' Checked again because the refresh may still have left the list empty. When a refresh
            ' happened, the index here is 0.
            If AVPLPlaylistEntry.CurrentPlayingItem.StreamURLs.Count > 0 Then
                ' extract the URI, and load the file and set the stream title
                Dim URI As Uri = AVPLPlaylistEntry.CurrentPlayingItem.StreamURLs(_lastStreamURLIndex)
                ' Turning the flip timer off and on restarts its period, so the new stream's
                ' status message gets a full interval.
                TimerStatusMessageFlip.Enabled = False
                TimerStatusMessageFlip.Enabled = True
                ' The station title goes to the engine before Open, so the title is already in
                ' place when the stream opens.
                _AudioEngine.StationTitle = AVPLPlaylistEntry.CurrentPlayingItem.StreamTitle
                _AudioEngine.Open(URI)
                ' Clearing the flag stops TimerOverlay_Tick from putting the NoItemLoaded prompt
                ' back.
                _noItemLoaded = False
                SetStatusMessageAltShow(True)
                UpdateStatusMessage()
                ' The large title appears only on the first play of an entry. It does not appear
                ' when cycling to another URL of the same entry.
                If Settings.ShowStreamLargeTitleOnLoad = True Then
                    ' shows the large text
                    If firstPlay = True Then
                        ShowOverlayTimedMessage(AVPLPlaylistEntry.CurrentPlayingItem.StreamTitle)
                    End If
                End If
                ' Hands the URI that was just opened back to the entry through SetFirstStreamURL.
                AVPLPlaylistEntry.CurrentPlayingItem.SetFirstStreamURL(URI)
            Else
                ' There are still no URLs after the refresh, so the user is told and the status
                ' reads Stopped. _noItemLoaded is left as it was.
                ShowOverlayTimedMessage(Language.GetLanguageString("NoValidStreamURLs"))
                PlaybackLabelTop.StatusMessage = Language.GetLanguageString("Stopped")
            End If
        End If
    End Sub
#End Region


#Region "PrettyListMiddle_DrawOverlay"
    ''' <summary>
    ''' Draws the status strips across the bottom of the list, stacking each one above the last:
    ''' podcast progress, then library monitor, then the filter text, then "no matches". The ByRef
    ''' height comes back reduced by the total strip height so that list items are not drawn under
    ''' the strips.
    ''' </summary>
    Private Sub PrettyListMiddle_DrawOverlay(ByVal sender As Object, ByVal g As Graphics, ByVal width As Integer, ByRef height As Integer) Handles PrettyListMiddle.DrawOverlay
        ' The static brushes and font are created on the first paint and reused for every later
        ' paint. They keep the skin colours that were read at that time.
        Static snOverlayBackgroundColor As New SolidBrush(Skin.OverlayBackgroundColor)
        Static snOverlayTextColor As New SolidBrush(Skin.OverlayTextColor)
        Static snNoMatchBackgroundColor As New SolidBrush(Skin.NoMatchBackgroundColor)
        Static snNoMatchTextColor As New SolidBrush(Skin.NoMatchTextColor)
        Static snFont As New Font("Tahoma", 6, FontStyle.Regular)

        Dim totalHeight As Integer = 0

        ' The podcast and library strips appear only while the library tab is current.
        If _currentIndex = _libraryIndex Then
            If _lastPodcastIsUpdating Then
                ' show what we're doing
                Dim updateText As String
                If _lastPodcastIsDownloading Then
                    ' "%%" is replaced before "%" so that the single-percent replacement cannot
                    ' eat the double placeholder. Byte counts are divided by 1024 and formatted
                    ' with thousands separators; for example, 2,500,000 bytes gives 2441.4, shown
                    ' as "2,441".
                    updateText = Language.GetLanguageString("DownloadingPodcasts").Replace("%%", (_lastPodcastDownloadSize / 1024).ToString("#,0")).Replace("%", (_lastPodcastDownloadedBytes / 1024).ToString("#,0"))
                Else
                    updateText = Language.GetLanguageString("UpdatingPodcasts")
                End If
                Dim size = g.MeasureString(updateText, snFont)
                ' The strip height is the text height plus 2 scaled pixels above and 2 below. The
                ' text is drawn at the 2-pixel offset.
                Dim textHeight As Single = size.Height + 4 * _dpiFactor
                ' Shifting right by one halves the spare width to centre the text. For example, a
                ' width of 240 and text 100 wide give 70. Text wider than the list gives a
                ' negative value, which is clamped to 0 so the text starts at the left edge.
                Dim textLoc As Integer = (width - size.Width) >> 1
                If textLoc < 0 Then textLoc = 0
                ' The running total sets each strip's top at height minus total, so every new
                ' strip sits directly above the previous one.
                totalHeight = totalHeight + textHeight
                g.FillRectangle(snOverlayBackgroundColor, 0, height - totalHeight, width, textHeight)
                g.DrawString(updateText, snFont, snOverlayTextColor, textLoc, height - totalHeight + (2 * _dpiFactor))
            End If
            ' This strip stacks above the podcast strip when both are active.
            If _libraryMonitor.IsMonitorOrRelatimeScanActive Then
                Dim updateText As String
                ' The setting chooses between the monitor's detailed notification text and the
                ' generic loading string.
                If Settings.ShowDetailedLibraryMonitorMessages Then
                    updateText = _libraryMonitor.AdvancedNotificationString
                Else
                    updateText = Language.GetLanguageString("LibraryLoading")
                End If
                ' show what we're doing
                Dim size = g.MeasureString(updateText, snFont)
                Dim textHeight As Single = size.Height + 4 * _dpiFactor
                Dim textLoc As Integer = (width - size.Width) >> 1
                If textLoc < 0 Then textLoc = 0
                totalHeight = totalHeight + textHeight
                g.FillRectangle(snOverlayBackgroundColor, 0, height - totalHeight, width, textHeight)
                g.DrawString(updateText, snFont, snOverlayTextColor, textLoc, height - totalHeight + (2 * _dpiFactor))
            End If
        End If
        ' The filter strip appears on any tab whenever filter text has been typed.
        If PrettyListMiddle.Filter.Length > 0 Then
            ' filter text
            Dim updateText = Language.GetLanguageString("FilteringList") & " " & PrettyListMiddle.Filter
            Dim size = g.MeasureString(updateText, snFont)
            Dim textHeight As Single = size.Height + 4 * _dpiFactor
            Dim textLoc As Integer = (width - size.Width) >> 1
            If textLoc < 0 Then textLoc = 0
            totalHeight = totalHeight + textHeight
            g.FillRectangle(snOverlayBackgroundColor, 0, height - totalHeight, width, textHeight)
            g.DrawString(updateText, snFont, snOverlayTextColor, textLoc, height - totalHeight + (2 * _dpiFactor))

            ' The "no matches" strip uses its own skin colours and sits above the filter strip. It
            ' appears only when the filter leaves no items.
            If PrettyListMiddle.FilteredItems.Count <= 0 Then
                'no matches text
                Dim noMatchText = Language.GetLanguageString("NoMatches")
                Dim noMatchesSize = g.MeasureString(noMatchText, snFont)
                Dim noMatchesTextHeight As Single = noMatchesSize.Height + 4 * _dpiFactor
                Dim noMatchesTextLoc As Integer = (width - noMatchesSize.Width) >> 1
                If noMatchesTextLoc < 0 Then noMatchesTextLoc = 0
                totalHeight = totalHeight + noMatchesTextHeight
                g.FillRectangle(snNoMatchBackgroundColor, 0, height - totalHeight, width, noMatchesTextHeight)
                g.DrawString(noMatchText, snFont, snNoMatchTextColor, noMatchesTextLoc, height - totalHeight + (2 * _dpiFactor))
            End If
        End If
        ' setting the height so all items below don't overlay
        height = height - totalHeight
    End Sub
#End Region

#Region "Em_ExecuteControlFunction"
    ''' <summary>
    ''' Event handler to determin if we can process the ControlFunction, and if so, pass it to our Down/Up/Press functions
    ''' </summary>
    ''' <param name="func">The event ID, which in our case is a value from ControlFunctions.Functions</param>
    ''' <param name="arg">the arguments, these are extra data</param>
    ''' <param name="pressType"></param>
    ''' <param name="handled">Did we get handled, this should return true if we did, which tells callee to stop processing the event</param>
    ''' <remarks></remarks>
    Private Sub Em_ExecuteControlFunction(ByVal func As Integer, ByVal arg As Integer, ByVal pressType As EventManager.ButtonActions, ByRef handled As Boolean) Handles _em.ExecuteControlFunction
        ' Collapses _lastStatus into two flags. Any status other than PAUSE or PLAY leaves both
        ' flags False.
        Dim isPlaying As Boolean = False
        Dim isPaused As Boolean = False
        Select Case _lastStatus
            Case AudioEngine.MAP_STATUS.PAUSE
                isPlaying = False
                isPaused = True
            Case AudioEngine.MAP_STATUS.PLAY
                isPlaying = True
                isPaused = False
            Case Else
                isPlaying = False
                isPaused = False
        End Select
        ' Resolves func, which may be a multi-function id, into one concrete function for the
        ' current readiness, wait, play, stream and list state. processFunc is used only for the
        ' active check below; the original func is what gets passed to the Process* handlers.
        Dim processFunc As ControlFunctions.Functions = ControlFunctions.GetControlFunctionFromMultiFunction(func, _lastIsReady, _lastIsWait, isPlaying, isPaused, _AudioEngine.IsStream, PrettyListMiddle.Visible)

        ' Setting handled to False when the function is inactive tells the event manager that the
        ' event was not consumed here.
        If ControlFunctions.GetControlFunctionIsActive(processFunc, arg, _lastIsReady, Not _noItemLoaded, _lastIsWait, isPlaying, isPaused, _AudioEngine.IsStream, PlaylistCountForControlFunctions) Then
            ' Down and Up map to their own handlers, and every other press type is treated as a
            ' press.
            Select Case pressType
                Case EventManager.ButtonActions.Down
                    ProcessButtonDown(func, arg, False)
                Case EventManager.ButtonActions.Up
                    ProcessButtonUp(func, arg)
                Case Else
                    ProcessButtonPress(func, arg)
            End Select
            handled = True
        Else
            handled = False
        End If
    End Sub
#End Region

#Region "Em_GetInList"
    ''' <summary>
    ''' Helper function to determine if we are currently in the list or not.
    ''' </summary>
    ''' <param name="inList">Assumed to be false, if we are in the list, s
    ''' et this to true</param>
    ''' <remarks></remarks>
    Private Sub Em_GetInList(ByRef inList As Boolean) Handles _em.GetInList
        ' "In the list" means only that PrettyListMiddle is visible, whatever tab is current.
        inList = PrettyListMiddle.Visible
    End Sub
#End Region

#Region "Em_GetCurrentPlayState"
    ''' <summary>
    ''' Helper function to quickly get our play state
    ''' </summary>
    ''' <param name="curState"></param>
    ''' <remarks></remarks>
    Private Sub Em_GetCurrentPlayState(ByRef curState As EventManager.ComparisonPlayStates) Handles _em.GetCurrentPlayState
        ' Uses the same status mapping as Em_ExecuteControlFunction. Every status other than PAUSE
        ' or PLAY reports Stopped.
        Select Case _lastStatus
            Case AudioEngine.MAP_STATUS.PAUSE
                curState = EventManager.ComparisonPlayStates.Paused
            Case AudioEngine.MAP_STATUS.PLAY
                curState = EventManager.ComparisonPlayStates.Playing
            Case Else
                curState = EventManager.ComparisonPlayStates.Stopped
        End Select
    End Sub
#End Region

#Region "Em_GetCurrentItemType"
    ''' <summary>
    ''' Helper function to quickly determine our current item type
    ''' </summary>
    ''' <param name="curType"></param>
    ''' <remarks></remarks>
    Private Sub Em_GetCurrentItemType(ByRef curType As EventManager.ComparisonItemTypes) Handles _em.GetCurrentItemType
        If Not AVPLPlaylistEntry.CurrentPlayingItem Is Nothing Then
            ' IsFile is checked first, so an entry flagged as both a file and a stream reports
            ' File. An entry flagged as neither, or no entry at all, reports None.
            If AVPLPlaylistEntry.CurrentPlayingItem.IsFile Then
                curType = EventManager.ComparisonItemTypes.File
            ElseIf AVPLPlaylistEntry.CurrentPlayingItem.IsStream Then
                curType = EventManager.ComparisonItemTypes.Stream
            Else
                curType = EventManager.ComparisonItemTypes.None
            End If
        Else
            curType = EventManager.ComparisonItemTypes.None
        End If
    End Sub
#End Region

#Region "PreviousScene & NextScene"
    Private Sub PreviousScene()
        ' Only surfaces 0 to 2 are handled. Any other CurrentSurface value, including a negative
        ' one, does nothing.
        Dim curSurface As Integer = ControlContainerMain.CurrentSurface
        If curSurface >= 0 AndAlso curSurface <= 2 Then
            Dim curIndex As Integer = ControlContainerMain.Surfaces(curSurface).CurrentSceneIndex
            ' Wraps from the first scene to the last. For example, with 4 scenes, index 0 goes to
            ' 3.
            If curIndex > 0 Then
                ControlContainerMain.Surfaces(curSurface).CurrentSceneIndex = curIndex - 1
            Else
                ControlContainerMain.Surfaces(curSurface).CurrentSceneIndex = ControlContainerMain.Surfaces(curSurface).Scenes.Count - 1
            End If
            ' Repaints so the newly selected scene is shown.
            ControlContainerMain.InvalidateSmart()
        End If
    End Sub

    Private Sub NextScene()
        Dim curSurface As Integer = ControlContainerMain.CurrentSurface
        If curSurface >= 0 AndAlso curSurface <= 2 Then
            Dim curIndex As Integer = ControlContainerMain.Surfaces(curSurface).CurrentSceneIndex
            ' Wraps from the last scene to the first. For example, with 4 scenes, index 3 goes
            ' back to 0.
            If curIndex < ControlContainerMain.Surfaces(curSurface).Scenes.Count - 1 Then
                ControlContainerMain.Surfaces(curSurface).CurrentSceneIndex = curIndex + 1
            Else
                'loop
                ControlContainerMain.Surfaces(curSurface).CurrentSceneIndex = 0
            End If
            ControlContainerMain.InvalidateSmart()
        End If
    End Sub

    ''' <summary>
    ''' True only when the current surface has more than one scene, so moving to the previous or
    ''' next scene would change what is shown.
    ''' </summary>
    Public Function CanPreviousOrNextScene() As Boolean
        Return ControlContainerMain.Surfaces(ControlContainerMain.CurrentSurface).Scenes.Count > 1
    End Function
#End Region

#Region "Handle Plugins that need to assign Libraries"
    ''' <summary>
    ''' May be called off the UI thread, in which case it re-invokes itself there and waits. On the
    ''' UI thread, a True result from AssignPluginItems moves one level deeper in the library. The
    ''' breadcrumb and the current scroll position are each pushed once, the list scrolls to the
    ''' top, and the plugin's items are shown.
    ''' </summary>
    Private Sub lmb_CallAsyncPluginAssignItemsOnMainThread()
        Try
            If Me.InvokeRequired Then
                Dim dlgt As New lmb_CallAsyncPluginAssignItemsOnMainThreadDelegate(AddressOf lmb_CallAsyncPluginAssignItemsOnMainThread)
                Me.Invoke(dlgt)
            Else
                If _lmb.AssignPluginItems() Then
                    _libraryBreadcrumb.Push(_nextMenuBreadcrumb)
                    BreadcrumbLabelMain.SetBreadcrumbTextFromStack(_libraryBreadcrumb)

                    ' Pushed together with the breadcrumb above, so the breadcrumb and
                    ' scroll-position stacks each gain one entry per level entered here.
                    _libraryScrollPosition.Push(PrettyListMiddle.ScrollPosition)
                    PrettyListMiddle.ScrollPosition = 0
                    PrettyListMiddle.Items = _lmb.Items
                    ' Enables the left menu item once the plugin's items are shown.
                    MenuItemLeft.Enabled = True
                End If
            End If
        Catch ex As Exception
            ' Every exception, including one raised through Invoke, is logged and shown in an
            ' error box rather than being passed on.
            ErrorLog.WriteToErrorLog("LIBRARY PLUGIN :: CallAsyncPluginAssignItemsOnMainThread :: " & ex.ToString)
            MessageBox.Show(Language.GetLanguageString("LibraryPluginItemAssignmentError"), "DalraLin", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

#End Region

#Region "lmb_SetListEnabled"
    ''' <summary>
    ''' Locks on the list control, so this runs one at a time with any other SyncLock on
    ''' PrettyListMiddle. The control itself changes only while the library tab is current, but
    ''' _libraryIsEnabled records the requested state on every call.
    ''' </summary>
    Private Sub lmb_SetListEnabled(ByVal enabled As Boolean)
        SyncLock PrettyListMiddle
            If _currentIndex = _libraryIndex Then
                PrettyListMiddle.Enabled = enabled
            End If
            _libraryIsEnabled = enabled
        End SyncLock
    End Sub
#End Region

#Region "TimerOverlay_Tick"
    ''' <summary>
    ''' Hides the overlay label
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TimerOverlay_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerOverlay.Tick
        ' One-shot: the timer disables itself on its first tick, so a timed overlay stays up for
        ' one interval.
        TimerOverlay.Enabled = False
        ' With nothing loaded, the overlay goes back to the NoItemLoaded prompt instead of going
        ' blank.
        If _noItemLoaded Then
            ' show "no items selected
            PlaybackLabelTop.OverlayText = Language.GetLanguageString("NoItemLoaded")
        Else
            PlaybackLabelTop.OverlayText = ""
        End If
    End Sub
#End Region

#Region "Pcm_DownloadThreadStatusChanged"
    ''' <summary>
    ''' Raised by the podcast manager and possibly from another thread. The call is marshalled to
    ''' the UI thread with the four arguments packed in parameter order. The stored values are what
    ''' PrettyListMiddle_DrawOverlay reads to draw the podcast strip.
    ''' </summary>
    Private Sub Pcm_DownloadThreadStatusChanged(ByVal isRunning As Boolean, ByVal isDownloading As Boolean, ByVal bytesRead As Integer, ByVal bytesSize As Integer) Handles _pcm.DownloadThreadStatusChanged
        If Me.InvokeRequired Then
            Dim dlgt As New Pcm_DownloadThreadStatusChangedDelegate(AddressOf Pcm_DownloadThreadStatusChanged)
            Me.Invoke(dlgt, New Object() {isRunning, isDownloading, bytesRead, bytesSize})
        Else
            _lastPodcastIsUpdating = isRunning
            _lastPodcastIsDownloading = isDownloading
            _lastPodcastDownloadedBytes = bytesRead
            _lastPodcastDownloadSize = bytesSize

            ' The menu is rebuilt and the list repainted only while the library tab is showing, so
            ' the strip and menu follow the download's progress.
            If _currentIndex = _libraryIndex Then
                SetMenuLibrary(MenuItemRight.MenuItems)
                PrettyListMiddle.InvalidateSmart()
            End If

        End If
    End Sub
#End Region

#Region "Pcm_FileIsDownloaded"
    ''' <summary>
    ''' Marshalled to the UI thread like the status event. Only the one downloaded file is passed to
    ''' the library monitor.
    ''' </summary>
    Private Sub Pcm_FileIsDownloaded(ByVal filePath As String) Handles _pcm.FileIsDownloaded
        If Me.InvokeRequired Then
            Dim dlgt As New Pcm_FileIsDownloadedDelegate(AddressOf Pcm_FileIsDownloaded)
            Me.Invoke(dlgt, New Object() {filePath})
        Else
            ' only update things that would change in the file
            _libraryMonitor.UpdateSingleFile(filePath)
        End If
    End Sub
#End Region

#Region "PrettyListMiddle Show And Hide & NowPlaying List Show And Hide"

    ''' <summary>
    ''' Hide and show swap which of the list and the control container is visible, enabled and in
    ''' front. Both are set each time, so the two never show at once.
    ''' </summary>
    Private Sub PrettyListMiddleHide()
        PrettyListMiddle.Visible = False
        PrettyListMiddle.SendToBack()
        ControlContainerMain.BringToFront()
        ControlContainerMain.Enabled = True
        ControlContainerMain.Visible = True
        BreadcrumbLabelMain.Enabled = False
        BreadcrumbLabelMain.Visible = False
    End Sub

    Private Sub PrettyListMiddleShow()
        PrettyListMiddle.Visible = True
        PrettyListMiddle.BringToFront()
        ControlContainerMain.SendToBack()
        ControlContainerMain.Enabled = False
        ControlContainerMain.Visible = False
        ' The breadcrumb appears only with the list on the library and settings tabs.
        If _currentIndex = _libraryIndex OrElse _currentIndex = _settingsIndex Then
            BreadcrumbLabelMain.Enabled = True
            BreadcrumbLabelMain.Visible = True
        Else
            BreadcrumbLabelMain.Enabled = False
            BreadcrumbLabelMain.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' On playback tabs, restores the label mode saved by PlaybackLabelTop_DoubleClick, because
    ''' NowPlayingListShow forced small mode.
    ''' </summary>
    Private Sub NowPlayingListHide()
        PrettyListMiddleHide()
        Select Case _currentIndex
            Case _musicIndex, _podcastIndex, _radioIndex
                PlaybackLabelTop.SmallMode = _lastSmallLabel
        End Select
        UpdateBottomMenu()
    End Sub

    ''' <summary>
    ''' On the music, podcast and radio tabs, loads that tab's playlist into the list and shrinks
    ''' the label. Other tabs show the list with whatever Items it already holds.
    ''' </summary>
    Private Sub NowPlayingListShow()
        Select Case _currentIndex
            Case _musicIndex, _podcastIndex, _radioIndex
                If _currentIndex = _musicIndex Then
                    PrettyListMiddle.Items = _musicPlaylist
                ElseIf _currentIndex = _podcastIndex Then
                    PrettyListMiddle.Items = _podcastPlaylist
                ElseIf _currentIndex = _radioIndex Then
                    PrettyListMiddle.Items = _radioPlaylist
                End If
                PlaybackLabelTop.SmallMode = True
                PrettyListMiddleShow()
            Case Else
                PrettyListMiddleShow()
        End Select
        UpdateBottomMenu()
    End Sub
#End Region

#Region "KeyDown & KeyPress & KeyUp"
    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        ' The arrow keys (the device's d-pad) reach OnKeyDown as the other keys do, rather than
        ' moving the focus.
        Select Case keyData
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down
                Return False
        End Select
        ' Every other key keeps the base dialog-key handling.
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        ' The previous _keyDownHandled is passed in. It is False on the first down of a key,
        ' because OnKeyUp resets it, and on auto-repeat downs it carries the last result.
        e.Handled = _em.OnKeyDown(e.KeyCode, _keyDownHandled)
        _keyDownHandled = e.Handled
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        e.Handled = False
        ' A typed character becomes filter text only when no key-down handler used the key and the
        ' list is showing.
        If _keyDownHandled = False AndAlso PrettyListMiddle.Visible Then
            PrettyListMiddle.AddFilterKey(e.KeyChar)
            e.Handled = True
        End If
        ' Remembered so that OnKeyUp does not send an up event for a key that was used as filter
        ' text.
        _keyPressHandled = e.Handled
        MyBase.OnKeyPress(e)
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
        ' The up event goes to the event manager only when its down was handled and the character
        ' was not used for filtering. Both flags are reset after every key up, ready for the next
        ' key.
        If _keyDownHandled AndAlso Not _keyPressHandled AndAlso _em.OnKeyUp(e.KeyCode) Then
            e.Handled = True
        End If
        _keyDownHandled = False
        _keyPressHandled = False
        MyBase.OnKeyUp(e)
    End Sub
#End Region

#Region "InputPanelMain_EnabledChanged & Me.Resize & Me.Activate"
    ''' <summary>
    ''' Hides/Shows the buttons strip as well as shrinks the inputpanels client area
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub InputPanelMain_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InputPanelMain.EnabledChanged
        ' Ignored until the form has finished loading.
        If _isFinishedLoading Then
            ' The static initialiser runs once, on the first call after loading. It is seeded with
            ' the opposite of the current state so that the first call counts as a change. After
            ' that, it holds the state from the previous call, so repeat calls from Me_Resize and
            ' Me_Activate change the label mode only on a real transition.
            Static snWasEnabled As Boolean = Not InputPanelMain.Enabled
            If InputPanelMain.Enabled Then
                SlidingButtonStripMain.Enabled = False
                ' While the input panel is up, the button strip is disabled and set to the panel's
                ' height.
                SlidingButtonStripMain.Height = InputPanelMain.Bounds.Height
                If snWasEnabled <> InputPanelMain.Enabled Then
                    PlaybackLabelTop.SmallMode = True
                End If
            Else
                SlidingButtonStripMain.Enabled = True
                SlidingButtonStripMain.Height = _slidingStripHeight
                ' When the panel closes, the saved label mode comes back only if the list is
                ' hidden and a surface is active.
                If snWasEnabled <> InputPanelMain.Enabled AndAlso Not PrettyListMiddle.Visible AndAlso ControlContainerMain.CurrentSurface >= 0 Then
                    PlaybackLabelTop.SmallMode = _lastSmallLabel
                End If
            End If
            snWasEnabled = InputPanelMain.Enabled
        End If
    End Sub


    Private Sub Me_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Layout for the input panel is redone first, then whichever of the list and the container
        ' is visible is repainted.
        InputPanelMain_EnabledChanged(sender, EventArgs.Empty)
        If PrettyListMiddle.Visible Then
            PrettyListMiddle.InvalidateSmart()
        Else
            ControlContainerMain.InvalidateSmart()
        End If
    End Sub

    Private Sub Me_Activate(ByVal sender As Object, ByVal e As System.EventArgs)
        InputPanelMain_EnabledChanged(sender, EventArgs.Empty)
    End Sub
#End Region

#Region "TimerTrackCounter_Tick"
    ''' <summary>
    ''' Current track time
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TimerTrackCounter_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerTrackCounter.Tick
        ' Streams have no length, so both times come from stopwatches in whole seconds and the
        ' slider is zeroed. CInt rounds half to even; for example, 2500 ms gives 2.5, which
        ' becomes 2.
        If _AudioEngine.IsStream Then
            ' stream
            PlaybackLabelTop.TrackTime = CInt(_streamStopWatch.ElapsedMilliseconds / 1000)
            PlaybackLabelTop.TrackTimeAlternate = CInt(_streamSongStopWatch.ElapsedMilliseconds / 1000)
            ControlButton.TrackSliderPosition = 0
            ControlButton.TrackSliderMax = 0
        Else
            ' file or no file
            If _lastStatus = AudioEngine.MAP_STATUS.PLAY Then
                ' For files, the position is refreshed only while playing.
                _AudioEngine.UpdateTrackPosition()
                PlaybackLabelTop.TrackTimeAlternate = -1
            End If
        End If
    End Sub
#End Region

#Region "AudioEngine_TrackTimer"
    ''' <summary>
    ''' While TimerSeekSet is running, the slider keeps the position it was set to and only the
    ''' label time changes. During fast-forward or rewind, the huge overlay shows the slider's
    ''' position against its maximum.
    ''' </summary>
    Private Sub AudioEngine_TrackTimer(ByVal seconds As Integer) Handles _AudioEngine.TrackTimer
        PlaybackLabelTop.TrackTime = seconds
        If TimerSeekSet.Enabled = False Then
            ControlButton.TrackSliderPosition = seconds
        End If
        If TimerFwdRewind.Enabled Then
            PlaybackLabelTop.OverlayTextHuge = PlaybackLabel.GetFormattedTimerString(ControlButton.TrackSliderPosition, ControlButton.TrackSliderMax)
        End If
        ControlContainerMain.InvalidateSmart()
    End Sub
#End Region

#Region "TimerStatusMessageFlip_Tick"
    ''' <summary>
    ''' used for alternating the small status message for streams
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TimerStatusMessageFlip_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerStatusMessageFlip.Tick
        ' flip the current bool
        _showStatusMessageAlt = Not (_showStatusMessageAlt)
        ' Redraws the status message using the flipped flag.
        UpdateStatusMessage()
    End Sub
#End Region

#Region "SetStatusMessageAltShow & ShowOverlayTimedMessage"
    ''' <summary>
    ''' Restarting the timer gives the newly chosen message a full period before the next flip.
    ''' </summary>
    Private Sub SetStatusMessageAltShow(ByVal show As Boolean)
        _showStatusMessageAlt = show
        ' this is so it resets to the full period on display of the new non-flip message
        TimerStatusMessageFlip.Enabled = False
        TimerStatusMessageFlip.Enabled = True
    End Sub

    ''' <summary>
    ''' Turning the timer off, setting the text and turning it on restarts the period, so each
    ''' message gets a full interval before TimerOverlay_Tick clears it.
    ''' </summary>
    Private Sub ShowOverlayTimedMessage(ByVal msg As String)
        ' this is so it resets to the full period on display of the new timer text
        TimerOverlay.Enabled = False
        PlaybackLabelTop.OverlayText = msg
        TimerOverlay.Enabled = True
    End Sub
#End Region

#Region "TimerUpdateTrackPositionInDB_Tick"
    Private Sub TimerUpdateTrackPositionInDB_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerUpdateTrackPositionInDB.Tick
        ' Saves the position only while playing, with a positive track time and a current entry
        ' that has a non-empty FilePath. The value saved is the label's track time in seconds.
        If _lastStatus = AudioEngine.MAP_STATUS.PLAY AndAlso PlaybackLabelTop.TrackTime > 0 AndAlso Not AVPLPlaylistEntry.CurrentPlayingItem Is Nothing AndAlso AVPLPlaylistEntry.CurrentPlayingItem.FilePath.Length > 0 Then
            _db.UpdateLastPlayPosition(AVPLPlaylistEntry.CurrentPlayingItem.FilePath, PlaybackLabelTop.TrackTime)
        End If
    End Sub
#End Region

#Region "TimerFwdRewind_Tick"
    ''' <summary>
    ''' handles seeking for fast-forward/rewind
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TimerFwdRewind_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerFwdRewind.Tick
        ' if the button stopped being pressed, then disable the timer
        If _AudioEngine.LastButton <> AudioEngine.MAP_STATUS.PLAY OrElse _lastStatus <> AudioEngine.MAP_STATUS.PLAY Then
            ' Stops seeking once the engine's last button or the play status is no longer PLAY,
            ' and clears the pressed button states.
            TimerFwdRewind.Enabled = False
            ControlContainerMain.ClearButtonStates()
            ControlContainerMain.InvalidateSmart()
        Else
            ' Each tick skips by the configured number of seconds. For example, with
            ' FwdSecondsPerTick set to 5, ten ticks move ahead 50 seconds.
            If _forwardRewindIsRewind Then
                _AudioEngine.SkipBack(Settings.RewSecondsPerTick)
            Else
                _AudioEngine.SkipAhead(Settings.FwdSecondsPerTick)
            End If
            PlaybackLabelTop.OverlayTextHuge = PlaybackLabel.GetFormattedTimerString(ControlButton.TrackSliderPosition, ControlButton.TrackSliderMax)
        End If
    End Sub
#End Region

#Region "PlaybackLabelTopDoubleClick"
    ''' <summary>
    ''' This will save the label small mode into a variable so when we exit the list, we restore it properly
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub PlaybackLabelTop_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles PlaybackLabelTop.DoubleClick
        ' Records the label mode only when a surface is active and the list is hidden, so the
        ' small mode forced while the list shows is never stored.
        If ControlContainerMain.CurrentSurface >= 0 AndAlso PrettyListMiddle.Visible = False Then
            _lastSmallLabel = PlaybackLabelTop.SmallMode
        End If
    End Sub
#End Region

#Region "ActiveNowPlayingList"
    ''' <summary>
    ''' Returns Nothing for any tab other than music, podcast and radio. Callers check for that.
    ''' </summary>
    Private Function ActiveNowPlayingList() As AVPLPlaylist
        Dim ret As AVPLPlaylist = Nothing
        If _currentIndex = _musicIndex Then
            ret = _musicPlaylist
        ElseIf _currentIndex = _podcastIndex Then
            ret = _podcastPlaylist
        ElseIf _currentIndex = _radioIndex Then
            ret = _radioPlaylist
        End If
        Return ret
    End Function
#End Region

#Region "ClearItemsInCurrentNowPlayingList"
    Private Sub ClearItemsInCurrentNowPlayingList()
        Dim plist As AVPLPlaylist = ActiveNowPlayingList()
        If Not plist Is Nothing Then
            ' Entries are collected first and removed afterwards, because removing from Entries
            ' while a For Each runs over it would break the enumeration. The playing entry is
            ' kept.
            Dim markedForRemoval As New List(Of AVPLPlaylistEntry)
            For Each avple As AVPLPlaylistEntry In plist.Entries
                If Not avple Is AVPLPlaylistEntry.CurrentPlayingItem Then
                    markedForRemoval.Add(avple)
                End If
            Next
            For Each avple As AVPLPlaylistEntry In markedForRemoval
                plist.Entries.Remove(avple)
            Next

            ' Reassigning Items refreshes the list. The changed playlist is then saved to the
            ' cache and the playback states are refreshed.
            PrettyListMiddle.Items = plist
            SaveNPCacheFiles(plist)
            RefreshPlaybackStates()
        End If
    End Sub
#End Region

#Region "RemoveItemFromNowPlayingList"
    Private Sub RemoveItemFromNowPlayingList(ByVal avple As AVPLPlaylistEntry)
        ' Refuses Nothing and the playing entry, so the current item never leaves its playlist
        ' through this path.
        If Not avple Is Nothing AndAlso Not AVPLPlaylistEntry.CurrentPlayingItem Is avple Then
            Dim plist As AVPLPlaylist = ActiveNowPlayingList()
            If Not plist Is Nothing Then
                plist.Entries.Remove(avple)
                PrettyListMiddle.Items = plist
                SaveNPCacheFiles(plist)
                RefreshPlaybackStates()
            End If
        End If
    End Sub
#End Region
End Class
