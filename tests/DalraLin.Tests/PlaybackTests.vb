Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports NorveTec.DalraLin
Imports NorveTec.DalraLin.Playlists
Imports NorveTec.DalraLin.ControlManager
Imports NorveTec.DalraLin.ControlManager.ControlFunctions

''' <summary>
''' Playback of the music list through the main form's own handlers and AudioEngine, with the
''' engine stand-in (stubs/APEngine, beside DalraLin.exe) started as Main starts it, on WAV and MP3
''' files the tests make. What the engine was sent is read from its APEngine.log.
''' </summary>
Public Class PlaybackTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own folder under the temp directory, named by a new GUID, so the WAV
    ''' and MP3 files of one test never meet those of another; Dispose deletes it with everything in
    ''' it.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "dalralin-tests", Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Volume and mute are static on ControlButton and so shared by every test; they are read when
    ''' the instance is built so that Dispose can put them back after a test such as the mute test
    ''' changes them.
    ''' </summary>
    Private ReadOnly _volume As Byte = ControlButton.VolumePercent
    Private ReadOnly _mute As Boolean = ControlButton.Mute
    Private ReadOnly _engine As AudioEngine
    Private ReadOnly _form As DalraLinMain
    Private ReadOnly _label As PlaybackLabel

    ''' <summary>
    ''' Order matters here: the language strings are loaded before the form exists, the engine is
    ''' started before the form is handed it, and the form is shown before its members are read.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(_folder)
        Language.LoadLanguage(Settings.LanguageFolder, Settings.LanguageFolderDefault)
        ErrorLog.LogPath = Path.Combine(Path.GetTempPath(), "dalralin-playback-tests.log")
        _engine = New AudioEngine
        _engine.StartAudioEngine()
        _form = New DalraLinMain
        _form.SetAudioEngine(_engine)
        _form.Show()
        ' With TimerAfterLoad stopped, the form's after-load work does not run in the middle of a
        ' test.
        CType(Member(_form, "TimerAfterLoad"), System.Windows.Forms.Timer).Enabled = False
        _label = CType(Member(_form, "PlaybackLabelTop"), PlaybackLabel)
        ' The music list is emptied so that the entries added by Wav, Mp3 and Entry are the only
        ' ones, in the order they were made, which the next-track test depends on.
        Music.Entries.Clear()
        ' The engine reports its state once it has started.
        Assert.True(WaitFor(Function() CBool(Member(_form, "_lastIsReady"))))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Every Windows Forms Timer field of the form, found by reflection over the form's type,
        ' is disabled first, so no tick runs against a disposed form or an ended engine.
        For Each f As FieldInfo In GetType(DalraLinMain).GetFields(Flags).Where(Function(x) x.FieldType Is GetType(System.Windows.Forms.Timer))
            CType(f.GetValue(_form), System.Windows.Forms.Timer).Enabled = False
        Next
        _form.Dispose()
        ' The engine is ended only after the form, its user, has been disposed.
        _engine.EndAudioEngine()
        ControlButton.VolumePercent = _volume
        ControlButton.Mute = _mute
        ' The recursive delete removes every generated audio file and needs none of them to be
        ' held open any more.
        Directory.Delete(_folder, True)
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' Read again on each access, so it always gives the list object the form currently holds.
    ''' </summary>
    Private ReadOnly Property Music As AVPLPlaylist
        Get
            Return CType(Member(_form, "_musicPlaylist"), AVPLPlaylist)
        End Get
    End Property

    ''' <summary>
    ''' The last status the form received from the engine; tests poll it rather than ask the engine.
    ''' </summary>
    Private ReadOnly Property Status As AudioEngine.MAP_STATUS
        Get
            Return CType(Member(_form, "_lastStatus"), AudioEngine.MAP_STATUS)
        End Get
    End Property

    Private Shared Sub Pump(ByVal ms As Integer)
        ' A condition that never comes true makes WaitFor use up its whole ms, so Pump simply lets
        ' the form run for that time.
        WaitFor(Function() False, ms)
    End Sub

    ''' <summary>A WAV file: 8 kHz, 8 bits, mono, of silence.</summary>
    Private Function Wav(ByVal name As String, ByVal seconds As Integer) As AVPLPlaylistEntry
        Dim p As String = Path.Combine(_folder, name & ".wav")
        ' The upper bound is 8000 * seconds - 1, so the array holds 8000 * seconds zero bytes: at
        ' 8000 one-byte mono samples a second that is exactly `seconds` long, e.g. 3 gives 24000
        ' bytes.
        Dim data(8000 * seconds - 1) As Byte
        Using w As New BinaryWriter(System.IO.File.Create(p))
            ' ToCharArray makes BinaryWriter write the four characters as plain bytes;
            ' Write(String) would put a length prefix in front of them.
            w.Write("RIFF".ToCharArray)
            ' The RIFF size counts everything after its own 8 bytes: 36 header bytes plus the
            ' data, e.g. 24036 for 3 seconds. BinaryWriter writes Integer as 4 and Short as 2
            ' little-endian bytes, as the WAV layout needs.
            w.Write(36 + data.Length)
            w.Write("WAVEfmt ".ToCharArray)
            ' A fmt chunk of 16 bytes, then format 1 (PCM) and 1 channel.
            w.Write(16)
            w.Write(CShort(1))
            w.Write(CShort(1))
            ' Sample rate 8000 and byte rate 8000, the rate times 1 channel times 1 byte.
            w.Write(8000)
            w.Write(8000)
            ' Block align of 1 byte and 8 bits a sample.
            w.Write(CShort(1))
            w.Write(CShort(8))
            w.Write("data".ToCharArray)
            w.Write(data.Length)
            w.Write(data)
        End Using
        ' Entry also appends to the music list, so making a file queues it, and the order of calls
        ' is the order of the list.
        Return Entry(p, name)
    End Function

    ''' <summary>An MP3 file: MPEG-1 Layer III frames of 128 kbit/s at 44.1 kHz (417 bytes each).</summary>
    Private Function Mp3(ByVal name As String, ByVal frames As Integer) As AVPLPlaylistEntry
        Dim p As String = Path.Combine(_folder, name & ".mp3")
        ' An upper bound of 416 gives the 417 bytes of a frame; only the first four bytes are set
        ' and the rest stay zero.
        Dim frame(416) As Byte
        frame(0) = &HFF : frame(1) = &HFB : frame(2) = &H90 : frame(3) = &H64
        Using fs As FileStream = System.IO.File.Create(p)
            ' NextTrackPlaysAtTheEndOfATrack asks for 115 frames: 115 * 417 = 47955 bytes, which
            ' at 128 kbit/s (16000 bytes a second) is just under 3 seconds, the TrackLength that
            ' test expects.
            For i As Integer = 1 To frames
                fs.Write(frame, 0, frame.Length)
            Next
        End Using
        Return Entry(p, name)
    End Function

    Private Function Entry(ByVal filePath As String, ByVal title As String) As AVPLPlaylistEntry
        ' The same object is returned as is added, so tests can compare entries by reference with
        ' Assert.Same and Is.
        Dim e As New AVPLPlaylistEntry With {.Type = AVPLPlaylistEntry.EntryType.File, .FilePath = filePath, .Title = title}
        Music.Entries.Add(e)
        Return e
    End Function

    ''' <summary>A tap on an entry of the music list.</summary>
    Private Sub Tap(ByVal entry As AVPLPlaylistEntry)
        ' The form's own item-click handler is invoked with the form as sender, so a tap goes down
        ' the same path as one on the screen.
        _form.GetType.GetMethod("PrettyListMiddle_ItemClicked", Flags).Invoke(_form, New Object() {_form, entry, False})
    End Sub

    Private Sub Press(ByVal func As Functions)
        ' The overload is picked by its parameter types, so only the one taking a Functions value
        ' matches.
        _form.GetType.GetMethod("ProcessButtonPress", Flags, Nothing, New Type() {GetType(Functions)}, Nothing).Invoke(_form, New Object() {func})
    End Sub

    Private Sub ButtonDown(ByVal func As Functions)
        _form.GetType.GetMethod("ProcessButtonDown", Flags, Nothing, New Type() {GetType(Functions)}, Nothing).Invoke(_form, New Object() {func})
    End Sub

    Private Sub ButtonUp(ByVal func As Functions)
        _form.GetType.GetMethod("ProcessButtonUp", Flags, Nothing, New Type() {GetType(Functions)}, Nothing).Invoke(_form, New Object() {func})
    End Sub

    ''' <summary>The messages the engine stand-in was sent, "WM_CONTROL code lParam", in order.</summary>
    Private Shared Function EngineMessages() As String()
        ' The log is opened with FileShare.ReadWrite Or FileShare.Delete so it can be read while
        ' the engine process still has it open for writing.
        Using r As New StreamReader(New FileStream(Path.Combine(Settings.ApplicationPath, "APEngine.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
            ' Lines are split on line feeds with empty lines dropped, then the first two
            ' space-separated fields of each are removed, e.g. "x y WM_CONTROL 3 0" becomes
            ' "WM_CONTROL 3 0".
            Return r.ReadToEnd.Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) String.Join(" ", l.Split(" "c).Skip(2))).ToArray
        End Using
    End Function

    Private Function Playing() As Boolean
        Return Status = AudioEngine.MAP_STATUS.PLAY
    End Function
#End Region

    <Fact>
    Public Sub TrackOpensWithItsRealDuration()
        Tap(Wav("three seconds", 3))
        ' The slider maximum and the label must both report 3, so the length has come from the
        ' file.
        Assert.True(WaitFor(Function() ControlButton.TrackSliderMax = 3 AndAlso _label.TrackLength = 3))
    End Sub

    <Fact>
    Public Sub KilledEngineIsStartedAgainWithTheTrackReopenedAndStopped()
        ' Thirty seconds gives the track time to run past its first second before the engine is
        ' killed.
        Dim song As AVPLPlaylistEntry = Wav("song", 30)
        Tap(song)
        Assert.True(WaitFor(Function() Playing() AndAlso _label.TrackTime >= 1))
        ' The engine's process is taken from the AudioEngine so it can be killed behind its back,
        ' and so the wait below can tell a restarted process from this one by reference.
        Dim engine As Process = CType(Member(_engine, "_process"), Process)
        engine.Kill()
        ' A new engine is told to open the track again, and nothing more: the player stops on it.
        Assert.True(WaitFor(Function() Member(_engine, "_process") IsNot Nothing AndAlso Member(_engine, "_process") IsNot engine AndAlso
                                EngineMessages.Contains("WM_CONTROL 3 0") AndAlso Not EngineMessages.Contains("WM_CONTROL 0 0")))
        ' The status must be STOP and the label's text "Stopped" together.
        Assert.True(WaitFor(Function() Status = AudioEngine.MAP_STATUS.STOP AndAlso _label.StatusMessage = "Stopped"))
        ' A second's pause lets any late message reach the log before the complete list is
        ' checked.
        Pump(1000)
        ' Code 15 messages are left out; of all the others, exactly one, "WM_CONTROL 3 0", may
        ' have been sent.
        Assert.Equal(New String() {"WM_CONTROL 3 0"}, EngineMessages.Where(Function(m) m.StartsWith("WM_CONTROL ") AndAlso Not m.StartsWith("WM_CONTROL 15 ")).ToArray)
        ' After the restart the current item is still the same entry object.
        Assert.Same(song, AVPLPlaylistEntry.CurrentPlayingItem)
        Press(Functions.Play)
        ' Play after the restart must give the full 30-second length and a running time.
        Assert.True(WaitFor(Function() Playing() AndAlso _label.TrackLength = 30 AndAlso _label.TrackTime >= 1))
    End Sub

    <Fact>
    Public Sub TrackPlaysPausesResumesAndStops()
        Dim song As AVPLPlaylistEntry = Wav("song", 30)
        ' The file is put into the database first, so the pause has a row to record its position
        ' against, read back below by file path.
        Using db As New DalraLinDB
            Library.Monitor.UpdateAudioFileInDatabase(song.FilePath, Settings.GetAudioExtensionMapForFile(song.FilePath), db)
        End Using
        Tap(song)
        Assert.True(WaitFor(Function() Playing() AndAlso _label.TrackTime >= 1))
        Press(Functions.Pause)
        Assert.True(WaitFor(Function() Status = AudioEngine.MAP_STATUS.PAUSE AndAlso _label.StatusMessage = "Paused"))
        ' Where it was paused is kept for the next play.
        Using db As New DalraLinDB
            Assert.True(db.GetLastPlayPosition(song.FilePath) >= 1)
        End Using
        ' After 300 ms for the label to settle, the time shown must not change over the next 1.5
        ' seconds.
        Pump(300)
        Dim pausedAt As Integer = _label.TrackTime
        Pump(1500)
        Assert.Equal(pausedAt, _label.TrackTime)
        Press(Functions.Play)
        ' The time must get past where it was paused.
        Assert.True(WaitFor(Function() Playing() AndAlso _label.TrackTime > pausedAt))
        Press(Functions.Stop)
        ' Stop also sets the time shown back to 0.
        Assert.True(WaitFor(Function() Status = AudioEngine.MAP_STATUS.STOP AndAlso _label.StatusMessage = "Stopped" AndAlso _label.TrackTime = 0))
    End Sub

    <Fact>
    Public Sub NextTrackPlaysAtTheEndOfATrack()
        Dim first As AVPLPlaylistEntry = Wav("first", 2)
        ' Only the first is tapped, so the second can only start by the player moving on by
        ' itself.
        Dim second As AVPLPlaylistEntry = Mp3("second", 115)
        Tap(first)
        ' TrackLength 3 tells the MP3 apart from the 2-second WAV.
        Assert.True(WaitFor(Function() AVPLPlaylistEntry.CurrentPlayingItem Is second AndAlso Playing() AndAlso _label.TrackLength = 3))
        ' Repeat is off: the last track ends the list.
        Assert.True(WaitFor(Function() Status = AudioEngine.MAP_STATUS.STOP))
        Assert.Same(second, AVPLPlaylistEntry.CurrentPlayingItem)
    End Sub

    <Fact>
    Public Sub SliderSeeksWithinTheTrack()
        Tap(Wav("song", 30))
        Assert.True(WaitFor(Function() Playing() AndAlso ControlButton.TrackSliderMax = 30))
        ' The slider is set directly, then SeekSet goes down and up as on a finger's release; the
        ' seek goes to 10.
        ControlButton.TrackSliderPosition = 10
        ButtonDown(Functions.SeekSet)
        ButtonUp(Functions.SeekSet)
        Assert.True(WaitFor(Function() _label.TrackTime >= 10 AndAlso _label.TrackTime <= 15))
        ' Past the end: the seek is held the preview window (500 ms) and a second short of it.
        ControlButton.TrackSliderPosition = 100
        ButtonDown(Functions.SeekSet)
        ButtonUp(Functions.SeekSet)
        Assert.True(WaitFor(Function() _label.TrackTime >= 28))
        ' Only seek messages (code 13) are compared: exactly two, their lParam being the seconds,
        ' 10 and then 28.
        Assert.Equal(New String() {"WM_CONTROL 13 10", "WM_CONTROL 13 28"}, EngineMessages.Where(Function(m) m.StartsWith("WM_CONTROL 13 ")).ToArray)
    End Sub

    <Fact>
    Public Sub MuteAndTheVolumeFormsLevelReachTheEngine()
        ' A short press toggles mute, which must then be on.
        Press(Functions.MuteToggle)
        Assert.True(ControlButton.Mute)
        ' A long press opens the Volume form; a touch halfway up its bar sets 50 percent.
        Dim touched As Boolean = False
        ' The Volume form is answered from a timer tick, since the press that opens it comes
        ' afterwards; the timer polls every 50 ms.
        Dim tmr As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 ' Only a visible Volume form counts, so one created but not yet
                                 ' shown is left for a later tick.
                                 Dim frm As Volume = Application.OpenForms.OfType(Of Volume)().FirstOrDefault(Function(f) f.Visible)
                                 If frm IsNot Nothing Then
                                     ' The timer is stopped first, so the touch is made once.
                                     tmr.Stop()
                                     ' The middle of the client area is the halfway point of the
                                     ' bar, which gives 50 percent.
                                     Dim touch As New MouseEventArgs(MouseButtons.Left, 1, frm.ClientSize.Width \ 2, frm.ClientSize.Height \ 2, 0)
                                     ' The protected handlers are invoked by reflection, down and
                                     ' then up at one point, as a touch.
                                     frm.GetType.GetMethod("OnMouseDown", Flags).Invoke(frm, New Object() {touch})
                                     frm.GetType.GetMethod("OnMouseUp", Flags).Invoke(frm, New Object() {touch})
                                     touched = True
                                     CType(Member(frm, "MenuItemClose"), MenuItem).PerformClick()
                                 End If
                             End Sub
        tmr.Start()
        ' The finger is let go over the Volume form, which has taken the touch from the button.
        ButtonDown(Functions.MuteToggle)
        Assert.True(WaitFor(Function() touched))
        tmr.Dispose()
        ' Setting a level also turned mute off.
        Assert.Equal(CByte(50), ControlButton.VolumePercent)
        Assert.False(ControlButton.Mute)
        Dim volume As String() = EngineMessages.Where(Function(m) m.StartsWith("WM_CONTROL 15 ")).ToArray
        ' Only the last two code-15 messages are compared: Skip(Length - 2) keeps, of five, the
        ' fourth and fifth.
        Assert.Equal(New String() {"WM_CONTROL 15 0", "WM_CONTROL 15 128"}, volume.Skip(volume.Length - 2).ToArray)
    End Sub

    <Fact>
    Public Sub UnreadableFileGivesTheFileErrorAndThePlayerGoesOn()
        Dim broken As String = Path.Combine(_folder, "broken.mp3")
        ' Text under an .mp3 name, so the file is opened as an MP3 and fails.
        System.IO.File.WriteAllText(broken, "This is no sound file.")
        Tap(Entry(broken, "broken"))
        ' Compared against the language string, not a literal, so it holds whichever language is
        ' loaded.
        Assert.True(WaitFor(Function() _label.OverlayText = Language.GetLanguageString("UnableToOpenFile")))
        Assert.Equal(AudioEngine.MAP_STATUS.STOP, Status)
        ' A good file tapped afterwards must play, so the error left the player usable.
        Tap(Wav("good", 5))
        Assert.True(WaitFor(Function() Playing() AndAlso _label.TrackLength = 5))
    End Sub

End Class
