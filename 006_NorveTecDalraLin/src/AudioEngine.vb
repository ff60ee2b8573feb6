' Wraps a separate audio engine process and turns calls such as Open, Play and Seek into window
' messages sent to it. Each message carries a command number in wParam, and for some commands a
' value in lParam. Paths and URLs go into a shared registry key first, so the engine can read them
' when the message arrives. The engine reports back by writing registry values, which the
' RegistryState watchers turn into events such as StatusChanged, TitleDataChanged and TrackTimer.
' Stream titles are split into artist and title on a background thread using regex rules from an
' INI file. Database lookups of file titles also run on a background thread. An unexpected exit of
' the engine restarts it and reloads the last source, unless it has exited five times within a
' minute and the user chooses to quit.
Imports NorveTec.Ini
Imports System.Data.SqlServerCe
Imports System.Threading
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports Microsoft.WindowsCE.Forms
Imports Microsoft.WindowsMobile.Status
Imports NorveTec.DalraLin.Resources

Public Class AudioEngine
    ''' <summary>
    ''' The MAX_PATH and MAX_URL constants are not read anywhere in this class.
    ''' </summary>
    Public Const MAX_PATH As Integer = 260
    Public Const MAX_URL As Integer = 260

    ''' <summary>
    ''' Custom messages are numbered upward from WM_USER, so they cannot clash with standard window
    ''' messages such as WM_DESTROY.
    ''' </summary>
    Public Const WM_USER As UInteger = &H400
    Public Const WM_DESTROY As Integer = &H2
    Public Const WM_STARTENGINE As Integer = (WM_USER + 1)
    Public Const WM_ENDENGINE As Integer = (WM_USER + 2)
    Public Const WM_CONTROL As Integer = (WM_USER + 3)

    Public Enum MAP_STATUS
        [STOP]
        [PLAY]
        [PAUSE]
        [WAIT]
    End Enum

    Public Enum LOADED_TYPE
        [NONE]
        [FILE]
        [STREAM]
    End Enum

    Public Enum MAP_STREAMING_STATUS
        DISABLED
        DISCONNECTED
        CONNECTING
        BUFFERING
        CONNECTED
    End Enum

#Region "Errors"
    ''' <summary>
    ''' These values are compared with the ControlError value that the engine writes to the
    ''' registry, so they must match the numbers the engine uses.
    ''' </summary>
    Public Enum MAP_ERROR
        ''' <summary>
        ''' Unable to open file
        ''' </summary>
        ''' <remarks></remarks>
        FILE_OPEN = 999900
        ''' <summary>
        ''' Unable to open URL
        ''' </summary>
        ''' <remarks></remarks>
        URL_OPEN = 999901
        ''' <summary>
        ''' Unable to begin playback
        ''' </summary>
        ''' <remarks></remarks>
        PLAY = 999902
    End Enum
#End Region

    ''' <summary>
    ''' The artist and title are passed twice, as display values and as real values; every raise in
    ''' this class passes the same pair to both. resetTimer is False only when the no-title timer
    ''' fires.
    ''' </summary>
    Public Event TitleDataChanged(ByVal artist As String, ByVal title As String, ByVal realArtist As String, ByVal realTitle As String, ByVal resetTimer As Boolean)
    Public Event StatusChanged(ByVal MapStatus As MAP_STATUS, ByVal ErrorCode As Integer)
    Public Event StreamStatusChanged(ByVal MapStatus As MAP_STREAMING_STATUS)
    Public Event RefreshStreamStatusTitle()
    Public Event BitrateChanged(ByVal bitrate As Integer)
    Public Event DurationChanged(ByVal duration As Integer)
    Public Event TrackTimer(ByVal seconds As Integer)
    Public Event MADError(ByVal msg As String, ByVal err As String, ByVal retryable As Boolean)
    Public Event ExitDalraLin()
    ''' <summary>
    ''' Runs after a stream starts playing or reports an empty title; if no usable title arrives
    ''' within the 5000 ms interval, its Tick shows the no-title text.
    ''' </summary>
    Private WithEvents _timerNoStreamTitle As New System.Windows.Forms.Timer
    Private Declare Function FindWindow Lib "coredll.dll" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    ''' <summary>
    ''' While True, the registry change handlers and the file-open error stay silent, so a
    ''' deliberate shutdown does not surface as errors.
    ''' </summary>
    Private _gracefulExit As Boolean = False
    Private _process As Process = Nothing
    Private _hwnd As IntPtr = IntPtr.Zero
    Private _streamStation As String = ""
    Private _parseThread As Thread = Nothing
    Private _parseTitle As String = ""
    Private _dbFileThread As Thread = Nothing
    Private _dbFilePath As String = ""
    Private _loadedType As LOADED_TYPE = LOADED_TYPE.NONE
    ''' <summary>
    ''' Holds the last transport call made by the user (Play, Pause or Stop); it starts as WAIT
    ''' until one of these is made.
    ''' </summary>
    Private _lastButton As MAP_STATUS = MAP_STATUS.WAIT
    ''' <summary>
    ''' Set only when the engine reports PLAY, and cleared by every open, pause, stop or reopen, so
    ''' a True value means the current source has been playing since it was loaded.
    ''' </summary>
    Private _nextTrackReady As Boolean = False
    ''' <summary>
    ''' Set when a stopped file was unloaded from the engine; Play and OpenUnloadedFile then reopen
    ''' _lastFileLoaded before going on.
    ''' </summary>
    Private _fileIsUnloaded As Boolean = False
    Private _lastFileLoaded As String = ""
    Private _lastStreamLoaded As String = ""
    Private _engineKey As RegistryKey
    ''' <summary>
    ''' Holds the exit times of the engine within roughly the last minute; Process_Exited uses its
    ''' count to detect repeated crashes.
    ''' </summary>
    Private _engineCrashes As New Queue(Of DateTime)
    ''' <summary>
    ''' The last requested volume percentage; it is kept while muted so that unmuting can restore
    ''' it.
    ''' </summary>
    Private _volume As Byte = 100
    Private _mute As Boolean = False
    ''' <summary>
    ''' Marks that Play was called and the engine has not yet reported PLAY or a stream title; the
    ''' first PLAY of a stream then starts the no-title timer.
    ''' </summary>
    Private _firstPlay As Boolean = False

    Public Sub New()
        _timerNoStreamTitle.Interval = 5000
        ' Assigning the WithEvents fields here connects the Handles clauses below, so the engine's
        ' registry changes only raise events after construction.
        _rsSEQMADControlError = New RegistryState("HKEY_CURRENT_USER\Software\NorveTec\DalraLin\Audio Engine", "_SEQControlError", True)
        _rsSEQMADState = New RegistryState("HKEY_CURRENT_USER\Software\NorveTec\DalraLin\Audio Engine", "_SEQMADState", True)
        _rsSEQMADStreamState = New RegistryState("HKEY_CURRENT_USER\Software\NorveTec\DalraLin\Audio Engine", "_SEQMADStreamState", True)
        _rsSEQStreamStation = New RegistryState("HKEY_CURRENT_USER\Software\NorveTec\DalraLin\Audio Engine", "_SEQStreamstation", True)
        _rsSEQStreamTitle = New RegistryState("HKEY_CURRENT_USER\Software\NorveTec\DalraLin\Audio Engine", "_SEQStreamTitle", True)
        _rsSEQNextTrack = New RegistryState("HKEY_CURRENT_USER\Software\NorveTec\DalraLin\Audio Engine", "_SEQNextTrack", True)
        _rsBitrate = New RegistryState("HKEY_CURRENT_USER\Software\NorveTec\DalraLin\Audio Engine", "BitRate", True)
        _rsDuration = New RegistryState("HKEY_CURRENT_USER\Software\NorveTec\DalraLin\Audio Engine", "TrackDuration", True)
        _rsCurrent = New RegistryState("HKEY_CURRENT_USER\Software\NorveTec\DalraLin\Audio Engine", "TrackTime", True)
    End Sub

