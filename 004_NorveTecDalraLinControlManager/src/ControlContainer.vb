' A WinForms control that paints either the current control surface from a loaded configuration
' or, in its place, a floating message made of an icon with text beneath it. It turns mouse
' presses, slider drags and releases on the current surface's current scene into ButtonDown,
' ButtonDrag and ButtonUp events. Repaints are batched: callers use InvalidateSmart, which starts
' TimerInvalidate, and its tick does one Invalidate. ShowFloatingMessage saves Enabled and
' Visible, and HideFloatingMessage restores them, either at once or through
' TimerFloatingMessageHideAfter. While a message shows, presses and drags are ignored, and a mouse
' up dismisses the message.
Partial Public Class ControlContainer

#Region " Variables "

    ''' <summary>
    ''' Set once in the constructor as AutoScaleDimensions.Height / 192, so a height of 96 gives 0.5
    ''' and 192 gives 1.0. OnPaint uses it to scale the icons and the surface drawing.
    ''' </summary>
    Dim _dpiFactor As Single = 0.0
    Dim _config As New Configuration
    ''' <summary>
    ''' Index into Surfaces. It is range-checked in painting and in the mouse handlers, so an
    ''' out-of-range value paints only the background and ignores input.
    ''' </summary>
    Dim _currentSurface As Integer = 0

    Dim _floatingMessageIcons As List(Of Bitmap) = Nothing
    ''' <summary>
    ''' -1 means no icon. OnPaint draws the message only when this is a valid index into
    ''' _floatingMessageIcons.
    ''' </summary>
    Dim _currentFloatingMessageIconIndex As Integer = -1
    Dim _floatingMessage As String = ""
    ''' <summary>
    ''' Enabled and Visible as they were before the first ShowFloatingMessage call;
    ''' DoHideFloatingMessage puts them back.
    ''' </summary>
    Dim _lastEnabled As Boolean = False
    Dim _lastVisible As Boolean = False
    Dim _isFloatingMessageVisible As Boolean = False

#End Region

#Region " Constructor "

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        _dpiFactor = Me.AutoScaleDimensions.Height / 192.0
        _config.ActualScaleFactor = _dpiFactor

        ' Load failures are shown and logged but not rethrown, so construction still completes and
        ' Surfaces holds whatever the configuration has.
        LoadControlsFromINI()
    End Sub

