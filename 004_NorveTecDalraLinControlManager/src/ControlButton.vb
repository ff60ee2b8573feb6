' Models one button of a control surface: it holds a function index and parameter, picks the skin
' images for that function, draws itself and reacts to the mouse. SetButton, also run by the
' constructor, stores the function and calls InitButton, which resets the button to inactive and
' loads its normal, down and inactive image arrays. PlayStateCallback then sets IsActive from the
' player state and, for the multi-function button, chooses which of its three images to show.
' DrawButton draws the image that state selects and records the button and hit rectangles that
' ButtonDrag needs, so a slider can only be dragged after it has been drawn once. The font, brush,
' outline pen, volume, mute and track slider values are shared by every button.
Option Strict On
Option Explicit On

Imports System
Imports System.Drawing


Public Class ControlButton
#Region "STATIC"
    ''' <summary>
    ''' Shared by all buttons: every button's name text, overlay text and outline are drawn with
    ''' these.
    ''' </summary>
    Private Shared _oFnt As New Font("Tahoma", 7, FontStyle.Regular)
    Private Shared _oBrush As New SolidBrush(Color.Yellow)
    Private Shared _olPen As New Pen(Color.Red)
    Private Shared _volumePercent As Byte = 100
    Private Shared _isMuted As Boolean = False
    ''' <summary>
    ''' The slider range and position are shared, so every slider shows the same value, and dragging
    ''' any one of them sets it for all.
    ''' </summary>
    Private Shared _trackSliderMax As Integer = 0
    Private Shared _trackSliderPosition As Integer = 0

    Public Shared Property OverlayTextColor() As Color
        Get
            Return _oBrush.Color
        End Get
        Set(ByVal Value As Color)
            ' The color is stored only in the brush, so setting it changes the brush's color and
            ' the getter reads the color back from it.
            _oBrush.Color = Value
        End Set
    End Property
    Public Shared Property OutlineColor() As Color
        Get
            Return _olPen.Color
        End Get
        Set(ByVal Value As Color)
            ' A new pen is created, so a Pen taken earlier from OutlinePen keeps the old color
            ' while later outlines use the new one.
            _olPen = New Pen(Value)
        End Set
    End Property
    Public Shared ReadOnly Property OutlinePen() As Pen
        Get
            Return _olPen
        End Get
    End Property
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
        Set(ByVal Value As Integer)
            _trackSliderMax = Value
        End Set
    End Property
    Public Shared Property TrackSliderPosition() As Integer
        Get
            Return _trackSliderPosition
        End Get
        Set(ByVal Value As Integer)
            _trackSliderPosition = Value
        End Set
    End Property

#End Region

