' Stand-in for APEngine.exe, the audio engine program that DalraLin (006's AudioEngine.vb) starts as
' "APEngine.exe RUN_FROM_DALRALIN" and commands with window messages. It plays no sound.
'
' Its window (stubs/WindowsMobile's MessageWindow: class DalraLinAudioEngineClass, title "DalraLin
' Audio Engine") takes:
'   WM_STARTENGINE              sets the reported values to an idle engine's, the state (stop) last
'   WM_ENDENGINE, WM_DESTROY    stops, and ends the program
'   WM_CONTROL, wParam:         0 play, 1 pause, 2 stop, 3 open the file named by inFileName,
'     4 open the stream at inStreamURL, 9 report the position, 10 report the file's data again,
'     11/12 skip ahead/back lParam seconds, 13 seek to lParam seconds, 14 unload, 15 volume
'     (lParam 0-255; there is no sound to set), 16 prebuffer percent, 17 buffer length (ms)
' A file's length and bit rate come from its headers (MediaInfo.vb). While it plays, the position is
' counted on the clock and TrackTime written each second; at its end the track stops: TrackTime =
' its length, MADState stop, then _SEQNextTrack bumped. A stream plays once "prebuffer percent" of
' "buffer length" has come in over HTTP, asked with "Icy-MetaData: 1": icy-name is StreamStation,
' icy-br the BitRate, and StreamTitle comes from the metadata blocks; a stream that ends or fails
' unasked is the URL error.
' Replies are values of HKCU\Software\NorveTec\DalraLin\Audio Engine, which the window's link
' carries to the player; each counter is bumped (read, plus 1) after its value: MADState (0 stop,
' 1 play, 2 pause, 3 wait) and MADError, then _SEQMADState; MADStreamState, then
' _SEQMADStreamState; StreamStation, then _SEQStreamstation; StreamTitle, then _SEQStreamTitle;
' ControlError (999900 file, 999901 URL, 999902 play with nothing opened; after a failed open,
' play does nothing, so that the open's error is the one read), then _SEQControlError. BitRate
' (kbit/s), TrackDuration and TrackTime (seconds) stand alone; opening and unloading set TrackTime
' and TrackDuration to 0 first, so that the same values again still notify.
' Every message it is sent is written to APEngine.log beside it, one line each, made anew at start.
Imports System.Net.Sockets
Imports Microsoft.WindowsCE.Forms