#Region "Main Functions"
    Public Sub StartAudioEngine()
        ' A second call is ignored while an engine process is already owned; EndAudioEngine or
        ' Process_Exited must clear _process first.
        If _process Is Nothing Then
            Dim tries As Integer

            ' A window that is already open was not started by this instance, so it is shut down
            ' first. The engine window is addressed directly because _hwnd is not yet set, and the
            ' three-argument PostMsg would drop the message while _process is Nothing.
            Dim hwnd As IntPtr = FindAPEngineWindow()
            If hwnd <> IntPtr.Zero Then
                PostMsg(hwnd, WM_ENDENGINE, 0, 0)
                PostMsg(hwnd, AudioEngine.WM_DESTROY, 0, 0)
                ' Allows 61 checks at 100 ms each, about six seconds, for the old window to
                ' disappear before giving up.
                tries = 60
                While FindAPEngineWindow() <> IntPtr.Zero AndAlso tries >= 0
                    Thread.Sleep(100)
                    tries -= 1
                End While
                If tries < 0 Then Throw New Exception("Unable to start audio engine [1]")
            End If
            'make sure we're up to date
            SetRegString("inPluginPath", Settings.ApplicationPath + "\APEngine")

            'actually setup the engine
            _process = New Process
            _process.StartInfo.FileName = Settings.ApplicationPath + "\APEngine.exe"
            _process.StartInfo.WorkingDirectory = Settings.ApplicationPath
            _process.StartInfo.Arguments = "RUN_FROM_DALRALIN"
            _process.Start()
            tries = 60
            ' The same wait of about six seconds is used for the new engine to create its window;
            ' the handle is stored only once the window exists.
            While FindAPEngineWindow() = IntPtr.Zero AndAlso tries >= 0
                Thread.Sleep(100)
                tries -= 1
            End While
            If tries < 0 Then Throw New Exception("Unable to start audio engine [2]")
            _hwnd = FindAPEngineWindow()
            PostMsg(WM_STARTENGINE, 0, 0)
            ' The Exited handler is attached only after the engine is running and has been sent
            ' WM_STARTENGINE, and _gracefulExit is reset so that engine reports are handled again.
            AddHandler _process.Exited, AddressOf Process_Exited
            _process.EnableRaisingEvents = True
            _gracefulExit = False
        End If
    End Sub
    Public Sub EndAudioEngine()
        If Not _process Is Nothing Then
            ' The handler is removed before the shutdown messages are sent, so a requested exit is
            ' neither counted as a crash nor followed by a restart.
            RemoveHandler _process.Exited, AddressOf Process_Exited
            _process.EnableRaisingEvents = False
            PostMsg(WM_ENDENGINE, 0, 0)
            PostMsg(WM_DESTROY, 0, 0)
            _process.Dispose()
            _process = Nothing
        End If
        ' Set even when no process exists, so Process_Exited can call this and then
        ' StartAudioEngine to clear it again.
        _gracefulExit = True
        KillAllThreads()
    End Sub
    Public Sub OpenUnloadedFile()
        ' Works only after Stop with doNotSetLastButton True has unloaded a file; otherwise
        ' _fileIsUnloaded is False and nothing happens.
        If (_process IsNot Nothing) AndAlso _fileIsUnloaded Then
            _fileIsUnloaded = False
            If _lastFileLoaded.Trim.Length > 0 Then
                Open(_lastFileLoaded)
            End If
        End If
    End Sub
    Public Sub Open(ByVal fileName As String)
        _loadedType = LOADED_TYPE.NONE
        _fileIsUnloaded = False
        ' The path is stored before the process check, so Play can still reload it later.
        _lastFileLoaded = fileName

        If Not _process Is Nothing Then

            If IO.File.Exists(fileName) Then
                ' The path must be in the registry before the command is sent, because the engine
                ' reads inFileName when it handles the command.
                SetRegString("inFileName", fileName)
                PostMsg(WM_CONTROL, 3, 0)

                'setup the database file thread
                _dbFilePath = fileName
                ' Starts a background lookup of the file's artist and title in the database, which
                ' aborts any running title or lookup thread first.
                RefreshFileData()

                _loadedType = LOADED_TYPE.FILE
                _nextTrackReady = False
            ElseIf Not _gracefulExit Then
                RaiseEvent MADError(Language.GetLanguageString("UnableToOpenFile"), "UnableToOpenFile", False)
            End If
        End If
    End Sub
    Public Sub Open(ByVal url As Uri)
        _loadedType = LOADED_TYPE.NONE
        _fileIsUnloaded = False
        ' Clearing the file path stops Play and OpenUnloadedFile from reloading a previous file
        ' over the stream.
        _lastFileLoaded = ""

        If Not _process Is Nothing Then
            ' As with files, the URL is written to the registry before the command, so the engine
            ' can read inStreamURL.
            SetRegString("inStreamURL", url.ToString)
            _lastStreamLoaded = url.ToString
            PostMsg(WM_CONTROL, 4, 0)

            _loadedType = LOADED_TYPE.STREAM
            _nextTrackReady = False
        End If
    End Sub
    Public Sub ReOpen()
        If Not _process Is Nothing Then
            ' As on Open: the STOP told below is no end of a track.
            _nextTrackReady = False
            ' No path or URL is rewritten here: the command makes the engine read inFileName or
            ' inStreamURL again, as left by the last Open. This lets Process_Exited reload the
            ' source after a restart, because _loadedType survives the restart.
            If _loadedType = LOADED_TYPE.FILE Then
                'we're loading in a file, put it in as the stream source
                PostMsg(WM_CONTROL, 3, 0)
                RaiseEvent StatusChanged(MAP_STATUS.STOP, 0)
            ElseIf _loadedType = LOADED_TYPE.STREAM Then
                PostMsg(WM_CONTROL, 4, 0)
                RaiseEvent StatusChanged(MAP_STATUS.STOP, 0)
                RaiseEvent StreamStatusChanged(MAP_STREAMING_STATUS.DISCONNECTED)
            End If
        End If
    End Sub
    Public Sub Close()
        _loadedType = LOADED_TYPE.NONE
        _fileIsUnloaded = False
        _lastFileLoaded = ""

        If Not _process Is Nothing Then
            ' Close sends the same two commands as an unloading Stop, and also clears the loaded
            ' type and the remembered file.
            PostMsg(WM_CONTROL, 2, 0)
            PostMsg(WM_CONTROL, 14, 0)
            RaiseEvent StatusChanged(MAP_STATUS.STOP, 0)
        End If
    End Sub
    Public Sub Play(Optional ByVal clearStreamTitleAfterTimer As Boolean = True)
        If Not _process Is Nothing Then
            ' A file unloaded by Stop is opened again from _lastFileLoaded before the play
            ' command, so playback resumes on the same file.
            If _fileIsUnloaded Then
                _fileIsUnloaded = False
                If _lastFileLoaded.Trim.Length > 0 Then
                    Open(_lastFileLoaded)
                End If
            End If

            _lastButton = MAP_STATUS.PLAY
            PostMsg(WM_CONTROL, 0, 0)
            _firstPlay = True

            ' For streams the no-title timer starts at once unless the caller opts out. For other
            ' sources it starts only on the first PLAY report seen in _rsSEQMADState_Changed.
            If _loadedType = LOADED_TYPE.STREAM Then
                If clearStreamTitleAfterTimer Then
                    _timerNoStreamTitle.Enabled = True
                End If
            End If
        End If
    End Sub
    Public Sub Pause()
        If Not _process Is Nothing Then
            _lastButton = MAP_STATUS.PAUSE
            _nextTrackReady = False
            PostMsg(WM_CONTROL, 1, 0)
        End If
    End Sub
    Public Sub [Stop](Optional ByVal doNotSetLastButton As Boolean = False)
        If Not _process Is Nothing Then
            ' False is a user Stop and records STOP as the last button. True leaves LastButton
            ' unchanged, and with UnloadOnStop set it also unloads a file; streams are only
            ' stopped.
            If Not doNotSetLastButton Then
                _lastButton = MAP_STATUS.STOP
                _nextTrackReady = False
                PostMsg(WM_CONTROL, 2, 0)
            Else
                If Not IsStream AndAlso Settings.UnloadOnStop Then
                    _fileIsUnloaded = True
                    _nextTrackReady = False
                    PostMsg(WM_CONTROL, 2, 0)
                    PostMsg(WM_CONTROL, 14, 0)
                Else
                    _nextTrackReady = False
                    PostMsg(WM_CONTROL, 2, 0)
                End If
            End If
        End If
    End Sub
    Public Sub SkipAhead(ByVal len As Integer)
        If Not _process Is Nothing Then
            ' Zero or negative lengths are ignored. Afterwards UpdateTrackPosition asks the engine
            ' for the new position so TrackTimer can follow.
            If len > 0 Then
                PostMsg(WM_CONTROL, 11, len)
                UpdateTrackPosition()
            End If
        End If
    End Sub
    Public Sub SkipBack(ByVal len As Integer)
        If Not _process Is Nothing Then
            If len > 0 Then
                PostMsg(WM_CONTROL, 12, len)
                UpdateTrackPosition()
            End If
        End If
    End Sub
    Public Sub Seek(ByVal len As Integer)
        If Not _process Is Nothing Then
            ' Unlike the skip calls, Seek accepts zero, so position 0 is allowed.
            If len >= 0 Then
                PostMsg(WM_CONTROL, 13, len)
                UpdateTrackPosition()
            End If
        End If
    End Sub
    Public Sub SetVolume(ByVal volumePercent As Byte)
        If Not _process Is Nothing Then
            If volumePercent > 100 Then volumePercent = 100
            If volumePercent < 0 Then volumePercent = 0
            _volume = volumePercent
            ' A change made while muted is stored in _volume but not sent; SetMute(False) applies
            ' it later.
            If _mute Then Return

            Dim volume As Double = 0
            'try something a little different with our volume
            'instead of a straight percentage, we'll try a scale thats a bit more "sane"
            If Settings.VolumeLogScaling Then
                ' With log scaling the percentage maps to 106.35 times ln(p/10 + 1). For example,
                ' 100% gives ln 11 ≈ 2.398, times 106.35 ≈ 255.0, so 255; 50% gives ln 6 ≈ 1.792,
                ' so about 190.5, which rounds to 191; 0% gives ln 1 = 0.
                volume = (volumePercent / 10.0) + 1.0
                volume = Math.Round(106.35 * Math.Log(volume))
            Else
                ' Linear scaling maps the percentage onto 0 to 255. For example, 50% gives 127.5,
                ' which Math.Round rounds to even, so 128.
                volume = Math.Round(255.0 * (volumePercent / 100.0))
            End If
            ' The result is clamped to 0 to 255 before sending, whichever scale produced it.
            If volume > 255 Then volume = 255
            If volume < 0 Then volume = 0

            PostMsg(WM_CONTROL, 15, CInt(volume))
        End If
    End Sub
    Public Sub SetMute(ByVal isMuted As Boolean)
        _mute = isMuted
        If _mute Then
            ' Muting sends a level of 0 with the same command SetVolume uses, leaving _volume
            ' unchanged. Unmuting resends the stored percentage through SetVolume, which applies
            ' scaling again.
            PostMsg(WM_CONTROL, 15, 0)
        Else
            SetVolume(_volume)
        End If
    End Sub
    Public Sub SetPrebufferPercentage(ByVal bufferPercentage As Integer)
        ' There is no process check here because the three-argument PostMsg already drops messages
        ' while no engine is running.
        If bufferPercentage > 100 Then bufferPercentage = 100
        If bufferPercentage < 0 Then bufferPercentage = 0
        PostMsg(WM_CONTROL, 16, bufferPercentage)
    End Sub
    Public Sub SetBufferLength(ByVal bufferLength As Integer)
        ' The buffer length is clamped to 20 to 5000 before sending; for example, 10 becomes 20
        ' and 8000 becomes 5000.
        If bufferLength > 5000 Then bufferLength = 5000
        If bufferLength < 20 Then bufferLength = 20
        PostMsg(WM_CONTROL, 17, bufferLength)
    End Sub
    Public ReadOnly Property IsStream As Boolean
        Get
            Return (_loadedType = LOADED_TYPE.STREAM)
        End Get
    End Property
    Public ReadOnly Property LastButton As MAP_STATUS
        Get
            Return _lastButton
        End Get
    End Property
    Public Sub UpdateTrackPosition()
        'update the track position on the client
        If Not _process Is Nothing Then
            PostMsg(WM_CONTROL, 9, 0)
        End If
    End Sub
    Public Sub RefreshEngineFileData()
        If Not _process Is Nothing Then
            PostMsg(WM_CONTROL, 10, 0)
        End If
    End Sub
    Public Property StationTitle As String
        Get
            ' An empty station name falls back to the localized no-title text, so callers never
            ' get an empty string.
            If _streamStation.Length > 0 Then
                Return _streamStation
            Else
                Return Language.GetLanguageString("NoStreamTitle")
            End If
        End Get
        Set(ByVal value As String)
            _streamStation = value
            ' Raising the event lets listeners read StationTitle again after the registry handler
            ' sets a new station name.
            RaiseEvent RefreshStreamStatusTitle()
        End Set
    End Property
    Public Property GracefulExit As Boolean
        Get
            Return _gracefulExit
        End Get
        Set(ByVal value As Boolean)
            _gracefulExit = value
        End Set
    End Property
    Public ReadOnly Property NextTrackReady As Boolean
        Get
            Return _nextTrackReady
        End Get
    End Property