#Region "ATTRIBUTES"
    ' Bitmaps holding button appearance.
    Private _normalBitmap() As Bitmap = Nothing
    Private _downBitmap() As Bitmap = Nothing
    Private _inactiveBitmap() As Bitmap = Nothing
    ''' <summary>
    ''' Slot of the image arrays to draw. Only the multi-function button moves it off 0, to 0 for
    ''' play, 1 for pause or 2 for stop.
    ''' </summary>
    Private _bitmapIndex As Integer = 0

    ''' <summary>
    ''' Cache for DrawButton: the source image size and that size scaled by the last factor,
    ''' recomputed only when either changes.
    ''' </summary>
    Private _bitmapOrigRect As Rectangle = Rectangle.Empty
    Private _bitmapScaleRect As Rectangle = Rectangle.Empty

    ' Function linked with button.
    Private _functionIndex As ControlFunctions.Functions
    Private _functionParameter As Integer = 0

    ''' <summary>
    ''' Starts at 0, so the first draw always computes the scaled size.
    ''' </summary>
    Private _lastDPIFactor As Single = 0

    ' Type of button.
    Private _type As ButtonType = ButtonType.Normal
    ' Button is pressed.
    Private _isDown As Boolean = False

    ' Linked function is active.
    Private _isActive As Boolean = False

    ''' <summary>
    ''' Both stay Empty until the first DrawButton, and ButtonDrag does nothing while either is
    ''' still Empty.
    ''' </summary>
    Private _buttonRectangle As Rectangle = Rectangle.Empty
    Private _hitRectangle As Rectangle = Rectangle.Empty

#End Region

#Region "CONSTRUCTORS"

#End Region

#Region "FUNCTIONS"
    Public Sub New(ByVal newFunctionIndex As Integer, ByVal newFunctionParameter As Integer)
        Me.SetButton(newFunctionIndex, newFunctionParameter)
    End Sub

    Public Sub SetButton(ByVal newFunctionIndex As Integer, ByVal newFunctionParameter As Integer)
        ' The integer is cast to the enum without a range check. A value with no case in
        ' InitButton gets no images and draws as its language text.
        _functionIndex = CType(newFunctionIndex, ControlFunctions.Functions)
        _functionParameter = newFunctionParameter

        ' InitButton also clears the pressed and active flags, so a reassigned button draws
        ' inactive until the next PlayStateCallback.
        InitButton()
    End Sub

    Public ReadOnly Property [Type]() As ButtonType
        Get
            Return _type
        End Get
    End Property

    Public Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal Value As Boolean)
            _isActive = Value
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

    Public ReadOnly Property ButtonRectangle() As Rectangle
        Get
            Return _buttonRectangle
        End Get
    End Property

    Public ReadOnly Property FunctionIndex() As Integer
        Get
            Return CInt(_functionIndex)
        End Get
    End Property

    ''' <summary>
    '''  Returns the current function index, with multifunction
    '''  buttons the returned value depend on which position
    '''  is currently being displayed.
    ''' </summary>
    Public ReadOnly Property FunctionIndexCurrent() As Integer
        Get
            ' The mapping follows the image slots InitButton loads for the multi-function button,
            ' so the reported function matches the drawn image.
            Select Case _functionIndex
                Case ControlFunctions.Functions.__MULTI_START
                    ' Check what function to show on the control.
                    Select Case _bitmapIndex
                        Case 0
                            Return CInt(ControlFunctions.Functions.Play)
                        Case 1
                            Return CInt(ControlFunctions.Functions.Pause)
                        Case Else
                            Return CInt(ControlFunctions.Functions.__PLAYBACK_START)
                    End Select
                Case Else
                    Return FunctionIndex
            End Select
        End Get
    End Property


    Public ReadOnly Property FunctionParameter() As Integer
        Get
            Return Me._functionParameter
        End Get
    End Property

    Public ReadOnly Property FunctionString() As String
        Get
            ' Example: function 5 with parameter 30 gives "5:30". With parameter 0 it gives "5",
            ' unless ControlFunctions says the function takes a parameter, in which case it gives
            ' "5:0"; the Configuration loader reads both forms.
            If (_functionParameter <> 0) OrElse _
                    ControlFunctions.IsControlFunctionWithParamter(_functionIndex) Then
                Return CStr(CInt(_functionIndex)) & ":" & CStr(Me._functionParameter)
            Else
                Return CStr(CInt(_functionIndex))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only marks the button pressed; the position is not used, and a slider's value changes only
    ''' through ButtonDrag.
    ''' </summary>
    Public Sub ButtonDown(ByVal mouseX As Integer)
        _isDown = True
    End Sub


    ''' <summary>
    ''' Mousebutton released.
    ''' </summary>
    ''' <remarks>
    ''' If button is a trackslider the function ButtonDrag() 
    ''' is called and released.
    ''' </remarks>
    Public Sub ButtonUp(ByVal mouseX As Integer)
        If _functionIndex = ControlFunctions.Functions.__SLIDERS_START Then
            ' A last drag at the release point makes the slider value match where the mouse let
            ' go.
            Call ButtonDrag(mouseX)
        End If
        _isDown = False
    End Sub

    ''' <summary>
    ''' Updates the button status while being dragged.
    ''' </summary>
    Public Sub ButtonDrag(ByVal mouseX As Integer)
        If _functionIndex = ControlFunctions.Functions.__SLIDERS_START Then
            If _hitRectangle <> Rectangle.Empty AndAlso _
                    (Not _buttonRectangle = Rectangle.Empty) Then
                ' Worked case: a 200-pixel button with a 20-pixel thumb gives tMaxX 180 and a half
                ' width of 10. A mouse 100 pixels in yields (100 - 10) / 180 = 0.5 of
                ' TrackSliderMax, so 500 for a maximum of 1000.
                Dim tMaxX As Integer = _buttonRectangle.Width - _hitRectangle.Width
                Dim tCurX As Integer = mouseX - _buttonRectangle.X
                Dim tHalfButtonWidth As Integer = _hitRectangle.Width >> 1

                ' The thumb's centre is held between half a thumb from either end, which keeps the
                ' value within 0 to TrackSliderMax.
                If tCurX < tHalfButtonWidth Then
                    tCurX = tHalfButtonWidth
                End If
                If tCurX > (tMaxX + tHalfButtonWidth) Then
                    tCurX = tMaxX + tHalfButtonWidth
                End If

                ' For a slider the hit rectangle is the thumb set in DrawButton, so its width here
                ' is the thumb width.
                _trackSliderPosition = CInt(Math.Round((tCurX - tHalfButtonWidth) / tMaxX * _trackSliderMax))

            End If
        End If
    End Sub

    Public Sub ButtonClear()
        ' Unlike ButtonUp, this never commits a slider position.
        _isDown = False
    End Sub

    ''' <summary>
    ''' Draws the button into rect, which it keeps as its button rectangle. The hit rectangle is
    ''' the whole rect, but for the slider it is the thumb.
    ''' </summary>
    Public Sub DrawButton(ByVal g As Graphics, ByVal rect As Rectangle, ByVal dpiFactor As Single, Optional ByVal drawButtonOutline As Boolean = False)
        _buttonRectangle = rect
        _hitRectangle = rect

        ' The slider's down and inactive slots are empty, so it always draws its normal images.
        Dim bmp As Bitmap
        ' The inactive image takes precedence over the down image, so pressing an inactive button
        ' does not change its look.
        If _type = ButtonType.Slider Then
            bmp = _normalBitmap(2)
        ElseIf Not _isActive Then
            bmp = _inactiveBitmap(_bitmapIndex)
        ElseIf _isDown Then
            bmp = _downBitmap(_bitmapIndex)
        Else
            bmp = _normalBitmap(_bitmapIndex)
        End If

        If Not bmp Is Nothing Then
            ' The scaled size is worked out again only when the image size or the factor changes.
            If _bitmapOrigRect.Size <> bmp.Size OrElse dpiFactor <> _lastDPIFactor Then
                _bitmapOrigRect = New Rectangle(0, 0, bmp.Width, bmp.Height)
                ' Example: a 32-pixel image at factor 1.5 scales to 48 pixels, and inside a
                ' 64-pixel rect it sits 8 pixels in from each side.
                _bitmapScaleRect = New Rectangle(0, 0, CInt(bmp.Width * dpiFactor), CInt(bmp.Height * dpiFactor))
                _lastDPIFactor = dpiFactor
            End If
            ' Centred in rect at its scaled size.
            Dim dest As New Rectangle(rect.X + ((rect.Width - _bitmapScaleRect.Width) >> 1), rect.Y + ((rect.Height - _bitmapScaleRect.Height) >> 1), _bitmapScaleRect.Width, _bitmapScaleRect.Height)

            If _type = ButtonType.Slider Then
                ' The thumb's left edge travels the width less the thumb's own, as in ButtonDrag.
                Dim tPart As Double = 0
                ' With no slider maximum set, the thumb stays at the left end. The ratio is
                ' clamped to 0 to 1, so a position out of range cannot push the thumb outside the
                ' button.
                If _trackSliderMax > 0 Then tPart = Math.Min(Math.Max(_trackSliderPosition / _trackSliderMax, 0), 1)
                ' Example: a 200-pixel rect, a 20-pixel thumb and position 500 of 1000 put the
                ' thumb 90 pixels in. Its centre is then at 100, so the full track covers half the
                ' button and is cut from the left half of its image.
                dest.X = rect.X + CInt((rect.Width - dest.Width) * tPart)
                _hitRectangle = dest

                ' The empty track spans the button. The full track runs to the thumb's centre,
                ' cut from its image in the same proportion.
                Dim tTrackHeight As Integer = CInt(_normalBitmap(0).Height * dpiFactor)
                Dim tTrackY As Integer = rect.Y + ((rect.Height - tTrackHeight) >> 1)
                Dim tFullWidth As Integer = dest.X + (dest.Width >> 1) - rect.X
                ' Order matters: the empty track is drawn first, the full track over it, and the
                ' thumb last by the DrawImage below, so the thumb stays on top.
                g.DrawImage(_normalBitmap(0), New Rectangle(rect.X, tTrackY, rect.Width, tTrackHeight), New Rectangle(0, 0, _normalBitmap(0).Width, _normalBitmap(0).Height), GraphicsUnit.Pixel)
                g.DrawImage(_normalBitmap(1), New Rectangle(rect.X, tTrackY, tFullWidth, tTrackHeight), New Rectangle(0, 0, CInt(_normalBitmap(1).Width * tFullWidth / rect.Width), _normalBitmap(1).Height), GraphicsUnit.Pixel)
            End If

            g.DrawImage(bmp, dest, _bitmapOrigRect, GraphicsUnit.Pixel)
        ElseIf _functionIndex <> ControlFunctions.Functions.NONE Then
            ' Without an image the button shows its function's name, dimmed while inactive. An
            ' empty slot draws nothing.
            Using sf As New StringFormat, tBrush As New SolidBrush(Color.FromArgb(If(_isActive, 255, 110), _oBrush.Color))
                sf.Alignment = StringAlignment.Center
                sf.LineAlignment = StringAlignment.Center
                ' The language key is Control plus the index in three digits, e.g. function 7
                ' looks up Control007.
                g.DrawString(Language.GetLanguageString("Control" & CInt(_functionIndex).ToString("000")), _oFnt, tBrush, New RectangleF(rect.X, rect.Y, rect.Width, rect.Height), sf)
            End Using
        End If

        ' The volume and the skip and jump parameters are shown at the foot of their buttons.
        Dim tOverlay As String = Nothing
        ' The overlay is drawn whether or not an image was drawn, using the shared brush at full
        ' strength even while the button is inactive.
        Select Case _functionIndex
            Case ControlFunctions.Functions.VolToggle
                If _isMuted Then tOverlay = Language.GetLanguageString("Mute") Else tOverlay = CStr(_volumePercent) & "%"
            Case ControlFunctions.Functions.SkipAhead, ControlFunctions.Functions.SkipBack, ControlFunctions.Functions.JumpToEntry
                tOverlay = CStr(_functionParameter)
        End Select
        If Not tOverlay Is Nothing Then
            Using sf As New StringFormat
                sf.Alignment = StringAlignment.Center
                sf.LineAlignment = StringAlignment.Far
                g.DrawString(tOverlay, _oFnt, _oBrush, New RectangleF(rect.X, rect.Y, rect.Width, rect.Height), sf)
            End Using
        End If

        ' The outline comes last, so it sits over the image and text.
        If drawButtonOutline Then g.DrawRectangle(_olPen, rect)
    End Sub

    Public Sub PlayStateCallback(ByVal isReady As Boolean, ByVal fileIsLoaded As Boolean, _
            ByVal isWait As Boolean, ByVal isPlaying As Boolean, _
            ByVal isPaused As Boolean, ByVal isStream As Boolean, _
            ByVal playlistCount As Integer)
        ' Active state comes from ControlFunctions for every function, including NONE.
        IsActive = ControlFunctions.GetControlFunctionIsActive( _
            _functionIndex, _
            _functionParameter, _
            isReady, fileIsLoaded, isWait, isPlaying, isPaused, _
            isStream, playlistCount)

        Select Case _functionIndex
            ' Only the multi-function button changes its image slot here. A result other than
            ' Play, Pause or __PLAYBACK_START leaves the slot as it was.
            Case ControlFunctions.Functions.__MULTI_START
                ' Check what function to show on the control.
                Select Case ControlFunctions.GetControlFunctionFromMultiFunction( _
                        _functionIndex, isReady, isWait, isPlaying, isPaused, isStream, False)
                    Case ControlFunctions.Functions.Play
                        _bitmapIndex = 0
                    Case ControlFunctions.Functions.Pause
                        _bitmapIndex = 1
                    Case ControlFunctions.Functions.__PLAYBACK_START
                        _bitmapIndex = 2
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' The bitmaps are only de-referenced, not disposed, and the array itself keeps its length.
    ''' </summary>
    Private Sub ClearBitmap(ByVal bmps() As Bitmap)
        For tPos As Integer = 0 To bmps.Length - 1
            If Not bmps(tPos) Is Nothing Then
                bmps(tPos) = Nothing
            End If
        Next
    End Sub

    Private Sub ClearBitmaps()
        If Not _normalBitmap Is Nothing Then
            ' De-reference the bitmaps in the former array.
            Me.ClearBitmap(_normalBitmap)
        End If

        If Not _downBitmap Is Nothing Then
            ' De-reference the bitmaps in the former array.
            Me.ClearBitmap(_downBitmap)
        End If
        If Not _inactiveBitmap Is Nothing Then
            ' De-reference the bitmaps in the former array.
            Me.ClearBitmap(_inactiveBitmap)
        End If

        _normalBitmap = Nothing
        _downBitmap = Nothing
        _inactiveBitmap = Nothing

        ' Resetting the cached sizes makes the next DrawButton scale its image again.
        _bitmapOrigRect = Rectangle.Empty
        _bitmapScaleRect = Rectangle.Empty
    End Sub

    ''' <summary>
    ''' After Clear the image arrays are Nothing until SetButton runs InitButton again; the pressed
    ''' and active flags are left as they were.
    ''' </summary>
    Public Sub Clear()
        ClearBitmaps()
        _functionIndex = ControlFunctions.Functions.NONE
        _functionParameter = 0
        _type = ButtonType.Normal
    End Sub

    Public Function Copy() As ControlButton
        ' Only the function and parameter are copied. The new button starts inactive, unpressed
        ' and on image slot 0 until its own PlayStateCallback runs.
        Return New ControlButton(CInt(Me._functionIndex), _functionParameter)
    End Function

    Private Sub InitButton()
        ClearBitmaps()
        ' Each array gets one empty slot, so NONE and any function without a case below have no
        ' image. NONE then draws nothing at all, while the others draw their name.
        ReDim Me._normalBitmap(0)
        ReDim Me._downBitmap(0)
        ReDim Me._inactiveBitmap(0)
        _bitmapIndex = 0
        Me._type = ButtonType.Normal
        _isDown = False
        _isActive = False
        Select Case _functionIndex
            Case ControlFunctions.Functions.NONE
                Return
            Case ControlFunctions.Functions.__PLAYBACK_START
                Me._normalBitmap(0) = Skin.SkinBitmapButton_StopNormal
                Me._downBitmap(0) = Skin.SkinBitmapButton_StopDown
                Me._inactiveBitmap(0) = Skin.SkinBitmapButton_StopInactive
            Case ControlFunctions.Functions.Play
                Me._normalBitmap(0) = Skin.SkinBitmapButton_PlayNormal
                Me._downBitmap(0) = Skin.SkinBitmapButton_PlayDown
                Me._inactiveBitmap(0) = Skin.SkinBitmapButton_PlayInactive
            Case ControlFunctions.Functions.Pause
                Me._normalBitmap(0) = Skin.SkinBitmapButton_PauseNormal
                Me._downBitmap(0) = Skin.SkinBitmapButton_PauseDown
                Me._inactiveBitmap(0) = Skin.SkinBitmapButton_PauseInactive
            Case ControlFunctions.Functions.PreviousRewind
                Me._normalBitmap(0) = Skin.SkinBitmapButton_RewindNormal
                Me._downBitmap(0) = Skin.SkinBitmapButton_RewindDown
                Me._inactiveBitmap(0) = Skin.SkinBitmapButton_RewindInactive
            Case ControlFunctions.Functions.NextForward
                Me._normalBitmap(0) = Skin.SkinBitmapButton_ForwardNormal
                Me._downBitmap(0) = Skin.SkinBitmapButton_ForwardDown
                Me._inactiveBitmap(0) = Skin.SkinBitmapButton_ForwardInactive
            Case ControlFunctions.Functions.SkipAhead
                Me._normalBitmap(0) = Skin.SkinBitmapButton_SkipAheadNormal
                Me._downBitmap(0) = Skin.SkinBitmapButton_SkipAheadDown
                Me._inactiveBitmap(0) = Skin.SkinBitmapButton_SkipAheadInactive
            Case ControlFunctions.Functions.SkipBack
                Me._normalBitmap(0) = Skin.SkinBitmapButton_SkipBackNormal
                Me._downBitmap(0) = Skin.SkinBitmapButton_SkipBackDown
                Me._inactiveBitmap(0) = Skin.SkinBitmapButton_SkipBackInactive
            Case ControlFunctions.Functions.MemorizeSong
                Me._normalBitmap(0) = Skin.SkinBitmapButton_MemorizeNormal
                Me._downBitmap(0) = Skin.SkinBitmapButton_MemorizeDown
                Me._inactiveBitmap(0) = Skin.SkinBitmapButton_MemorizeInactive
            Case ControlFunctions.Functions.JumpToEntry
                Me._normalBitmap(0) = Skin.SkinBitmapButton_JumpToEntryNormal
                Me._downBitmap(0) = Skin.SkinBitmapButton_JumpToEntryDown
                Me._inactiveBitmap(0) = Skin.SkinBitmapButton_JumpToEntryInactive
            Case ControlFunctions.Functions.VolToggle
                Me._normalBitmap(0) = Skin.SkinBitmapButton_VolumeToggleNormal
                Me._downBitmap(0) = Skin.SkinBitmapButton_VolumeToggleDown
                Me._inactiveBitmap(0) = Skin.SkinBitmapButton_VolumeToggleInactive
            Case ControlFunctions.Functions.ScenePrevious
                Me._normalBitmap(0) = Skin.SkinBitmapButton_PreviousSceneNormal
                Me._downBitmap(0) = Skin.SkinBitmapButton_PreviousSceneDown
                Me._inactiveBitmap(0) = Skin.SkinBitmapButton_PreviousSceneInactive
            Case ControlFunctions.Functions.SceneNext
                Me._normalBitmap(0) = Skin.SkinBitmapButton_NextSceneNormal
                Me._downBitmap(0) = Skin.SkinBitmapButton_NextSceneDown
                Me._inactiveBitmap(0) = Skin.SkinBitmapButton_NextSceneInactive
            Case ControlFunctions.Functions.OpenAudioFile
                Me._normalBitmap(0) = Skin.SkinBitmapButton_OpenAudioNormal
                Me._downBitmap(0) = Skin.SkinBitmapButton_OpenAudioDown
                Me._inactiveBitmap(0) = Skin.SkinBitmapButton_OpenAudioInactive
            Case ControlFunctions.Functions.OpenPlaylistFile
                Me._normalBitmap(0) = Skin.SkinBitmapButton_OpenPlaylistNormal
                Me._downBitmap(0) = Skin.SkinBitmapButton_OpenPlaylistDown
                Me._inactiveBitmap(0) = Skin.SkinBitmapButton_OpenPlaylistInactive
            Case ControlFunctions.Functions.OpenURL
                Me._normalBitmap(0) = Skin.SkinBitmapButton_OpenURLNormal
                Me._downBitmap(0) = Skin.SkinBitmapButton_OpenURLDown
                Me._inactiveBitmap(0) = Skin.SkinBitmapButton_OpenURLInactive

            Case ControlFunctions.Functions.__MULTI_START
                ' Three slots per state, in the order FunctionIndexCurrent and PlayStateCallback
                ' use: 0 play, 1 pause, 2 stop.
                ReDim Me._normalBitmap(2)
                ReDim Me._downBitmap(2)
                ReDim Me._inactiveBitmap(2)
                Me._normalBitmap(0) = Skin.SkinBitmapButton_PlayNormal
                Me._downBitmap(0) = Skin.SkinBitmapButton_PlayDown
                Me._inactiveBitmap(0) = Skin.SkinBitmapButton_PlayInactive

                Me._normalBitmap(1) = Skin.SkinBitmapButton_PauseNormal
                Me._downBitmap(1) = Skin.SkinBitmapButton_PauseDown
                Me._inactiveBitmap(1) = Skin.SkinBitmapButton_PauseInactive

                Me._normalBitmap(2) = Skin.SkinBitmapButton_StopNormal
                Me._downBitmap(2) = Skin.SkinBitmapButton_StopDown
                Me._inactiveBitmap(2) = Skin.SkinBitmapButton_StopInactive

            Case ControlFunctions.Functions.__SLIDERS_START
                Me._type = ButtonType.Slider
                ' Slider slots are 0 for the empty track, 1 for the full track and 2 for the
                ' thumb. The down and inactive arrays keep their single empty slot, since
                ' DrawButton never reads them for a slider.
                ReDim Me._normalBitmap(2)
                Me._normalBitmap(0) = Skin.SkinBitmapButton_TrackSlider_Empty
                Me._normalBitmap(1) = Skin.SkinBitmapButton_TrackSlider_Full
                Me._normalBitmap(2) = Skin.SkinBitmapButton_TrackSlider_Thumb
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' InitButton sets Slider for the slider function and Normal for every other function.
    ''' </summary>
    Public Enum ButtonType
        Normal
        Toggle
        Slider
    End Enum

End Class