Friend Module Program
    Public Function Main(ByVal args As String()) As Integer
        ' The player starts "<folder>\APEngine.exe", which MONO_IOMAP finds, but Mono then takes the
        ' folder above for this program's own: the WindowsMobile stand-in is looked for beside the
        ' file itself, before Run needs it.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveBeside
        Return Run(args)
    End Function

    ''' <summary>
    ''' The folder this program's file is in.
    ''' </summary>
    Friend Function Folder() As String
        Return Path.GetDirectoryName(GetType(Program).Assembly.Location.Replace("\"c, "/"c))
    End Function

    Private Function ResolveBeside(ByVal sender As Object, ByVal e As ResolveEventArgs) As Reflection.Assembly
        Dim beside As String = Path.Combine(Folder(), New Reflection.AssemblyName(e.Name).Name & ".dll")
        If File.Exists(beside) Then Return Reflection.Assembly.LoadFrom(beside)
        Return Nothing
    End Function

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Function Run(ByVal args As String()) As Integer
        If Not args.Contains("RUN_FROM_DALRALIN", StringComparer.OrdinalIgnoreCase) Then
            Console.Error.WriteLine("APEngine is started by DalraLin: APEngine.exe RUN_FROM_DALRALIN")
            Return 1
        End If
        Engine.Begin()
        Using window As New EngineWindow
            Engine.Ended.WaitOne()
        End Using
        Return 0
    End Function
End Module

Friend Class EngineWindow
    Inherits MessageWindow

    Public Sub New()
        MyBase.New("DalraLinAudioEngineClass", "DalraLin Audio Engine")
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Engine.Handle(Me, m)
    End Sub
End Class

''' <summary>
''' The engine's state, made before its window can be found (Begin), so that no message comes
''' first.
''' </summary>
Friend Module Engine
    Private Const WM_DESTROY As Integer = &H2
    Private Const WM_USER As Integer = &H400
    Private Const WM_STARTENGINE As Integer = WM_USER + 1
    Private Const WM_ENDENGINE As Integer = WM_USER + 2
    Private Const WM_CONTROL As Integer = WM_USER + 3

    Private Const StateStop As Integer = 0
    Private Const StatePlay As Integer = 1
    Private Const StatePause As Integer = 2
    Private Const StateWait As Integer = 3

    Private Const StreamDisabled As Integer = 0
    Private Const StreamDisconnected As Integer = 1
    Private Const StreamConnecting As Integer = 2
    Private Const StreamBuffering As Integer = 3
    Private Const StreamConnected As Integer = 4

    Private Const ErrorFile As Integer = 999900
    Private Const ErrorUrl As Integer = 999901
    Private Const ErrorPlay As Integer = 999902

    Private Const KeyName As String = "Software\NorveTec\DalraLin\Audio Engine"

    Private Enum Loaded
        None
        File
        Stream
    End Enum

    Friend ReadOnly Ended As New ManualResetEvent(False)

    Private ReadOnly _lock As New Object
    Private ReadOnly _clock As New Stopwatch
    Private _key As RegistryKey
    Private _log As StreamWriter
    Private _ticker As Timer
    Private _window As MessageWindow
    Private _loaded As Loaded = Loaded.None
    ' The last open failed: its error has been reported.
    Private _openFailed As Boolean
    Private _state As Integer = StateStop
    Private _streamState As Integer = StreamDisabled
    Private _length As Double
    Private _bitRate As Integer
    ' Where the clock started from; the position is this plus the clock while playing.
    Private _basePosition As Double
    Private _reportedSecond As Integer = -1
    Private _prebufferPercent As Integer = 50
    Private _bufferLength As Integer = 500
    Private _streamUrl As Uri
    ' Counts the streams started and stopped, so that a stream already stopped reports nothing.
    Private _streamGeneration As Integer
    Private _streamClient As TcpClient

    Friend Sub Begin()
        _key = Registry.CurrentUser.CreateSubKey(KeyName)
        _log = New StreamWriter(Path.Combine(Program.Folder(), "APEngine.log"), False)
        _log.AutoFlush = True
        _ticker = New Timer(AddressOf Tick, Nothing, 100, 100)
    End Sub

    Friend Sub Handle(ByVal window As MessageWindow, ByRef m As Message)
        SyncLock _lock
            _window = window
            Dim wParam As Integer = m.WParam.ToInt32()
            Dim lParam As Integer = m.LParam.ToInt32()
            Select Case m.Msg
                Case WM_STARTENGINE
                    Log("WM_STARTENGINE", wParam, lParam)
                    StartEngine()
                Case WM_ENDENGINE, WM_DESTROY
                    Log(If(m.Msg = WM_DESTROY, "WM_DESTROY", "WM_ENDENGINE"), wParam, lParam)
                    EndStream()
                    _clock.Reset()
                    Ended.Set()
                Case WM_CONTROL
                    Log("WM_CONTROL", wParam, lParam)
                    Control(wParam, lParam)
                Case Else
                    Log("message " & m.Msg.ToString(), wParam, lParam)
            End Select
        End SyncLock
    End Sub

    Private Sub Log(ByVal name As String, ByVal wParam As Integer, ByVal lParam As Integer)
        _log.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & name & " " & wParam.ToString() & " " & lParam.ToString())
    End Sub

    Private Sub StartEngine()
        EndStream()
        _clock.Reset()
        _basePosition = 0
        _loaded = Loaded.None
        _length = 0
        _bitRate = 0
        _streamState = StreamDisabled
        SetReg("MADStreamState", StreamDisabled)
        SetReg("BitRate", 0)
        SetReg("TrackDuration", 0)
        SetReg("TrackTime", 0)
        ' Reported last, so that the player knows the engine is ready.
        SetState(StateStop)
    End Sub

    Private Sub Control(ByVal code As Integer, ByVal arg As Integer)
        Select Case code
            Case 0
                Play()
            Case 1
                Pause()
            Case 2
                StopPlaying()
            Case 3
                OpenFile()
            Case 4
                OpenStream()
            Case 9
                SetReg("TrackTime", CInt(Math.Floor(Position())))
            Case 10
                SetReg("BitRate", _bitRate)
                SetReg("TrackDuration", LengthSeconds())
            Case 11
                SeekTo(Position() + arg)
            Case 12
                SeekTo(Position() - arg)
            Case 13
                SeekTo(arg)
            Case 14
                Unload()
            Case 16
                _prebufferPercent = arg
            Case 17
                _bufferLength = arg
        End Select
    End Sub

#Region "Playing"
    Private Function Position() As Double
        Return _basePosition + _clock.Elapsed.TotalSeconds
    End Function

    Private Function LengthSeconds() As Integer
        Return CInt(Math.Round(_length))
    End Function

    Private Sub Play()
        Select Case _loaded
            Case Loaded.None
                If Not _openFailed Then ReportError(ErrorPlay)
            Case Loaded.File
                If _state <> StatePlay Then
                    _clock.Restart()
                    SetState(StatePlay)
                End If
            Case Loaded.Stream
                If _state = StateStop OrElse _state = StatePause Then
                    StartStream()
                    SetState(StateWait)
                End If
        End Select
    End Sub

    Private Sub Pause()
        If _state = StatePlay OrElse _state = StateWait Then
            If _loaded = Loaded.Stream Then EndStream()
            _basePosition = Position()
            _clock.Reset()
            SetState(StatePause)
        End If
    End Sub

    Private Sub StopPlaying()
        EndStream()
        _clock.Reset()
        _basePosition = 0
        SetReg("TrackTime", 0)
        If _state <> StateStop Then SetState(StateStop)
    End Sub

    ''' <summary>
    ''' What open and unload share: stopped at 0, position and length reported 0.
    ''' </summary>
    Private Sub Clear()
        EndStream()
        _clock.Reset()
        _basePosition = 0
        _loaded = Loaded.None
        _openFailed = False
        _length = 0
        If _state <> StateStop Then SetState(StateStop)
        SetReg("TrackTime", 0)
        SetReg("TrackDuration", 0)
    End Sub

    Private Sub OpenFile()
        Clear()
        Dim info As MediaInfo = MediaInfo.Read(GetRegString("inFileName"))
        If info Is Nothing Then
            _openFailed = True
            ReportError(ErrorFile)
            Return
        End If
        _loaded = Loaded.File
        _length = info.Seconds
        _bitRate = info.BitRate
        SetReg("BitRate", _bitRate)
        SetReg("TrackDuration", LengthSeconds())
    End Sub

    Private Sub OpenStream()
        Clear()
        Dim url As Uri = Nothing
        If Not Uri.TryCreate(GetRegString("inStreamURL"), UriKind.Absolute, url) OrElse url.Scheme <> Uri.UriSchemeHttp Then
            _openFailed = True
            ReportError(ErrorUrl)
            Return
        End If
        _loaded = Loaded.Stream
        _streamUrl = url
        SetStreamState(StreamDisconnected)
    End Sub

    Private Sub Unload()
        Clear()
    End Sub

    Private Sub SeekTo(ByVal seconds As Double)
        If _loaded <> Loaded.File Then Return
        _basePosition = Math.Max(0, Math.Min(seconds, _length))
        If _state = StatePlay Then _clock.Restart() Else _clock.Reset()
    End Sub

    Private Sub Tick(ByVal state As Object)
        SyncLock _lock
            If _state <> StatePlay Then Return
            Dim pos As Double = Position()
            If _loaded = Loaded.File AndAlso pos >= _length Then
                _clock.Reset()
                _basePosition = 0
                SetReg("TrackTime", LengthSeconds())
                SetState(StateStop)
                Bump("_SEQNextTrack")
                Return
            End If
            Dim second As Integer = CInt(Math.Floor(pos))
            If second <> _reportedSecond Then SetReg("TrackTime", second)
        End SyncLock
    End Sub