#End Region


    Public Sub LoadControlsFromINI()

        Try
            _config.LoadControlsFromINI()
        Catch exLoadControls As System.Exception
            MessageBox.Show(Language.GetLanguageString("ControlSurfaceError") & " " & exLoadControls.Message)
            ErrorLog.WriteToErrorLog("ControlContainer - Configuration - LoadControlsFromINI :: " & exLoadControls.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' No As clause, so the property is typed Object and returns the Single boxed.
    ''' </summary>
    Public ReadOnly Property ActualScaleFactor()
        Get
            Return _dpiFactor
        End Get
    End Property


    Public Property FloatingMessageIcons() As List(Of Bitmap)
        Get
            Return _floatingMessageIcons
        End Get
        Set(ByVal Value As List(Of Bitmap))
            _floatingMessageIcons = Value
        End Set
    End Property

#Region " Show Floating Message "

    Public Sub ShowFloatingMessage(ByVal index As Integer, ByVal msg As String)

        ' Stops any pending delayed hide so an earlier HideFloatingMessage(ms) cannot remove this
        ' new message.
        TimerFloatingMessageHideAfter.Enabled = False

        _currentFloatingMessageIconIndex = index
        _floatingMessage = msg
        ' The state saved here is restored on hide. A second call while a message is showing
        ' keeps the state saved by the first call.
        If Not _isFloatingMessageVisible Then
            _lastEnabled = Me.Enabled
            _lastVisible = Me.Visible
        End If
        _isFloatingMessageVisible = True

        InvalidateSmart()

        ' Forced on whatever the saved state was, so the message can be seen; hiding restores the
        ' saved values.
        Me.Enabled = True
        Me.Visible = True
        Me.BringToFront()
    End Sub

#End Region

#Region " Hide Floating Message "

    Public Sub HideFloatingMessage(Optional ByVal afterms As Integer = 0, Optional ByVal forceVisible As Boolean = False)
        ' Overwrites the saved state so the control ends up shown and enabled after hiding, even
        ' if it was hidden before the message appeared.
        If forceVisible Then
            _lastVisible = True
            _lastEnabled = True
        End If

        If afterms <= 0 Then
            TimerFloatingMessageHideAfter.Enabled = False
            DoHideFloatingMessage()
        Else
            ' Disabling before setting Interval restarts the countdown, so a later call replaces
            ' an earlier one: HideFloatingMessage(2000) then HideFloatingMessage(500) hides 500 ms
            ' after the second call.
            TimerFloatingMessageHideAfter.Enabled = False
            TimerFloatingMessageHideAfter.Interval = afterms
            TimerFloatingMessageHideAfter.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Raises no event itself; the timer tick and OnMouseUp raise DelayedHideFinished after calling
    ''' it. The message text is left in _floatingMessage.
    ''' </summary>
    Private Sub DoHideFloatingMessage()

        _currentFloatingMessageIconIndex = -1
        _isFloatingMessageVisible = False
        InvalidateSmart()

        Me.Enabled = _lastEnabled
        Me.Visible = _lastVisible
    End Sub

#End Region

    Public ReadOnly Property Surfaces() As List(Of ControlSurface)
        Get
            Return _config.Surfaces
        End Get
    End Property

#Region " When Current Surface is changed then clear buttons and refresh "

    Public Property CurrentSurface() As Integer
        Get
            Return _currentSurface
        End Get
        Set(ByVal Value As Integer)
            ' No range check here. Every button on every surface is cleared, and RefreshPlayStates
            ' is raised before the repaint is queued.
            _currentSurface = Value
            ClearButtonStates()

            RaiseEvent RefreshPlayStates()

            InvalidateSmart()
        End Set
    End Property
#End Region


#Region " OnPaint "

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        ' Static locals in an instance method are per instance, so each control keeps its own back
        ' buffer and its last size.
        Static lastWidth As Integer = 0
        Static lastHeight As Integer = 0

        Static buff As Bitmap = Nothing
        Static sf As New StringFormat

        Static font As New Font("Tahoma", 12, FontStyle.Bold)

        ' The back buffer is reused while the size is unchanged; otherwise the old bitmap is
        ' disposed and a new one is made at the current size.
        If Not buff Is Nothing AndAlso Width = lastWidth AndAlso Height = lastHeight Then
        Else
            lastWidth = Width
            lastHeight = Height

            If Not buff Is Nothing Then
                buff.Dispose()
            End If

            buff = New Bitmap(lastWidth, lastHeight)
            sf.Alignment = StringAlignment.Center
        End If

        Dim g As Graphics = Graphics.FromImage(buff)

        g.FillRectangle(_brBg, 0, 0, lastWidth, lastHeight)

        If _isFloatingMessageVisible Then
            ' With index -1 or an index past the icon list, only the background is painted while
            ' the message is visible.
            If _currentFloatingMessageIconIndex >= 0 AndAlso _currentFloatingMessageIconIndex < _floatingMessageIcons.Count Then


                Dim textHeight As Integer = g.MeasureString(_floatingMessage, font).Height

                ' The icon is drawn at its pixel size times _dpiFactor; for example a 64 px icon
                ' at 0.5 becomes 32 px.
                Dim iconWidthScaled As Integer = _floatingMessageIcons(_currentFloatingMessageIconIndex).Width * _dpiFactor
                Dim iconHeightScaled As Integer = _floatingMessageIcons(_currentFloatingMessageIconIndex).Height * _dpiFactor

                Dim summedHeight As Integer = textHeight + iconHeightScaled
                ' Centres the icon and text block vertically. With Height 200, text 20 and icon
                ' 32, the sum is 52, so 148 is halved to 74. If the block does not fit, the value
                ' stays Height minus the sum, at zero or below, so the text ends at the bottom
                ' edge.
                Dim startTopY As Integer = Me.Height - summedHeight

                If (summedHeight < Me.Height) Then
                    startTopY = startTopY >> 1
                End If

                ' The shift right by one halves the spare width to centre the icon horizontally.
                Dim drawRectScaled As New Rectangle((Me.Width - iconWidthScaled) >> 1, startTopY, iconWidthScaled, iconHeightScaled)
                Dim iconRect As New Rectangle(0, 0, _floatingMessageIcons(_currentFloatingMessageIconIndex).Width, _floatingMessageIcons(_currentFloatingMessageIconIndex).Height)
                g.DrawImage(_floatingMessageIcons(_currentFloatingMessageIconIndex), drawRectScaled, iconRect, GraphicsUnit.Pixel)

                ' sf has centre alignment, so the text is centred on half the width and starts
                ' just below the icon.
                g.DrawString(_floatingMessage, font, _brFg, lastWidth >> 1, drawRectScaled.Y + drawRectScaled.Height, sf)


            End If

        Else

            If _currentSurface >= 0 AndAlso _currentSurface < Surfaces.Count Then
                Surfaces(_currentSurface).DrawSurface(g, New Rectangle(0, 0, Width, Height), _dpiFactor, False, False)
            End If

        End If

        g.Dispose()


        ' The finished buffer is copied to the screen in one call; together with the empty
        ' OnPaintBackground this avoids flicker, since the buffer covers the whole client area.
        e.Graphics.DrawImage(buff, 0, 0)
    End Sub

#End Region

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
    End Sub

#Region " Clear Button States "

    ''' <summary>
    ''' Walks every surface, scene and row, not only the current one, so no button keeps a pressed
    ''' state after a surface change or a release.
    ''' </summary>
    Public Sub ClearButtonStates()

        For Each surface As ControlSurface In _config.Surfaces
            For Each scene As ControlScene In surface.Scenes
                For Each cRow As ControlRow In scene.Rows
                    For Each b As ControlButton In cRow.Buttons
                        b.ButtonClear()
                    Next
                Next
            Next
        Next

    End Sub

#End Region

#Region " Play States "

    ''' <summary>
    ''' Hands the player state to every button on every surface and scene, so a scene is right
    ''' when it comes up, then repaints.
    ''' </summary>
    Public Sub PlayStateCallback(ByVal isReady As Boolean, ByVal fileIsLoaded As Boolean, ByVal isWait As Boolean, ByVal isPlaying As Boolean, ByVal isPaused As Boolean, ByVal isStream As Boolean, ByVal playlistCount As Integer)

        For Each surface As ControlSurface In _config.Surfaces
            For Each scene As ControlScene In surface.Scenes
                For Each cRow As ControlRow In scene.Rows
                    For Each b As ControlButton In cRow.Buttons
                        b.PlayStateCallback(isReady, fileIsLoaded, isWait, isPlaying, isPaused, isStream, playlistCount)
                    Next
                Next
            Next
        Next

        InvalidateSmart()
    End Sub

#End Region

#Region " Invalidate "
    ''' <summary>
    ''' Calls made before the timer ticks collapse into a single Invalidate, because enabling an
    ''' already running timer adds nothing.
    ''' </summary>
    Public Sub InvalidateSmart()
        TimerInvalidate.Enabled = True
    End Sub

    Private Sub TimerInvalidate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerInvalidate.Tick
        TimerInvalidate.Enabled = False
        Me.Invalidate()

    End Sub

#End Region

    ''' <summary>
    ''' The delayed path of HideFloatingMessage. It stops itself so it fires once, then tells
    ''' listeners that the hide happened.
    ''' </summary>
    Private Sub TimerFloatingMessageHideAfter_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerFloatingMessageHideAfter.Tick
        TimerFloatingMessageHideAfter.Enabled = False
        DoHideFloatingMessage()
        RaiseEvent DelayedHideFinished()
    End Sub

#Region " Events "
    Public Event ButtonDown(ByVal func As Integer, ByVal param As Integer)
    ''' <summary>
    ''' Every active button in the current scene whose HitRectangle holds the point gets ButtonDown
    ''' with the X position and raises the event, so overlapping buttons each fire.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)

        If Not _isFloatingMessageVisible Then
            If _currentSurface >= 0 AndAlso _currentSurface < _config.Surfaces.Count Then
                Dim sceneObj As ControlScene = _config.Surfaces(_currentSurface).CurrentScene

                For Each control_row As ControlRow In sceneObj.Rows
                    For Each o As ControlButton In control_row.Buttons
                        If o.IsActive Then
                            If o.HitRectangle.Contains(e.X, e.Y) Then
                                o.ButtonDown(e.X)
                                RaiseEvent ButtonDown(o.FunctionIndex, o.FunctionParameter)
                            End If
                        End If
                    Next
                Next
                sceneObj = Nothing

                InvalidateSmart()
            End If
        End If

        MyBase.OnMouseDown(e)
    End Sub
