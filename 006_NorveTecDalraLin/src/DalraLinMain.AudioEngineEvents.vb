Imports NorveTec.DalraLin.Playlists
Imports NorveTec.DalraLin.ControlManager

''' <summary>
''' What the audio engine reports: its play state, a stream's state, station and titles, the
''' bitrate, the duration, its errors and the user's wish to exit after its crashes. The handlers
''' keep the state the form shows and acts on. Each comes to the UI thread first, as a restarted
''' engine reports from the thread that saw the old one end.
''' </summary>
Partial Public Class DalraLinMain

    ''' <summary>
    ''' A stream that keeps failing is given up after this many rounds over its URLs.
    ''' </summary>
    Private Const StreamRetryRounds As Integer = 3

    Private Sub AudioEngine_StatusChanged(ByVal mapStatus As AudioEngine.MAP_STATUS, ByVal errorCode As Integer) Handles _AudioEngine.StatusChanged
        If Me.InvokeRequired Then
            Me.Invoke(New AudioEngine.StatusChangedEventHandler(AddressOf AudioEngine_StatusChanged), New Object() {mapStatus, errorCode})
            Return
        End If
        ' A stop after play, with no pause, stop or open asked for since, is the end of a file. The
        ' next entry is loaded while the status still reads PLAY, so that it plays on.
        If mapStatus = AudioEngine.MAP_STATUS.STOP AndAlso _lastStatus = AudioEngine.MAP_STATUS.PLAY AndAlso _AudioEngine.NextTrackReady AndAlso Not _AudioEngine.IsStream Then
            ' A track played to its end starts from its beginning the next time; the engine is asked
            ' for its position, 0, which comes after the length it reported at the end.
            PlaybackLabelTop.TrackTime = 0
            ControlButton.TrackSliderPosition = 0
            UpdateDatabaseLastPlayPosition(AVPLPlaylistEntry.CurrentPlayingItem, 0)
            _AudioEngine.UpdateTrackPosition()
            If LoadPreviousOrNextTrack(False, True) AndAlso _menuItemControlRepeat.Checked AndAlso GetNowPlayingPlaylistByIndex(_playingIndex).Count = 1 Then
                ' The only entry, on repeat, was seeked back to its start: it plays again.
                _lastStatus = AudioEngine.MAP_STATUS.STOP
                ProcessButtonPress(ControlFunctions.Functions.Play)
            End If
        End If

        _lastStatus = mapStatus
        _lastIsReady = True
        _lastIsWait = (mapStatus = AudioEngine.MAP_STATUS.WAIT)
        Select Case mapStatus
            Case AudioEngine.MAP_STATUS.PLAY
                TimerTrackCounter.Enabled = True
                If _AudioEngine.IsStream Then
                    _streamStopWatch.Start()
                    ' Connected: a later failure retries from the start.
                    _streamRetry = _streamRetryStart
                End If
            Case AudioEngine.MAP_STATUS.STOP
                _streamStopWatch.Reset()
                _streamSongStopWatch.Reset()
        End Select
        RefreshPlaybackStates()
        UpdateStatusMessage()
        ControlContainerMain.InvalidateSmart()
    End Sub

    Private Sub AudioEngine_TitleDataChanged(ByVal artist As String, ByVal title As String, ByVal realArtist As String, ByVal realTitle As String, ByVal resetTimer As Boolean) Handles _AudioEngine.TitleDataChanged
        UpdateTitle(artist, title, realArtist, realTitle, resetTimer)
    End Sub

    Private Sub AudioEngine_StreamStatusChanged(ByVal mapStatus As AudioEngine.MAP_STREAMING_STATUS) Handles _AudioEngine.StreamStatusChanged
        If Me.InvokeRequired Then
            Me.Invoke(New AudioEngine.StreamStatusChangedEventHandler(AddressOf AudioEngine_StreamStatusChanged), New Object() {mapStatus})
            Return
        End If
        _lastStreamStatus = mapStatus
        UpdateStatusMessage()
    End Sub

    ''' <summary>
    ''' The station's name changed; the status line shows it in turn with the stream's state.
    ''' </summary>
    Private Sub AudioEngine_RefreshStreamStatusTitle() Handles _AudioEngine.RefreshStreamStatusTitle
        UpdateStatusMessage()
    End Sub

    Private Sub AudioEngine_BitrateChanged(ByVal bitrate As Integer) Handles _AudioEngine.BitrateChanged
        If Me.InvokeRequired Then
            Me.Invoke(New AudioEngine.BitrateChangedEventHandler(AddressOf AudioEngine_BitrateChanged), New Object() {bitrate})
            Return
        End If
        _statusBitrate = bitrate
        UpdateStatusMessage()
    End Sub

    ''' <summary>
    ''' The track's length in seconds, which also bounds the seek slider.
    ''' </summary>
    Private Sub AudioEngine_DurationChanged(ByVal duration As Integer) Handles _AudioEngine.DurationChanged
        If Me.InvokeRequired Then
            Me.Invoke(New AudioEngine.DurationChangedEventHandler(AddressOf AudioEngine_DurationChanged), New Object() {duration})
            Return
        End If
        PlaybackLabelTop.TrackLength = duration
        ControlButton.TrackSliderMax = duration
        ControlContainerMain.InvalidateSmart()
    End Sub

    ''' <summary>
    ''' The engine's error is shown. A stream the user is listening to is tried again, at the
    ''' station's next URL, after a wait that grows a second a try up to five.
    ''' </summary>
    Private Sub AudioEngine_MADError(ByVal msg As String, ByVal err As String, ByVal retryable As Boolean) Handles _AudioEngine.MADError
        If Me.InvokeRequired Then
            Me.Invoke(New AudioEngine.MADErrorEventHandler(AddressOf AudioEngine_MADError), New Object() {msg, err, retryable})
            Return
        End If
        ShowOverlayTimedMessage(msg)
        If retryable AndAlso _AudioEngine.IsStream AndAlso _AudioEngine.LastButton = AudioEngine.MAP_STATUS.PLAY AndAlso AVPLPlaylistEntry.CurrentPlayingItem IsNot Nothing Then
            _streamRetry += 1
            Dim tries As Integer = _streamRetry - _streamRetryStart
            If tries > StreamRetryRounds * Math.Max(1, AVPLPlaylistEntry.CurrentPlayingItem.StreamURLs.Count) Then
                ProcessButtonPress(ControlFunctions.Functions.Stop)
                ShowOverlayTimedMessage(GetLanguageString("NoValidStreamURLs"))
            Else
                _streamRetryTicks = 0
                _streamRetryMaxTicks = Math.Min(tries, 5)
                TimerStreamRetry.Enabled = True
            End If
        End If
    End Sub

    Private Sub TimerStreamRetry_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerStreamRetry.Tick
        _streamRetryTicks += 1
        If _streamRetryTicks >= _streamRetryMaxTicks Then
            TimerStreamRetry.Enabled = False
            LoadNextCurrentPlayingItemStreamURL()
            _AudioEngine.Play(True)
        End If
    End Sub

    ''' <summary>
    ''' The user chose to exit after the engine's fifth crash in a minute.
    ''' </summary>
    Private Sub AudioEngine_ExitDalraLin() Handles _AudioEngine.ExitDalraLin
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf AudioEngine_ExitDalraLin))
            Return
        End If
        ExitApplication()
    End Sub

End Class
