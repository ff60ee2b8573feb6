''' <summary>All functions and related methods for new-style playback controls.</summary>
Public Class PlaybackControlFunctions

	''' <summary>
	''' The double-underscore members mark range bounds. Each start marker shares its value with the
	''' first real member: __PLAYBACK_START is Stop, __GENERAL_START is ListUp, __MULTI_START is
	''' StopPlayPause and __SLIDERS_START is TrackPositionSlider. A Case on a marker therefore
	''' matches that member.
	''' </summary>
	Enum ControlFunctions
		NONE = 0

		__PLAYBACK_START = 1
		[Stop] = 1
		Play
		Pause
		''' <summary>
		''' Play is 2 and Pause is 3, so the explicit 5 leaves 4 without a name.
		''' </summary>
		PreviousRewind = 5
		NextForward
		SkipBack
		SkipAhead
		MemorizeSong
		OpenAudioFile
		OpenPlaylistFile
		JumpToEntry
		OpenURL
		VolUp
		VolDown
		VolToggle
		MuteToggle
		MonoStereoToggle
		ShuffleToggle
		ShufflePodcastToggle
		RepeatToggle
		RepeatPodcastToggle
		PreviousTabStop
		NextTabStop
		AddBookmark
		GotoBookmark
		PreviousBookmark
		NextBookmark
		Close
		__PLAYBACK_END = 200

		__GENERAL_START = 201
		ListUp = 201
		ListDown
		ListSelect
		ListContext
		MenuTabPrevious
		MenuTabNext
		ScenePrevious
		SceneNext
		__GENERAL_END = 400

		__MULTI_START = 401
		StopPlayPause = 401
		SelectStopPlayPause
		__MULTI_END = 600

		__SLIDERS_START = 601
		TrackPositionSlider = 601
		TrackScrubSlider
		__SLIDERS_END = 800
	End Enum

	Public Shared Function GetControlFunctionIsActive(ByVal func As ControlFunctions, ByVal isReady As Boolean, ByVal fileIsLoaded As Boolean, ByVal isWait As Boolean, ByVal isPlaying As Boolean, ByVal isPaused As Boolean, ByVal isStream As Boolean, ByVal playlistCount As Integer) As Boolean
		' This overload passes param 0, so JumpToEntry is always reported inactive through it.
		Return GetControlFunctionIsActive(func, 0, isReady, fileIsLoaded, isWait, isPlaying, isPaused, isStream, playlistCount)
	End Function

	Public Shared Function GetControlFunctionIsActive(ByVal func As ControlFunctions, ByVal param As Integer, ByVal isReady As Boolean, ByVal fileIsLoaded As Boolean, ByVal isWait As Boolean, ByVal isPlaying As Boolean, ByVal isPaused As Boolean, ByVal isStream As Boolean, ByVal playlistCount As Integer) As Boolean

		Select Case func
			Case ControlFunctions.NextForward, ControlFunctions.PreviousRewind
				Return isReady
			Case ControlFunctions.MemorizeSong
				Return isReady And isStream
			Case ControlFunctions.SkipAhead, ControlFunctions.SkipBack, _
			 ControlFunctions.__SLIDERS_START, ControlFunctions.TrackScrubSlider
				Return Not isWait And isReady And Not isStream And (isPlaying Or isPaused)
			Case ControlFunctions.JumpToEntry
				' Active only for 1 through playlistCount. With 3 entries, param 3 is true and
				' param 0 or 4 is false.
				Return Not (param <= 0 OrElse param > playlistCount)
			Case ControlFunctions.Play
				Return isReady And fileIsLoaded And Not isWait And Not isPlaying
			Case ControlFunctions.Pause
				Return isReady And Not isStream And fileIsLoaded And Not isWait And isPlaying
			' Here __PLAYBACK_START stands for Stop.
			Case ControlFunctions.__PLAYBACK_START, ControlFunctions.Close
				Return isReady And fileIsLoaded
			Case ControlFunctions.OpenURL, ControlFunctions.OpenPlaylistFile, ControlFunctions.OpenAudioFile
				Return True
			Case ControlFunctions.VolToggle, ControlFunctions.VolUp, ControlFunctions.VolDown
				Return True
			' The StopPlayPause branches follow GetControlFunctionFromMultiFunction, so each one
			' tests readiness for the function the multi-button would resolve to.
			Case ControlFunctions.__MULTI_START
				If isPlaying Then
					If isPaused Then Return Not isWait And isReady And fileIsLoaded
					If isStream Then Return isReady
					Return Not isWait And isReady 'Pause
				End If
				If isStream Then
					If isWait Then Return isReady
					Return Not isWait And isReady And fileIsLoaded 'Play
				Else
					Return Not isWait And isReady And fileIsLoaded
				End If
		End Select

		' Reached only when no Case matched, so every general function from 201 to 400, including
		' ListUp, is active in any state.
		If (func >= ControlFunctions.__GENERAL_START AndAlso func <= ControlFunctions.__GENERAL_END) Then
			Return True
		End If

		' All remaining functions, such as ShuffleToggle, AddBookmark and SelectStopPlayPause,
		' need the player to be ready and not waiting.
		Return Not isWait And isReady
	End Function

	''' <summary>
	''' Resolves a multi-function to the concrete function to run; other functions pass through
	''' unchanged. For example, StopPlayPause while paused gives Play, and while playing a
	''' non-stream gives Pause.
	''' </summary>
	Public Shared Function GetControlFunctionFromMultiFunction(ByVal func As ControlFunctions, ByVal isReady As Boolean, ByVal isWait As Boolean, ByVal isPlaying As Boolean, ByVal isPaused As Boolean, ByVal isStream As Boolean, ByVal isListVisible As Boolean) As ControlFunctions
		Select Case func
			Case ControlFunctions.__MULTI_START
				If isPlaying Then
					If isPaused Then Return ControlFunctions.Play
					' A playing stream is stopped (Stop shares this value) instead of paused.
					If isStream Then Return ControlFunctions.__PLAYBACK_START
					Return ControlFunctions.Pause
				Else
					If isStream Then
						' A stream that is not playing but is waiting also resolves to Stop.
						If isWait Then Return ControlFunctions.__PLAYBACK_START
					End If
					Return ControlFunctions.Play
				End If
			Case ControlFunctions.SelectStopPlayPause
				If isListVisible Then Return ControlFunctions.ListSelect
				' With no list visible, SelectStopPlayPause behaves exactly like StopPlayPause.
				Return GetControlFunctionFromMultiFunction(ControlFunctions.__MULTI_START, isReady, isWait, isPlaying, isPaused, isStream, isListVisible)
			Case Else
				Return func
		End Select
	End Function

	Public Shared Function IsControlFunctionAButton(ByVal func As ControlFunctions) As Boolean
		Select Case func
			' Here __GENERAL_START is ListUp, so the list navigation functions and
			' SelectStopPlayPause are not treated as buttons.
			Case ControlFunctions.__GENERAL_START, ControlFunctions.ListDown, ControlFunctions.ListSelect, ControlFunctions.ListContext, ControlFunctions.SelectStopPlayPause
				Return False
		End Select

		Return True
	End Function

	Public Shared Function IsControlFunctionKeyRepeat(ByVal func As ControlFunctions) As Boolean
		Select Case func
			' Only ListUp (through __GENERAL_START) and ListDown repeat while held.
			Case ControlFunctions.__GENERAL_START, ControlFunctions.ListDown
				Return True
		End Select

		Return False
	End Function

End Class