#End Region

#Region " When Mouse is moved "

    Public Event ButtonDrag(ByVal func As Integer, ByVal param As Integer)
    ''' <summary>
    ''' Only slider buttons that are down and active follow the pointer; a repaint is queued only
    ''' when one of them moved.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)

        Dim dragged As Boolean = False

        If Not _isFloatingMessageVisible Then
            If _currentSurface >= 0 AndAlso _currentSurface < _config.Surfaces.Count Then

                Dim sceneObj As ControlScene = _config.Surfaces(_currentSurface).CurrentScene

                For Each control_row As ControlRow In sceneObj.Rows
                    For Each o As ControlButton In control_row.Buttons
                        If o.Type = ControlButton.ButtonType.Slider Then
                            If o.IsDown AndAlso o.IsActive Then
                                o.ButtonDrag(e.X)
                                RaiseEvent ButtonDrag(o.FunctionIndex, o.FunctionParameter)
                                dragged = True
                            End If
                        End If
                    Next
                Next
                sceneObj = Nothing
            End If
        End If
        If dragged Then
            InvalidateSmart()
        End If

        MyBase.OnMouseMove(e)
    End Sub
#End Region

#Region " When Mouse up occurs "
    Public Event ButtonUp(ByVal func As Integer, ByVal param As Integer)
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)

        If Not _isFloatingMessageVisible Then
            If _currentSurface >= 0 AndAlso _currentSurface < _config.Surfaces.Count Then
                Dim sceneObj As ControlScene = _config.Surfaces(_currentSurface).CurrentScene

                For Each control_row As ControlRow In sceneObj.Rows
                    For Each o As ControlButton In control_row.Buttons
                        If o.IsDown AndAlso o.IsActive Then
                            ' A slider is released wherever the pointer is; other buttons raise
                            ' ButtonUp only when released inside their rectangle, so pressing and
                            ' then sliding off raises no ButtonUp.
                            If o.Type = ControlButton.ButtonType.Slider OrElse o.HitRectangle.Contains(e.X, e.Y) Then
                                o.ButtonUp(e.X)
                                RaiseEvent ButtonUp(o.FunctionIndex, o.FunctionParameter)
                            End If
                        End If
                    Next
                Next
                sceneObj = Nothing
            End If
        Else
            ' A mouse up while a message shows dismisses it at once, cancels any delayed hide, and
            ' raises DelayedHideFinished as the timer would.
            TimerFloatingMessageHideAfter.Enabled = False
            DoHideFloatingMessage()
            RaiseEvent DelayedHideFinished()
        End If

        ' Runs on every release, so all buttons are cleared after any ButtonUp, including slider
        ' and cancelled presses.
        ClearButtonStates()
        InvalidateSmart()

        MyBase.OnMouseUp(e)
    End Sub
#End Region


    ''' <summary>
    ''' Brushes used by OnPaint, built from the initial colours and rebuilt in the BackColor and
    ''' ForeColor setters.
    ''' </summary>
    Private _brBg As New SolidBrush(Me.BackColor)
    Private _brFg As New SolidBrush(Me.ForeColor)

    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As Color)
            MyBase.BackColor = Value
            ' The old brush is disposed before the new one replaces it, so repeated colour changes
            ' do not pile up brushes.
            If _brBg IsNot Nothing Then _brBg.Dispose()
            _brBg = New SolidBrush(Value)
        End Set
    End Property

    Public Overrides Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal Value As Color)
            MyBase.ForeColor = Value
            If _brFg IsNot Nothing Then _brFg.Dispose()
            _brFg = New SolidBrush(Value)
        End Set
    End Property

    Private Sub ControlContainer_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If _brBg IsNot Nothing Then _brBg.Dispose()
        If _brFg IsNot Nothing Then _brFg.Dispose()
    End Sub

#Region " When the size of the control is changed "
    ''' <summary>
    ''' Invalidates directly rather than through InvalidateSmart, and OnPaint then rebuilds the
    ''' buffer for the new size.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        Invalidate()
        MyBase.OnResize(e)
    End Sub
#End Region

    ''' <summary>
    ''' RefreshPlayStates is raised on a surface change; DelayedHideFinished is raised when a
    ''' floating message is hidden by the timer or by a mouse up.
    ''' </summary>
    Public Event RefreshPlayStates()
    Public Event DelayedHideFinished()
End Class
