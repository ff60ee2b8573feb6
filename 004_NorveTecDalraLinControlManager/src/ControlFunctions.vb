''' <summary>
''' Gives each playback, list, multi-purpose and slider command an integer code, and answers
''' questions about a code from the player's current state. GetControlFunctionIsActive decides
''' whether a command can run now. GetControlFunctionFromMultiFunction turns a multi-purpose code
''' into the concrete command, and the Is... predicates class codes as buttons, key-repeating or
''' parameter-taking. GetAllValidButtons scans the enum by reflection and filters it through
''' IsControlFunctionAButton, so changing that predicate changes the codes offered. All members are
''' shared, and the only state they keep is that cached list.
''' </summary>
Public Class ControlFunctions

    ''' <summary>
    ''' Each *_START marker shares its value with the first command of its block (Stop, ListUp,
    ''' StopPlayPause, TrackPositionSlider), so a Case on the marker also matches that command.
    ''' The names the program uses follow the members they share a value with.
    ''' </summary>
    Public Enum Functions
        NONE = 0
        __PLAYBACK_START = 1
        [Stop] = 1
        Play = 2
        Pause = 3
        PreviousRewind = 5
        Previous = PreviousRewind
        NextForward = 6
        [Next] = NextForward
        SkipBack = 7
        SkipTickBackward = SkipBack
        SkipAhead = 8
        SkipTickForward = SkipAhead
        MemorizeSong = 9
        AddStationtoFavoritelist = MemorizeSong
        OpenAudioFile = 10
        OpenFileIntoNowPlaying = OpenAudioFile
        OpenPlaylistFile = 11
        OpenPlaylistIntoNowPlaying = OpenPlaylistFile
        JumpToEntry = 12
        LoadTrackFromNowPlayingListByIndex = JumpToEntry
        OpenURL = 13
        OpenURLintoNowPlaying = OpenURL
        VolToggle = 16
        MuteToggle = VolToggle
        Close = 29
        Unload = Close
        __PLAYBACK_END = 200

        __GENERAL_START = 201
        ListUp = 201
        NavigateUp = ListUp
        ListDown = 202
        NavigateDown = ListDown
        ListSelect = 203
        MoveMenuItemUp = ListSelect
        ListContext = 204
        MoveMenuItemDown = ListContext
        ScenePrevious = 207
        PreviousScene = ScenePrevious
        SceneNext = 208
        NextScene = SceneNext
        __GENERAL_END = 400

        __MULTI_START = 401
        ExecuteMultiFunction = __MULTI_START
        StopPlayPause = 401
        SelectStopPlayPause = 402
        __MULTI_END = 600

        __SLIDERS_START = 601
        TrackPositionSlider = 601
        SeekSet = TrackPositionSlider
        __SLIDERS_END = 800
    End Enum

    Public Shared Function GetControlFunctionIsActive(ByVal func As Functions, ByVal isReady As Boolean, ByVal fileIsLoaded As Boolean, ByVal isWait As Boolean, ByVal isPlaying As Boolean, ByVal isPaused As Boolean, ByVal isStream As Boolean, ByVal playlistCount As Integer) As Boolean
        ' Passes 0 as the parameter, so through this overload JumpToEntry always comes out False.
        Return GetControlFunctionIsActive(func, 0, isReady, fileIsLoaded, isWait, isPlaying, isPaused, isStream, playlistCount)
    End Function

    Public Shared Function GetControlFunctionIsActive(ByVal func As Functions, ByVal param As Integer, ByVal isReady As Boolean, ByVal fileIsLoaded As Boolean, ByVal isWait As Boolean, ByVal isPlaying As Boolean, ByVal isPaused As Boolean, ByVal isStream As Boolean, ByVal playlistCount As Integer) As Boolean
        ' Select Case takes the first matching branch, and aliases share values, so
        ' __PLAYBACK_START also handles Stop, __MULTI_START handles StopPlayPause and
        ' __SLIDERS_START handles TrackPositionSlider. Codes with no branch of their own, such as
        ' NONE, SelectStopPlayPause and the end markers, fall to Case Else.
        Select Case func
            Case ControlFunctions.Functions.Close : Return isReady And fileIsLoaded
            Case ControlFunctions.Functions.Pause : Return isReady And Not isStream And fileIsLoaded And Not isWait And isPlaying
            Case ControlFunctions.Functions.PreviousRewind, ControlFunctions.Functions.NextForward : Return isReady
            ' The Integer 1 or 0 converts to True or False. With playlistCount 5, param 3 gives
            ' True, while param 0 or 6 gives False, so the parameter is a 1-based list position.
            Case ControlFunctions.Functions.JumpToEntry : Return If(param > 0 AndAlso param <= playlistCount, 1, 0)
            Case ControlFunctions.Functions.MemorizeSong : Return isReady And isStream
            Case ControlFunctions.Functions.Play : Return isReady And fileIsLoaded And Not isWait And Not isPlaying
            Case ControlFunctions.Functions.SkipAhead, ControlFunctions.Functions.SkipBack, Functions.__SLIDERS_START : Return Not isWait And isReady And Not isStream And (isPlaying Or isPaused)
            Case Functions.__PLAYBACK_START : Return isReady And fileIsLoaded
            ' The branches follow the same state tree as GetControlFunctionFromMultiFunction. Each
            ' answers for the command that call would pick: Play when paused, Stop for a playing
            ' or waiting stream, Pause for other playing media, and Play otherwise.
            Case Functions.__MULTI_START
                If isPlaying Then
                    If isPaused Then Return Not isWait And isReady And fileIsLoaded Else If isStream Then Return isReady Else Return Not isWait And isReady
                Else
                    If isStream AndAlso isWait Then Return isReady Else Return Not isWait And isReady And fileIsLoaded
                End If
            Case ControlFunctions.Functions.OpenAudioFile, ControlFunctions.Functions.OpenPlaylistFile, ControlFunctions.Functions.OpenURL, ControlFunctions.Functions.VolToggle : Return True
            ' Every code from 201 to 400, which includes the list and scene commands, is active in
            ' any state.
            Case ControlFunctions.Functions.__GENERAL_START To ControlFunctions.Functions.__GENERAL_END : Return True
            Case Else : Return Not isWait And isReady
        End Select
    End Function

    ''' <summary>
    ''' Turns a multi-purpose code into the concrete command for the given state and returns every
    ''' other code unchanged.
    ''' </summary>
    Public Shared Function GetControlFunctionFromMultiFunction(ByVal func As Functions, ByVal isReady As Boolean, ByVal isWait As Boolean, ByVal isPlaying As Boolean, ByVal isPaused As Boolean, ByVal isStream As Boolean, ByVal isListVisible As Boolean) As ControlFunctions.Functions
        Select Case func
            Case ControlFunctions.Functions.__MULTI_START
                If isPlaying Then
                    ' Returning __PLAYBACK_START yields Stop, since both are 1. A playing stream
                    ' is stopped rather than paused, and a paused track resumes with Play.
                    If isPaused Then Return ControlFunctions.Functions.Play Else If isStream Then Return ControlFunctions.Functions.__PLAYBACK_START Else Return ControlFunctions.Functions.Pause
                Else
                    If isStream AndAlso isWait Then Return ControlFunctions.Functions.__PLAYBACK_START Else Return ControlFunctions.Functions.Play
                End If
            Case ControlFunctions.Functions.SelectStopPlayPause
                ' With the list shown, this code selects the list entry. Otherwise it resolves as
                ' StopPlayPause does, so an unpaused playing file gives Pause.
                If isListVisible Then Return ControlFunctions.Functions.ListSelect Else Return GetControlFunctionFromMultiFunction(ControlFunctions.Functions.__MULTI_START, isReady, isWait, isPlaying, isPaused, isStream, isListVisible)
            Case Else : Return func
        End Select
    End Function

    Public Shared Function IsControlFunctionAButton(ByVal func As Functions) As Boolean
        Select Case func
            ' ListUp is excluded through the value it shares with __GENERAL_START. NONE and the
            ' start markers, through their aliases, still count as buttons.
            Case ControlFunctions.Functions.__GENERAL_START, ControlFunctions.Functions.ListDown, ControlFunctions.Functions.ListSelect, ControlFunctions.Functions.ListContext, ControlFunctions.Functions.SelectStopPlayPause, ControlFunctions.Functions.__GENERAL_END, ControlFunctions.Functions.__MULTI_END, Functions.__PLAYBACK_END, Functions.__SLIDERS_END : Return False
            Case Else : Return True
        End Select
    End Function

    Public Shared Function GetAllValidButtons() As List(Of Integer)
        ' Static keeps the list across calls, so the reflection scan runs once and every caller
        ' gets the same list instance.
        Static result As List(Of Integer) = Nothing
        If result Is Nothing Then
            result = New List(Of Integer)
            Dim param As New ControlFunctions.Functions
            Dim enumType As Type = param.GetType
            Dim fields() As Reflection.FieldInfo = enumType.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
            Dim val As Integer
            For Each fi As Reflection.FieldInfo In fields
                val = CInt(fi.GetValue(param))
                ' Aliases repeat values, so Contains keeps each code once. Codes such as 2, 207,
                ' 401 and 601 are kept, while 201 to 204, 402 and the end markers are dropped.
                If Not result.Contains(val) AndAlso IsControlFunctionAButton(CType(val, ControlFunctions.Functions)) Then result.Add(val)
            Next
        End If
        Return result
    End Function

    Public Shared Function IsControlFunctionKeyRepeat(ByVal func As Functions) As Boolean
        Select Case func
            ' Matches ListUp through its shared value 201 with __GENERAL_START, along with
            ' ListDown.
            Case ControlFunctions.Functions.__GENERAL_START, ControlFunctions.Functions.ListDown : Return True
            Case Else : Return False
        End Select
    End Function

    Public Shared Function IsControlFunctionWithParamter(ByVal func As Functions) As Boolean
        Select Case func
            ' SelectFunction uses this answer to enable or disable its parameter input.
            Case ControlFunctions.Functions.SkipAhead, ControlFunctions.Functions.SkipBack, ControlFunctions.Functions.JumpToEntry, ControlFunctions.Functions.VolToggle : Return True
            Case Else : Return False
        End Select
    End Function

End Class
