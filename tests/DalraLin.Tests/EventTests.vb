Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports NorveTec.DalraLin
Imports NorveTec.DalraLin.ControlManager

''' <summary>
''' Event scripts (INI/Events.ini) run by the main form's own EventManager: keys reach the form
''' as messages to its focused control; a phone call is made by writing PhoneState.txt, which the
''' SystemState stand-in reads. The engine is not started: the form's play-state fields are set
''' as the engine's reports would set them, and what the form is asked to run and takes is read
''' from the ExecuteControlFunction event after the form's own handler.
''' </summary>
Public Class EventTests
    Implements IDisposable

    Private ReadOnly _phoneState As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PhoneState.txt")
    Private ReadOnly _eventsText As String = System.IO.File.ReadAllText(Settings.INIEventsPath)
    Private ReadOnly _volume As Byte = ControlButton.VolumePercent
    Private ReadOnly _taken As New List(Of String)
    Private _form As DalraLinMain

    Public Sub New()
        Language.LoadLanguage(Settings.LanguageFolder, Settings.LanguageFolderDefault)
        ErrorLog.LogPath = Path.Combine(Path.GetTempPath(), "dalralin-event-tests.log")
        System.IO.File.Delete(_phoneState)
        _form = New DalraLinMain
        _form.SetAudioEngine(New AudioEngine)
        _form.Show()
        CType(Member(_form, "TimerAfterLoad"), System.Windows.Forms.Timer).Enabled = False
        AddHandler Events.ExecuteControlFunction, AddressOf Taken
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The disposed form's EventManager still watches the phone: nothing it asks for is active.
        SetPlayState(False, AudioEngine.MAP_STATUS.STOP)
        _form.Dispose()
        System.IO.File.Delete(_phoneState)
        System.IO.File.WriteAllText(Settings.INIEventsPath, _eventsText)
        ControlButton.VolumePercent = _volume
    End Sub

#Region "Helpers"

    Private ReadOnly Property Events As EventManager
        Get
            Return CType(Member(_form, "_em"), EventManager)
        End Get
    End Property

    Private Sub Taken(ByVal func As Integer, ByVal arg As Integer, ByVal pressType As EventManager.ButtonActions, ByRef handled As Boolean)
        If handled Then _taken.Add(func & ":" & arg)
    End Sub

    ''' <summary>Writes INI/Events.ini and has the form's EventManager read it again.</summary>
    Private Sub WriteEvents(ByVal ParamArray lines As String())
        System.IO.File.WriteAllLines(Settings.INIEventsPath, lines)
        Events.ReloadEventsINI()
    End Sub

    ''' <summary>What the engine's reports leave in the form: ready with an item loaded, and its status.</summary>
    Private Sub SetPlayState(ByVal ready As Boolean, ByVal status As AudioEngine.MAP_STATUS)
        _form.GetType.GetField("_lastIsReady", Flags).SetValue(_form, ready)
        _form.GetType.GetField("_noItemLoaded", Flags).SetValue(_form, Not ready)
        _form.GetType.GetField("_lastStatus", Flags).SetValue(_form, status)
    End Sub

    ''' <summary>A key pressed and let go, as the message loop hands its focused control the
    ''' messages: each is preprocessed (dialog keys) first, and what that leaves is sent on.</summary>
    Private Sub PressKey(ByVal key As Keys)
        Dim target As Control = If(_form.ActiveControl, CType(_form, Control))
        Dim wndProc As MethodInfo = GetType(Control).GetMethod("WndProc", Flags)
        For Each msg As Integer In {&H100, &H101}
            Dim m As Message = Message.Create(target.Handle, msg, New IntPtr(CInt(key)), IntPtr.Zero)
            If target.PreProcessControlMessage(m) <> PreProcessControlState.MessageProcessed Then wndProc.Invoke(target, New Object() {m})
        Next
    End Sub

    Private Sub MakeCall(ByVal state As String)
        System.IO.File.WriteAllText(_phoneState, state)
    End Sub

#End Region

    <Fact>
    Public Sub KeySectionRunsItsFunctionOnlyWhileItsConditionHolds()
        WriteEvents("[Key_26]", "Action1 = ?PS=PL;#16:10")
        _form.Volume = 50
        PressKey(Keys.Up)
        Assert.Equal(50, CInt(_form.Volume))
        SetPlayState(True, AudioEngine.MAP_STATUS.PLAY)
        PressKey(Keys.Up)
        Assert.Equal(60, CInt(_form.Volume))
    End Sub

    <Fact>
    Public Sub FlagSetByOneActionIsTestedByTheNext()
        WriteEvents("[Key_25]", "Action1 = !FK=1", "[Key_26]", "Action1 = ?FK=1;#16:-10")
        _form.Volume = 50
        PressKey(Keys.Up)
        Assert.Equal(50, CInt(_form.Volume))
        PressKey(Keys.Left)
        PressKey(Keys.Up)
        Assert.Equal(40, CInt(_form.Volume))
    End Sub

    <Fact>
    Public Sub PhoneCallPausesWhatPlaysAndItsEndResumes()
        System.IO.File.Copy(Settings.INIEventsOriginalPath, Settings.INIEventsPath, True)
        Events.ReloadEventsINI()
        SetPlayState(True, AudioEngine.MAP_STATUS.PLAY)
        MakeCall("incoming")
        ' StopPlayPause, which the playing form takes as Pause.
        Assert.True(WaitFor(Function() _taken.Count > 0))
        Assert.Equal({"401:0"}, _taken.ToArray)
        SetPlayState(True, AudioEngine.MAP_STATUS.PAUSE)
        MakeCall("talking")
        MakeCall("")
        Assert.True(WaitFor(Function() _taken.Count > 1))
        Assert.Equal({"401:0", "2:0"}, _taken.ToArray)
    End Sub

    <Fact>
    Public Sub ClosingTheFormRunsOnApplicationExit()
        WriteEvents("[OnApplicationExit]", "Action1 = #16:10")
        _form.Volume = 50
        _form.Close()
        Assert.Equal(60, CInt(ControlButton.VolumePercent))
    End Sub

    <Fact>
    Public Sub ResetOfEventsIniBringsBackTheOriginalAndReadsIt()
        WriteEvents("[Key_26]", "Action1 = #16:-10")
        _form.Volume = 50
        PressKey(Keys.Up)
        Assert.Equal(40, CInt(_form.Volume))
        CType(Member(_form, "_menuItemSettingsResetEventsFile"), MenuItem).PerformClick()
        Assert.Equal(System.IO.File.ReadAllText(Settings.INIEventsOriginalPath), System.IO.File.ReadAllText(Settings.INIEventsPath))
        PressKey(Keys.Up)
        Assert.Equal(50, CInt(_form.Volume))
    End Sub

End Class