#End Region

#Region "Thread Controls"
    Public Sub KillStreamParseThread()
        ' The thread is aborted and any exception from Abort is swallowed. The field is not
        ' cleared here: the worker's Finally block clears it.
        If Not _parseThread Is Nothing Then
            Try
                _parseThread.Abort()
            Catch ex As Exception
            End Try
        End If
    End Sub
    Public Sub KillFileThread()
        If Not _dbFileThread Is Nothing Then
            Try
                _dbFileThread.Abort()
            Catch ex As Exception

            End Try
        End If
    End Sub
    Public Sub KillAllThreads()
        KillFileThread()
        KillStreamParseThread()
    End Sub
    Private Sub RefreshFileData()
        ' Only one background worker runs at a time, so a new file lookup also aborts any
        ' stream-title parse in progress.
        KillAllThreads()
        _dbFileThread = New Thread(AddressOf RefreshFileDataWorker)
        _dbFileThread.Name = "DBFileThread"
        _dbFileThread.Priority = ThreadPriority.BelowNormal
        ' Each worker is added to the shared Main.MainThreadPool under its lock, and removes
        ' itself in its Finally block.
        SyncLock Main.MainThreadPool
            Main.MainThreadPool.Add(_dbFileThread)
        End SyncLock
        _dbFileThread.Start()
    End Sub
    Private Sub RefreshFileDataWorker()
        Try
            Dim artist As String
            Dim title As String
            Dim fileName As String

            ' The path is copied once at the start, so a later Open changing _dbFilePath does not
            ' affect this lookup.
            fileName = _dbFilePath
            artist = ""
            title = ""

            Using db As DalraLinDB = New DalraLinDB
                Dim d As DalraLinDB.AudioFileTable = db(fileName, False, False)

                ' When no database row is found, no title event is raised and the current display
                ' stays as it is.
                If Not d Is Nothing Then
                    artist = d.Artist
                    title = d.Title

                    'make sure we kill the stream title timer on the client
                    _timerNoStreamTitle.Enabled = False

                    RaiseEvent TitleDataChanged(artist, title, artist, title, True)
                End If
            End Using

        Catch ex As System.Threading.ThreadAbortException

        Finally
            SyncLock Main.MainThreadPool
                Main.MainThreadPool.Remove(Thread.CurrentThread)
            End SyncLock
            ' The field is cleared only if it still points to this thread, so an aborted old
            ' worker cannot clear the reference to a newer one.
            If _dbFileThread Is Thread.CurrentThread Then _dbFileThread = Nothing
        End Try
    End Sub
    Private Sub ParseStreamTitle()
        If Not _process Is Nothing Then
            ' The raw title is read from the registry into a field, which the worker thread reads.
            _parseTitle = GetRegString("StreamTitle").Trim

            If _parseTitle.Length > 0 Then
                KillAllThreads()
                _parseThread = New Thread(AddressOf ParseStreamTitleWorker)
                _parseThread.Name = "ParseThread"
                _parseThread.Priority = ThreadPriority.BelowNormal
                SyncLock Main.MainThreadPool
                    Main.MainThreadPool.Add(_parseThread)
                End SyncLock
                _parseThread.Start()
            Else
                ' An empty title clears the display at once and starts the no-title timer; no
                ' thread is started.
                RaiseEvent TitleDataChanged("", "", "", "", True)
                _timerNoStreamTitle.Enabled = True
            End If
        End If
    End Sub
    Private Sub ParseStreamTitleWorker()
        Try
            ' Fallback pattern, used unless the INI Default section overrides it. For example,
            ' "Foo - Bar" gives artist "Foo" and title "Bar", because A lazily stops at the first
            ' spaced dash and T runs to the end.
            Dim defaultPattern As String = "(?<A>.*?)\s+-\s+(?<T>.*?)$"
            Dim stationToLower As String = _streamStation.ToUpper.Trim
            Dim extern_done As Boolean = False
            Dim extern_error As Boolean = False
            Dim artist As String = ""
            Dim title As String = ""
            Dim pattern As String = ""
            Dim inFile As New File

            inFile.LoadFile(Settings.INIRegExPath)
            Dim s As Section = inFile.Section("Default")
            If Not s Is Nothing Then
                Dim ts As String = s.StringValue("Default")
                If Not ts Is Nothing Then
                    defaultPattern = ts
                End If
            End If

            Dim tPriorty As Integer = -1
            ' Scans the sections whose names start with "regex" in any case, and keeps the one
            ' with the highest Priority whose Station matches the current station.
            For i As Integer = 0 To inFile.Sections.Count - 1
                Dim sectionName As String = inFile.Sections(i).Name
                If String.Compare(Left(sectionName, 5), "regex", True) = 0 Then
                    Dim station As String = inFile.Sections(i).StringValueNoNull("Station", "").ToUpper.Trim
                    Dim exactMatch As Boolean = inFile.Sections(i).BooleanValueNoNull("ExactMatch", False)
                    Dim priority As String = inFile.Sections(i).IntegerValueNoNull("Priority", 0)
                    ' A section is considered only if its priority is strictly higher, so on a tie
                    ' the first matching section wins. A missing Priority is 0, which still beats
                    ' the starting -1. Sections with an empty Station or no RegEx value are
                    ' skipped.
                    If station.Length > 0 AndAlso priority > tPriorty Then
                        Dim tPattern As String = inFile.Sections(i).StringValue("RegEx")
                        If Not tPattern Is Nothing Then
                            ' ExactMatch needs the whole trimmed, upper-cased station name to be
                            ' equal. Otherwise it is enough that the station name contains the
                            ' section's Station text.
                            If exactMatch AndAlso stationToLower = station Then
                                'Exact Match
                            ElseIf (Not exactMatch) AndAlso (stationToLower.Contains(station)) Then
                                'Part of Match
                            Else
                                Continue For
                            End If
                            tPriorty = priority
                            pattern = tPattern
                        End If
                    End If
                End If
            Next

            ' A priority of -1 means no section matched, so the fallback pattern is used.
            If (tPriorty < 0) Then
                pattern = defaultPattern
            End If

            ' Runs at most two passes: the station pattern, then the fallback pattern if that
            ' setting allows it. Setting extern_error when the pattern already equals the fallback
            ' ends the loop after that pass.
            While (extern_done = False) AndAlso (extern_error = False)

                If (pattern = defaultPattern) Then
                    extern_error = True
                End If

                If pattern.Length > 0 Then
                    Dim rgxPattern As New Regex(pattern, RegexOptions.IgnoreCase)
                    Dim m As Match = rgxPattern.Match(_parseTitle)

                    ' Either group alone is enough for success, so a pattern that captures only a
                    ' title still counts as a match.
                    If Not m.Groups("A") Is Nothing Then
                        If m.Groups("A").Captures.Count > 0 Then
                            artist = m.Groups("A").Captures(0).Value.Trim
                            extern_done = True
                        End If
                    End If
                    If Not m.Groups("T") Is Nothing Then
                        If m.Groups("T").Captures.Count > 0 Then
                            title = m.Groups("T").Captures(0).Value.Trim
                            extern_done = True
                        End If
                    End If

                    m = Nothing
                End If

                If Not extern_done Then
                    If Settings.UseDefaultRegExPatternOnMatchFailure = True Then
                        pattern = defaultPattern
                    Else
                        extern_error = True
                    End If
                End If
            End While

            ' When no pattern matched, the whole raw title is shown as the title with an empty
            ' artist.
            If Not extern_done Then
                artist = ""
                title = _parseTitle
            End If

            ' An empty result is not shown while the no-title timer is running, so the timer can
            ' show the no-title text instead.
            If (_timerNoStreamTitle.Enabled = False) OrElse (artist.Length > 0) OrElse (title.Length > 0) Then
                'make sure we kill the stream title timer on the client
                _timerNoStreamTitle.Enabled = False

                RaiseEvent TitleDataChanged(artist, title, artist, title, True)
            End If
        Catch ex As System.Threading.ThreadAbortException

        Finally
            SyncLock Main.MainThreadPool
                Main.MainThreadPool.Remove(Thread.CurrentThread)
            End SyncLock
            If _parseThread Is Thread.CurrentThread Then _parseThread = Nothing
        End Try
    End Sub
