' Describes one playback control button: the skin bitmaps it shows, the playback function it
' stands for, its pressed and active state, and slider handling for the track slider. The
' constructor stores the function and parameter and calls InitButton, which loads one-element
' bitmap arrays for ordinary functions, three images for the combined play/pause/stop button and
' three slider images. PlayStateCallback is then called with the player state to update IsActive
' and, for the combined button, which image is shown, and FunctionIndexCurrent reports the
' function that image stands for. Mouse handling runs ButtonDown, any ButtonDrag calls, then
' ButtonUp; volume, mute and track slider values are shared by every instance.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports MPFE.MobilePrettyGui

Public Class PlaybackControlStripButton
    ''' <summary>
    ''' The font, brush and player values below are Shared, so every button reads and writes the
    ''' same copy; a slider drag on one button changes TrackSliderPosition for all of them.
    ''' </summary>
    Private Shared _oFnt As Font = New Font("Tahoma", 7.0F, FontStyle.Regular)
    Private Shared _oBrush As SolidBrush = New SolidBrush(Drawing.Color.Yellow)
    Private Shared _volumePercent As Byte = 100
    Private Shared _isMuted As Boolean = False
    Private Shared _trackSliderMax As Integer = 0
    Private Shared _trackSliderPosition As Integer = 0

    Public Shared Property OverlayTextColor() As Color
        Get
            Return _oBrush.Color
        End Get
        Set(ByVal value As Color)
            ' Changing the shared brush's color changes the overlay color for all buttons at once.
            _oBrush.Color = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given with no range check; the Byte type alone limits it to 0 to 255.
    ''' </summary>
    Public Shared Property VolumePercent() As Byte
        Get
            Return _volumePercent
        End Get
        Set(ByVal value As Byte)
            _volumePercent = value
        End Set
    End Property

    Public Shared Property Mute() As Boolean
        Get
            Return _isMuted
        End Get
        Set(ByVal value As Boolean)
            _isMuted = value
        End Set
    End Property

    Public Shared Property TrackSliderMax() As Integer
        Get
            Return _trackSliderMax
        End Get
        Set(ByVal value As Integer)
            _trackSliderMax = value
        End Set
    End Property

    ''' <summary>
    ''' ButtonDrag writes the backing field directly, scaled into the range 0 to TrackSliderMax.
    ''' </summary>
    Public Shared Property TrackSliderPosition() As Integer
        Get
            Return _trackSliderPosition
        End Get
        Set(ByVal value As Integer)
            _trackSliderPosition = value
        End Set
    End Property

    ' In the normal bitmap, the down bitmap, and the inactive bitmap arrays each element can contain a special bitmap to display something different for that button
    Private _normalBitmap As Bitmap() = Nothing
    Private _downBitmap As Bitmap() = Nothing
    Private _inactiveBitmap As Bitmap() = Nothing
    ''' <summary>
    ''' Selects the element of the bitmap arrays for the current state; after InitButton only
    ''' PlayStateCallback changes it, and only for the combined button, to 0, 1 or 2.
    ''' </summary>
    Private _bitmapIndex As Integer = 0
    Private _bitmapOrigRect As Rectangle = Rectangle.Empty
    Private _bitmapScaleRect As Rectangle = Rectangle.Empty
    ' Holds the function index to be used for the callback event
    Private _functionIndex As PlaybackControlFunctions.ControlFunctions
    Private _functionParameter As Integer = 0
    Private _type As ButtonType = ButtonType.Normal

    Public Enum ButtonType As Integer
        Normal = 0
        Toggle = 1
        Slider = 2
    End Enum

    Private _dpiFactor As Single = 1.0F
    Private _isDown As Boolean = False
    Private _isActive As Boolean = False
    ''' <summary>
    ''' ButtonDrag does nothing until both rectangles are non-empty; it reserves half the hit
    ''' rectangle's width at each end of the button rectangle.
    ''' </summary>
    Private _buttonRectangle As Rectangle = Rectangle.Empty
    Private _hitRectangle As Rectangle = Rectangle.Empty

    Public Sub New(ByVal newDpiFactor As Single, ByVal newFunctionIndex As Integer, ByVal newFunctionParameter As Integer)
        ' The Integer argument is converted to the enum as is, so any value is accepted and
        ' InitButton leaves the bitmap slots empty for values it does not list.
        _functionIndex = newFunctionIndex
        _functionParameter = newFunctionParameter
        _dpiFactor = newDpiFactor
        InitButton()
    End Sub

    Public ReadOnly Property Type() As ButtonType
        Get
            Return _type
        End Get
    End Property

    Public Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            _isActive = value
        End Set
    End Property

    Public ReadOnly Property IsDown() As Boolean
        Get
            Return _isDown
        End Get
    End Property

    Public ReadOnly Property HitRectangle() As Rectangle
        Get
            Return _hitRectangle
        End Get
    End Property

    Public ReadOnly Property FunctionIndex() As Integer
        Get
            Return _functionIndex
        End Get
    End Property

    Public ReadOnly Property FunctionIndexCurrent() As Integer
        Get
            ' For the combined button the shown image decides the function: image 0 means Play, 1
            ' means Pause and anything else the stop function, matching the order InitButton loads
            ' the images in; every other button returns its fixed function.
            Select Case _functionIndex
                Case PlaybackControlFunctions.ControlFunctions.__MULTI_START
                    Select Case _bitmapIndex
                        Case 0
                            Return PlaybackControlFunctions.ControlFunctions.Play
                        Case 1
                            Return PlaybackControlFunctions.ControlFunctions.Pause
                        Case Else
                            Return PlaybackControlFunctions.ControlFunctions.__PLAYBACK_START
                    End Select
                Case Else
                    Return FunctionIndex
            End Select
        End Get
    End Property

    Public ReadOnly Property FunctionParameter() As Integer
        Get
            Return _functionParameter
        End Get
    End Property

    Public Sub ButtonDown(ByVal mouseX As Integer)
        _isDown = True
    End Sub

    Public Sub ButtonUp(ByVal mouseX As Integer)
        ' A slider takes one last position from the release point, so a tap without any drag still
        ' moves the track position.
        If _functionIndex = PlaybackControlFunctions.ControlFunctions.__SLIDERS_START Then
            ButtonDrag(mouseX)
        End If

        _isDown = False
    End Sub

    Public Sub ButtonDrag(ByVal mouseX As Integer)
        If _functionIndex = PlaybackControlFunctions.ControlFunctions.__SLIDERS_START AndAlso _hitRectangle <> Rectangle.Empty AndAlso _buttonRectangle <> Rectangle.Empty Then
            Dim xOffset As Integer = (mouseX - _buttonRectangle.X)
            Dim range As Integer = (_buttonRectangle.Width - _hitRectangle.Width)
            Dim xhit As Integer = (_hitRectangle.Width >> 1) ' Divide by 2
            Dim currentPos As Integer

            ' Clamping keeps the drag point between xhit and range + xhit so the hit area never
            ' leaves the button; currentPos then runs from 0 to range.
            If xOffset < xhit Then
                xOffset = xhit
            End If

            If xOffset > range + xhit Then
                xOffset = range + xhit
            End If

            currentPos = (xOffset - xhit)
            ' The / divides as floating point and the result is rounded on assignment: with a 200
            ' wide button, a 20 wide hit area and TrackSliderMax 1000, range is 180 and xhit 10,
            ' so a mouse 100 pixels in gives currentPos 90 and a position of 500. Range must be
            ' positive, which needs the hit area narrower than the button.
            _trackSliderPosition = currentPos / range * _trackSliderMax
        End If
    End Sub

    Public Sub ButtonClear()
        _isDown = False
    End Sub

    Public Sub PlayStateCallback(ByVal isReady As Boolean, ByVal fileIsLoaded As Boolean, ByVal isWait As Boolean, ByVal isPlaying As Boolean, ByVal isPaused As Boolean, ByVal isStream As Boolean, ByVal playlistCount As Integer)
        ' IsActive is recomputed by PlaybackControlFunctions from the full player state on every
        ' call, for every kind of button.
        IsActive = PlaybackControlFunctions.GetControlFunctionIsActive(_functionIndex, _functionParameter, isReady, fileIsLoaded, isWait, isPlaying, isPaused, isStream, playlistCount)

        Select Case _functionIndex
            Case PlaybackControlFunctions.ControlFunctions.__MULTI_START
                ' Only the combined button switches images; if the function reported is none of
                ' the three listed, _bitmapIndex keeps its previous value.
                Select Case PlaybackControlFunctions.GetControlFunctionFromMultiFunction(_functionIndex, isReady, isWait, isPlaying, isPaused, isStream, False)
                    Case PlaybackControlFunctions.ControlFunctions.Play
                        _bitmapIndex = 0
                    Case PlaybackControlFunctions.ControlFunctions.Pause
                        _bitmapIndex = 1
                    Case PlaybackControlFunctions.ControlFunctions.__PLAYBACK_START
                        _bitmapIndex = 2
                End Select
        End Select
    End Sub

    Private Sub ClearBitmap(ByVal bmps As Bitmap())
        Dim i As Integer

        ' Each bitmap is disposed and its slot set to Nothing, so a second pass over the same
        ' array skips it instead of disposing it twice.
        For i = 0 To bmps.Length - 1
            If bmps(i) IsNot Nothing Then
                bmps(i).Dispose()
                bmps(i) = Nothing
            End If
        Next
    End Sub

    Private Sub ClearBitmaps()
        If _normalBitmap IsNot Nothing Then
            ClearBitmap(_normalBitmap)
        End If

        If _downBitmap IsNot Nothing Then
            ClearBitmap(_downBitmap)
        End If

        If _inactiveBitmap IsNot Nothing Then
            ClearBitmap(_inactiveBitmap)
        End If

        ' The arrays are dropped after disposal, so after ClearBitmaps or Clear the button holds
        ' no images until InitButton allocates new arrays.
        _normalBitmap = Nothing
        _downBitmap = Nothing
        _inactiveBitmap = Nothing
        _bitmapOrigRect = Rectangle.Empty
        _bitmapScaleRect = Rectangle.Empty
    End Sub

    Public Sub Clear()
        ClearBitmaps()
        ' Resetting the function to NONE and the type to Normal means a cleared slider no longer
        ' reacts to ButtonDrag or ButtonUp; the shared player values are left as they are.
        _functionIndex = PlaybackControlFunctions.ControlFunctions.NONE
        _functionParameter = 0
        _type = ButtonType.Normal
    End Sub

    Private Sub InitButton()
        ' Disposes any images a previous call loaded; on a new button the arrays are still
        ' Nothing, so this only resets the rectangles.
        ClearBitmaps()
        ' New Bitmap(0) {} has an upper bound of 0, so one slot, which ordinary functions fill
        ' below; a function missing from the Select leaves that slot Nothing.
        _normalBitmap = New Bitmap(0) {}
        _downBitmap = New Bitmap(0) {}
        _inactiveBitmap = New Bitmap(0) {}
        _bitmapIndex = 0
        _type = ButtonType.Normal
        _isDown = False
        _isActive = False

        Select Case _functionIndex
            Case PlaybackControlFunctions.ControlFunctions.__PLAYBACK_START
                _normalBitmap(0) = Skin.SkinBitmapButton_StopNormal
                _downBitmap(0) = Skin.SkinBitmapButton_StopDown
                _inactiveBitmap(0) = Skin.SkinBitmapButton_StopInactive
            Case PlaybackControlFunctions.ControlFunctions.Play
                _normalBitmap(0) = Skin.SkinBitmapButton_PlayNormal
                _downBitmap(0) = Skin.SkinBitmapButton_PlayDown
                _inactiveBitmap(0) = Skin.SkinBitmapButton_PlayInactive
            Case PlaybackControlFunctions.ControlFunctions.Pause
                _normalBitmap(0) = Skin.SkinBitmapButton_PauseNormal
                _downBitmap(0) = Skin.SkinBitmapButton_PauseDown
                _inactiveBitmap(0) = Skin.SkinBitmapButton_PauseInactive
            Case PlaybackControlFunctions.ControlFunctions.PreviousRewind
                _normalBitmap(0) = Skin.SkinBitmapButton_RewindNormal
                _downBitmap(0) = Skin.SkinBitmapButton_RewindDown
                _inactiveBitmap(0) = Skin.SkinBitmapButton_RewindInactive
            Case PlaybackControlFunctions.ControlFunctions.NextForward
                _normalBitmap(0) = Skin.SkinBitmapButton_ForwardNormal
                _downBitmap(0) = Skin.SkinBitmapButton_ForwardDown
                _inactiveBitmap(0) = Skin.SkinBitmapButton_ForwardInactive
            Case PlaybackControlFunctions.ControlFunctions.SkipAhead
                _normalBitmap(0) = Skin.SkinBitmapButton_SkipAheadNormal
                _downBitmap(0) = Skin.SkinBitmapButton_SkipAheadDown
                _inactiveBitmap(0) = Skin.SkinBitmapButton_SkipAheadInactive
            Case PlaybackControlFunctions.ControlFunctions.SkipBack
                _normalBitmap(0) = Skin.SkinBitmapButton_SkipBackNormal
                _downBitmap(0) = Skin.SkinBitmapButton_SkipBackDown
                _inactiveBitmap(0) = Skin.SkinBitmapButton_SkipBackInactive
            Case PlaybackControlFunctions.ControlFunctions.MemorizeSong
                _normalBitmap(0) = Skin.SkinBitmapButton_MemorizeNormal
                _downBitmap(0) = Skin.SkinBitmapButton_MemorizeDown
                _inactiveBitmap(0) = Skin.SkinBitmapButton_MemorizeInactive
            Case PlaybackControlFunctions.ControlFunctions.JumpToEntry
                _normalBitmap(0) = Skin.SkinBitmapButton_JumpToEntryNormal
                _downBitmap(0) = Skin.SkinBitmapButton_JumpToEntryDown
                _inactiveBitmap(0) = Skin.SkinBitmapButton_JumpToEntryInactive
            Case PlaybackControlFunctions.ControlFunctions.VolToggle
                _normalBitmap(0) = Skin.SkinBitmapButton_VolumeToggleNormal
                _downBitmap(0) = Skin.SkinBitmapButton_VolumeToggleDown
                _inactiveBitmap(0) = Skin.SkinBitmapButton_VolumeToggleInactive
            Case PlaybackControlFunctions.ControlFunctions.ScenePrevious
                _normalBitmap(0) = Skin.SkinBitmapButton_PreviousSceneNormal
                _downBitmap(0) = Skin.SkinBitmapButton_PreviousSceneDown
                _inactiveBitmap(0) = Skin.SkinBitmapButton_PreviousSceneInactive
            Case PlaybackControlFunctions.ControlFunctions.SceneNext
                _normalBitmap(0) = Skin.SkinBitmapButton_NextSceneNormal
                _downBitmap(0) = Skin.SkinBitmapButton_NextSceneDown
                _inactiveBitmap(0) = Skin.SkinBitmapButton_NextSceneInactive
            Case PlaybackControlFunctions.ControlFunctions.OpenAudioFile
                _normalBitmap(0) = Skin.SkinBitmapButton_OpenAudioNormal
                _downBitmap(0) = Skin.SkinBitmapButton_OpenAudioDown
                _inactiveBitmap(0) = Skin.SkinBitmapButton_OpenAudioInactive
            Case PlaybackControlFunctions.ControlFunctions.OpenPlaylistFile
                _normalBitmap(0) = Skin.SkinBitmapButton_OpenPlaylistNormal
                _downBitmap(0) = Skin.SkinBitmapButton_OpenPlaylistDown
                _inactiveBitmap(0) = Skin.SkinBitmapButton_OpenPlaylistInactive
            Case PlaybackControlFunctions.ControlFunctions.OpenURL
                _normalBitmap(0) = Skin.SkinBitmapButton_OpenURLNormal
                _downBitmap(0) = Skin.SkinBitmapButton_OpenURLDown
                _inactiveBitmap(0) = Skin.SkinBitmapButton_OpenURLInactive
            Case PlaybackControlFunctions.ControlFunctions.__MULTI_START
                ' Three slots in the order Play, Pause, Stop, matching the _bitmapIndex values 0,
                ' 1 and 2 set in PlayStateCallback and read by FunctionIndexCurrent.
                _normalBitmap = New Bitmap(2) {}
                _downBitmap = New Bitmap(2) {}
                _inactiveBitmap = New Bitmap(2) {}
                _normalBitmap(0) = Skin.SkinBitmapButton_PlayNormal
                _downBitmap(0) = Skin.SkinBitmapButton_PlayDown
                _inactiveBitmap(0) = Skin.SkinBitmapButton_PlayInactive
                _normalBitmap(1) = Skin.SkinBitmapButton_PauseNormal
                _downBitmap(1) = Skin.SkinBitmapButton_PauseDown
                _inactiveBitmap(1) = Skin.SkinBitmapButton_PauseInactive
                _normalBitmap(2) = Skin.SkinBitmapButton_StopNormal
                _downBitmap(2) = Skin.SkinBitmapButton_StopDown
                _inactiveBitmap(2) = Skin.SkinBitmapButton_StopInactive
            Case PlaybackControlFunctions.ControlFunctions.__SLIDERS_START
                _type = ButtonType.Slider
                ' A slider replaces only the normal array, with empty, full and thumb images; its
                ' down and inactive arrays keep their single Nothing slot.
                _normalBitmap = New Bitmap(2) {}
                _normalBitmap(0) = Skin.SkinBitmapButton_TrackSlider_Empty
                _normalBitmap(1) = Skin.SkinBitmapButton_TrackSlider_Full
                _normalBitmap(2) = Skin.SkinBitmapButton_TrackSlider_Thumb
        End Select
    End Sub

End Class