#End Region

#Region "Stream"
    ' Called with _lock held.
    Private Sub StartStream()
        _streamGeneration += 1
        Dim generation As Integer = _streamGeneration
        Dim url As Uri = _streamUrl
        SetStreamState(StreamConnecting)
        Dim t As New Thread(Sub() StreamWorker(url, generation))
        t.IsBackground = True
        t.Start()
    End Sub

    ' Called with _lock held.
    Private Sub EndStream()
        _streamGeneration += 1
        If _streamClient IsNot Nothing Then
            _streamClient.Close()
            _streamClient = Nothing
        End If
        If _loaded = Loaded.Stream AndAlso _streamState <> StreamDisconnected Then SetStreamState(StreamDisconnected)
    End Sub

    Private Sub StreamWorker(ByVal url As Uri, ByVal generation As Integer)
        Dim client As New TcpClient()
        Try
            SyncLock _lock
                If generation <> _streamGeneration Then Return
                _streamClient = client
            End SyncLock
            client.Connect(url.Host, url.Port)
            client.ReceiveTimeout = 30000
            Dim ns As NetworkStream = client.GetStream()
            Dim request As Byte() = Text.Encoding.ASCII.GetBytes(
                "GET " & url.PathAndQuery & " HTTP/1.0" & vbCrLf &
                "Host: " & url.Authority & vbCrLf &
                "Icy-MetaData: 1" & vbCrLf &
                "Connection: close" & vbCrLf & vbCrLf)
            ns.Write(request, 0, request.Length)

            ' "ICY 200 OK" or "HTTP/1.x 200 OK", then the headers to an empty line.
            Dim status As String() = ReadLine(ns).Split(" "c)
            If status.Length < 2 OrElse status(1) <> "200" Then Throw New IOException("The stream answered " & String.Join(" ", status))
            Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Do
                Dim line As String = ReadLine(ns)
                If line.Length = 0 Then Exit Do
                Dim colon As Integer = line.IndexOf(":"c)
                If colon > 0 Then headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
            Loop
            Dim metaInt As Integer = HeaderNumber(headers, "icy-metaint")
            Dim bitRate As Integer = HeaderNumber(headers, "icy-br")
            Dim station As String = ""
            headers.TryGetValue("icy-name", station)

            Dim prebuffer As Long
            SyncLock _lock
                If generation <> _streamGeneration Then Return
                SetRegString("StreamStation", If(station, ""))
                Bump("_SEQStreamstation")
                If bitRate > 0 Then
                    _bitRate = bitRate
                    SetReg("BitRate", bitRate)
                End If
                SetStreamState(StreamBuffering)
                ' Bytes of prebuffer percent of buffer length ms at the stream's bit rate.
                prebuffer = CLng(Math.Max(bitRate, 1) * 1000.0 / 8 * _bufferLength / 1000.0 * _prebufferPercent / 100.0)
            End SyncLock

            Dim buffer(8191) As Byte
            Dim received As Long = 0
            Dim untilMeta As Integer = metaInt
            Dim lastTitle As String = Nothing
            Do
                Dim n As Integer = ns.Read(buffer, 0, If(metaInt > 0, Math.Min(buffer.Length, untilMeta), buffer.Length))
                If n <= 0 Then Throw New IOException("The stream ended")
                received += n
                If metaInt > 0 Then
                    untilMeta -= n
                    If untilMeta = 0 Then
                        untilMeta = metaInt
                        Dim size As Integer = ns.ReadByte()
                        If size < 0 Then Throw New IOException("The stream ended")
                        Dim title As String = StreamTitle(ReadExactly(ns, size * 16))
                        If title IsNot Nothing AndAlso title <> lastTitle Then
                            lastTitle = title
                            SyncLock _lock
                                If generation <> _streamGeneration Then Return
                                SetRegString("StreamTitle", title)
                                Bump("_SEQStreamTitle")
                            End SyncLock
                        End If
                    End If
                End If
                If received >= prebuffer Then
                    SyncLock _lock
                        If generation <> _streamGeneration Then Return
                        If _streamState = StreamBuffering Then
                            SetStreamState(StreamConnected)
                            _clock.Restart()
                            SetState(StatePlay)
                        End If
                    End SyncLock
                End If
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            SyncLock _lock
                ' A stream stopped by a command ends here too, and reports nothing.
                If generation <> _streamGeneration Then Return
                _streamGeneration += 1
                _streamClient = Nothing
                ReportError(ErrorUrl)
                SetStreamState(StreamDisconnected)
                _basePosition = 0
                _clock.Reset()
                SetState(StateStop)
            End SyncLock
        Finally
            client.Close()
        End Try
    End Sub

    Private Function HeaderNumber(ByVal headers As Dictionary(Of String, String), ByVal name As String) As Integer
        Dim value As String = Nothing
        Dim number As Integer = 0
        If headers.TryGetValue(name, value) Then Integer.TryParse(value.Split(","c)(0).Trim(), number)
        Return number
    End Function

    Private Function ReadLine(ByVal ns As NetworkStream) As String
        Dim bytes As New List(Of Byte)
        Do
            Dim b As Integer = ns.ReadByte()
            If b < 0 Then Throw New IOException("The stream ended")
            If b = 10 Then Exit Do
            If b <> 13 Then bytes.Add(CByte(b))
        Loop
        Return Text.Encoding.UTF8.GetString(bytes.ToArray())
    End Function

    Private Function ReadExactly(ByVal ns As NetworkStream, ByVal count As Integer) As Byte()
        Dim b(count - 1) As Byte
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = ns.Read(b, got, count - got)
            If n <= 0 Then Throw New IOException("The stream ended")
            got += n
        End While
        Return b
    End Function

    ''' <summary>
    ''' The StreamTitle of a metadata block (StreamTitle='...';StreamUrl='...';), Nothing when it
    ''' has none.
    ''' </summary>
    Private Function StreamTitle(ByVal block As Byte()) As String
        Dim meta As String = Text.Encoding.UTF8.GetString(block).TrimEnd(ChrW(0))
        Const Prefix As String = "StreamTitle='"
        Dim start As Integer = meta.IndexOf(Prefix, StringComparison.Ordinal)
        If start < 0 Then Return Nothing
        start += Prefix.Length
        Dim finish As Integer = meta.IndexOf("';", start, StringComparison.Ordinal)
        If finish < 0 Then finish = meta.LastIndexOf("'"c)
        If finish < start Then Return Nothing
        Return meta.Substring(start, finish - start)
    End Function
#End Region

#Region "Replies"
    Private Sub SetState(ByVal state As Integer)
        _state = state
        SetReg("MADState", state)
        SetReg("MADError", 0)
        Bump("_SEQMADState")
    End Sub

    Private Sub SetStreamState(ByVal state As Integer)
        _streamState = state
        SetReg("MADStreamState", state)
        Bump("_SEQMADStreamState")
    End Sub

    Private Sub ReportError(ByVal code As Integer)
        SetReg("ControlError", code)
        Bump("_SEQControlError")
    End Sub

    Private Sub Bump(ByVal counter As String)
        Dim value As Object = _key.GetValue(counter, 0)
        SetReg(counter, If(TypeOf value Is Integer, CInt(value), 0) + 1)
    End Sub

    Private Sub SetReg(ByVal valueName As String, ByVal value As Integer)
        If valueName = "TrackTime" Then _reportedSecond = value
        _window.SetLinkedValue(valueName, value)
    End Sub

    Private Sub SetRegString(ByVal valueName As String, ByVal value As String)
        _window.SetLinkedValue(valueName, value)
    End Sub

    Private Function GetRegString(ByVal valueName As String) As String
        Return CStr(_key.GetValue(valueName, "")).Trim()
    End Function
#End Region
End Module