#End Region

#Region "Postmessage"
    Private Function FindAPEngineWindow() As IntPtr
        Return FindWindow("DalraLinAudioEngineClass", "DalraLin Audio Engine")
    End Function
    Private Sub PostMsg(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer)
        Dim m As New Microsoft.WindowsCE.Forms.Message
        m.HWnd = hWnd
        m.Msg = msg
        m.WParam = New IntPtr(wParam)
        m.LParam = New IntPtr(lParam)

        ' Delivered through MessageWindow.SendMessage, so each call waits until the engine window
        ' has handled the message.
        MessageWindow.SendMessage(m)
    End Sub
    Private Sub PostMsg(ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer)
        ' Messages are dropped without error while no engine process is owned, which is why most
        ' public methods work safely before StartAudioEngine.
        If Not _process Is Nothing Then
            PostMsg(_hwnd, msg, wParam, lParam)
        End If
    End Sub
#End Region

#Region "Registry State"
    ''' <summary>
    ''' The one key that all reads and writes go through, opened once rather than once per call.
    ''' It stays open: Mono drops every key object on a path when one of them closes.
    ''' </summary>
    Private Function EngineKey() As RegistryKey
        If _engineKey Is Nothing Then _engineKey = Registry.CurrentUser.CreateSubKey("Software\NorveTec\DalraLin\Audio Engine")
        Return _engineKey
    End Function
    Private Function GetReg(ByVal valueName As String) As Integer
        Dim rk As RegistryKey = EngineKey()
        ' A missing value reads as 0; the returned Object is converted to Integer on return.
        Return rk.GetValue(valueName, 0)
    End Function
    Private Function GetRegString(ByVal valueName As String) As String
        Dim rk As RegistryKey = EngineKey()
        ' A missing value reads as an empty string, and the result is always trimmed.
        Return rk.GetValue(valueName, "").ToString.Trim
    End Function
    Private Sub SetReg(ByVal valueName As String, ByVal value As Integer)
        Dim rk As RegistryKey = EngineKey()
        rk.SetValue(valueName, value, Microsoft.Win32.RegistryValueKind.DWord)
        rk = Nothing
    End Sub
    Private Sub SetRegString(ByVal valueName As String, ByVal value As String)
        Dim rk As RegistryKey = EngineKey()
        rk.SetValue(valueName, value, Microsoft.Win32.RegistryValueKind.String)
        rk = Nothing
    End Sub

    Private Sub TimerNoStreamTitle_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _timerNoStreamTitle.Tick
        'make sure we kill the stream title timer on the client
        _timerNoStreamTitle.Enabled = False
        ' The localized no-title text goes in the artist slot, and resetTimer is False only in
        ' this raise.
        RaiseEvent TitleDataChanged(Language.GetLanguageString("NoStreamTitle"), "", "", "", False)
    End Sub
#End Region

#Region "MIDI Audio Driver"
#Region "Process Events"
    Private Sub Process_Exited(ByVal sender As Object, ByVal e As System.EventArgs)
        ' This handler runs only for exits that were not requested, since EndAudioEngine removes
        ' it first. Each exit time is queued, and entries older than one minute before this exit
        ' are dropped. For example, exits at 0:00, 0:20 and 1:30 leave two entries.
        Dim d As DateTime = DateTime.Now
        _engineCrashes.Enqueue(d)
        While _engineCrashes.Count > 0 AndAlso _engineCrashes.Peek < d.AddMinutes(-1)
            _engineCrashes.Dequeue()
        End While

        ErrorLog.WriteToErrorLog("** AUDIO ENGINE TERMINATED UNEXPECTEDLY! [" + _engineCrashes.Count.ToString + "] ** IsStream(" + (_loadedType = LOADED_TYPE.STREAM).ToString + ") FileIsUnloaded(" + _fileIsUnloaded.ToString + ") LastFileLoaded(" + _lastFileLoaded + ") LastStreamLoaded(" + _lastStreamLoaded + ") ")

        'remove handler
        RemoveHandler _process.Exited, AddressOf Process_Exited
        _process.EnableRaisingEvents = False
        _process.Dispose()
        _process = Nothing

        ' Five exits within a minute ask the user whether to quit. Yes raises ExitDalraLin and
        ' skips the restart; No clears the history, so five more exits are needed before the next
        ' prompt.
        If _engineCrashes.Count >= 5 Then
            If MessageBox.Show(Language.GetLanguageString("EngineTooManyCrashes"), "DalraLin", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                ErrorLog.WriteToErrorLog("** USER EXITING AFTER FIVE AUDIO ENGINE CRASHES")
                RaiseEvent ExitDalraLin()
                Return
            Else
                ErrorLog.WriteToErrorLog("** USER CONTINUING AFTER FIVE AUDIO ENGINE CRASHES")
                _engineCrashes.Clear()
            End If
        End If

        'restart audio engine
        EndAudioEngine()
        StartAudioEngine()

        'reload last file, restart stream
        ReOpen()
    End Sub
    Private Sub _rsSEQMADControlError_Changed(ByVal sender As Object, ByVal args As ChangeEventArgs) Handles _rsSEQMADControlError.Changed
        If Not _process Is Nothing Then
            If Not _gracefulExit Then
                ' The code is read from the ControlError value, not from the value being watched.
                ' A file-open error also forgets the file, so Play will not retry it; stream and
                ' playback errors are marked retryable.
                Select Case GetReg("ControlError")
                    Case MAP_ERROR.FILE_OPEN
                        _fileIsUnloaded = False
                        _lastFileLoaded = ""
                        RaiseEvent MADError(Language.GetLanguageString("UnableToOpenFile"), "UnableToOpenFile", False)
                    Case MAP_ERROR.URL_OPEN
                        _lastStreamLoaded = ""
                        RaiseEvent MADError(Language.GetLanguageString("UnableToOpenStream"), "UnableToOpenStream", True)
                    Case MAP_ERROR.PLAY
                        RaiseEvent MADError(Language.GetLanguageString("UnableToBeginPlayback"), "UnableToBeginPlayback", True)
                End Select
            End If
        End If
    End Sub
    Private Sub _rsSEQMADState_Changed(ByVal sender As Object, ByVal args As ChangeEventArgs) Handles _rsSEQMADState.Changed
        If Not _process Is Nothing Then
            If Not _gracefulExit Then
                Dim madState As Integer = GetReg("MADState")
                Dim madError As Integer = GetReg("MADError")
                ' Only states within STOP to WAIT (0 to 3) are passed on. Any PLAY report sets
                ' NextTrackReady, and the first PLAY of a stream after Play also starts the
                ' no-title timer.
                If madState >= MAP_STATUS.STOP AndAlso madState <= MAP_STATUS.WAIT Then
                    RaiseEvent StatusChanged(madState, madError)
                    If madState = MAP_STATUS.PLAY Then
                        If IsStream AndAlso _firstPlay Then
                            _firstPlay = False
                            _timerNoStreamTitle.Enabled = True
                        End If
                        _nextTrackReady = True
                    End If
                End If
            End If
        End If

    End Sub
    Private Sub _rsSEQMADStreamState_Changed(ByVal sender As Object, ByVal args As ChangeEventArgs) Handles _rsSEQMADStreamState.Changed
        If Not _process Is Nothing Then
            If Not _gracefulExit Then
                ' The stream state is read as an integer and passed on as MAP_STREAMING_STATUS
                ' without a range check.
                RaiseEvent StreamStatusChanged(GetReg("MADStreamState"))
            End If
        End If
    End Sub
    Private Sub _rsSEQStreamStation_Changed(ByVal sender As Object, ByVal args As ChangeEventArgs) Handles _rsSEQStreamStation.Changed
        If Not _process Is Nothing Then
            If Not _gracefulExit Then
                ' Goes through the StationTitle setter, so RefreshStreamStatusTitle is raised as
                ' well.
                StationTitle = GetRegString("StreamStation")
            End If
        End If
    End Sub
    Private Sub _rsSEQStreamTitle_Changed(ByVal sender As Object, ByVal args As ChangeEventArgs) Handles _rsSEQStreamTitle.Changed
        If Not _process Is Nothing Then
            If Not _gracefulExit Then
                ' A title change means the stream is sending titles, so the pending first-play
                ' timer is cancelled before parsing.
                _firstPlay = False
                _timerNoStreamTitle.Enabled = False
                ParseStreamTitle()
            End If
        End If
    End Sub
    Private Sub _rsBitrate_Changed(ByVal sender As Object, ByVal args As ChangeEventArgs) Handles _rsBitrate.Changed
        If Not _process Is Nothing Then
            If Not _gracefulExit Then
                ' The watched value itself is passed through args.NewValue, so no second registry
                ' read is needed.
                RaiseEvent BitrateChanged(args.NewValue)
            End If
        End If
    End Sub
    Private Sub _rsDuration_Changed(ByVal sender As Object, ByVal args As ChangeEventArgs) Handles _rsDuration.Changed
        If Not _process Is Nothing Then
            If Not _gracefulExit Then
                RaiseEvent DurationChanged(args.NewValue)
            End If
        End If
    End Sub
    Private Sub _rsCurrent_Changed(ByVal sender As Object, ByVal args As ChangeEventArgs) Handles _rsCurrent.Changed
        If Not _process Is Nothing Then
            If Not _gracefulExit Then
                RaiseEvent TrackTimer(args.NewValue)
            End If
        End If
    End Sub

#End Region
#Region "Registry State Handler"
    'notifications
    Private WithEvents _rsSEQStreamStation As RegistryState
    Private WithEvents _rsSEQStreamTitle As RegistryState
    Private WithEvents _rsSEQMADState As RegistryState
    Private WithEvents _rsSEQMADStreamState As RegistryState
    Private WithEvents _rsSEQMADControlError As RegistryState

    'just loaded at runtime
    Private WithEvents _rsSEQNextTrack As RegistryState
    ''' <summary>
    ''' These watchers pass their changed value straight through to an event. The WithEvents
    ''' declarations are what the Handles clauses above attach to.
    ''' </summary>
    Private WithEvents _rsBitrate As RegistryState
    Private WithEvents _rsDuration As RegistryState
    Private WithEvents _rsCurrent As RegistryState
#End Region
#End Region

End Class
