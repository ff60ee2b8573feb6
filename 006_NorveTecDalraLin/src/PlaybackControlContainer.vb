''' <summary>
''' A Windows Forms control that double-buffers its painting into a per-instance bitmap and shows
''' either a floating message (an icon with a centred caption) or the current scene collection.
''' Mouse input goes only to buttons in the current collection's CurrentScene and is re-raised as
''' ButtonDown, ButtonDrag and ButtonUp events carrying each button's FunctionIndex and
''' FunctionParameter. While a message is showing, mouse input dismisses it instead.
''' ShowFloatingMessage saves Enabled and Visible, and the hide path restores them. Redraws are
''' mostly requested through InvalidateSmart, which lets TimerInvalidate merge several requests into
''' one Invalidate.
''' </summary>
Public Class PlaybackControlContainer

	Public Event ButtonDown(ByVal func As Integer, ByVal param As Integer)
	Public Event ButtonUp(ByVal func As Integer, ByVal param As Integer)
	Public Event ButtonDrag(ByVal func As Integer, ByVal param As Integer)
	Public Event RefreshPlayStates()
	Public Event DelayedHideFinished()

	''' <summary>
	''' Set to AutoScaleDimensions.Height / 192 in the constructor and used to scale message icons.
	''' For example, a height of 96 gives 0.5, so a 64-pixel icon is drawn 32 pixels wide.
	''' </summary>
	Private _dpiFactor As Single = 0.0F

	Private _sceneCol As New List(Of PlaybackControlSceneCollection)
	''' <summary>
	''' Used as a position in _sceneCol. It matches the Index returned by CreateSceneCollection as
	''' long as collections are only added through that method. Out-of-range values make painting
	''' and mouse handling skip the scenes.
	''' </summary>
	Private _currentSceneCollection As Integer = 0
	Private _nextSceneColIndex As Integer = 0

	Private _floatingMessageIcons As List(Of Bitmap) = Nothing
	''' <summary>
	''' A value of -1 means no icon. OnPaint draws only the background when this index falls outside
	''' FloatingMessageIcons.
	''' </summary>
	Private _currentFloatingMessageIconIndex As Integer = -1
	Private _floatingMessage As String = ""
	''' <summary>
	''' Enabled and Visible as they were before the first ShowFloatingMessage, written back by
	''' DoHideFloatingMessage.
	''' </summary>
	Private _lastEnabled As Boolean = False
	Private _lastVisible As Boolean = False
	Private _isFloatingMessageVisible As Boolean = False

	''' <summary>
	''' Paint brushes for the two colours, rebuilt by the colour setters and disposed when the
	''' control is disposed.
	''' </summary>
	Private _brBg As New SolidBrush(BackColor)
	Private _brFg As New SolidBrush(ForeColor)

	Public Overrides Property BackColor() As Color
		Get
			Return MyBase.BackColor
		End Get
		Set(ByVal value As Color)
			MyBase.BackColor = value
			If _brBg IsNot Nothing Then _brBg.Dispose()
			_brBg = New SolidBrush(value)
		End Set
	End Property

	Public Overrides Property ForeColor() As Color
		Get
			Return MyBase.ForeColor
		End Get
		Set(ByVal value As Color)
			MyBase.ForeColor = value
			If _brFg IsNot Nothing Then _brFg.Dispose()
			_brFg = New SolidBrush(value)
		End Set
	End Property

	Private Sub PlaybackControlContainer_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
		If _brBg IsNot Nothing Then _brBg.Dispose()
		If _brFg IsNot Nothing Then _brFg.Dispose()
	End Sub

	Public Sub New()
		InitializeComponent()
		_dpiFactor = MyBase.AutoScaleDimensions.Height / 192.0F 'In the designer, we will use this as a scale factor
	End Sub

	''' <summary>
	''' Declared without a type, so callers receive the Single scale factor as an Object.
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
		Set(ByVal value As List(Of Bitmap))
			_floatingMessageIcons = value
		End Set
	End Property

	Public Sub ShowFloatingMessage(ByVal index As Integer, ByVal msg As String)
		' Stops any pending delayed hide, so an earlier HideFloatingMessage(afterms) cannot close
		' this new message.
		TimerFloatingMessageHideAfter.Enabled = False
		_currentFloatingMessageIconIndex = index
		_floatingMessage = msg
		' Saved so hiding restores them; a second call before hiding keeps what the first saved.
		If Not _isFloatingMessageVisible Then
			_lastEnabled = MyBase.Enabled
			_lastVisible = MyBase.Visible
		End If
		_isFloatingMessageVisible = True
		InvalidateSmart()
		' The control is forced enabled, visible and to the front so the message shows even if the
		' control was hidden.
		MyBase.Enabled = True
		MyBase.Visible = True
		MyBase.BringToFront()
	End Sub

	''' <summary>
	''' An afterms of zero or less hides at once; a positive value schedules the hide. forceVisible
	''' overwrites the saved state so the control ends up visible and enabled. DelayedHideFinished
	''' is raised only on the timer path.
	''' </summary>
	Public Sub HideFloatingMessage(Optional ByVal afterms As Integer = 0, Optional ByVal forceVisible As Boolean = False)
		If forceVisible Then
			_lastVisible = True
			_lastEnabled = True
		End If

		If afterms <= 0 Then
			TimerFloatingMessageHideAfter.Enabled = False
			DoHideFloatingMessage()
		Else
			' Disabling the timer before setting Interval restarts the countdown. For example,
			' calling with 2000 and then with 500 hides 500 ms after the second call.
			TimerFloatingMessageHideAfter.Enabled = False
			TimerFloatingMessageHideAfter.Interval = afterms
			TimerFloatingMessageHideAfter.Enabled = True
		End If
	End Sub

	Private Sub DoHideFloatingMessage()
		_currentFloatingMessageIconIndex = -1
		_isFloatingMessageVisible = False
		InvalidateSmart()
		MyBase.Enabled = _lastEnabled
		MyBase.Visible = _lastVisible
	End Sub

	Public ReadOnly Property SceneCollections() As List(Of PlaybackControlSceneCollection)
		Get
			Return _sceneCol
		End Get
	End Property

	Public Property CurrentSceneCollection() As Integer
		Get
			Return _currentSceneCollection
		End Get
		Set(ByVal value As Integer)
			' No range check is done here. Button states in every collection are cleared before
			' listeners refresh play states.
			_currentSceneCollection = value
			ClearButtonStates()
			RaiseEvent RefreshPlayStates()
			InvalidateSmart()
		End Set
	End Property

	Public Function CreateSceneCollection() As Integer
		Dim ps As PlaybackControlSceneCollection = New PlaybackControlSceneCollection
		ps.Index = _nextSceneColIndex
		_nextSceneColIndex += 1
		_sceneCol.Add(ps)
		Return ps.Index
	End Function

	''' <summary>
	''' Static locals in an instance method are kept per control, so buf is reused between paints
	''' and rebuilt only when Width or Height changes.
	''' </summary>
	Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
		Static lastWidth As Integer = 0
		Static lastHeight As Integer = 0
		Static buf As Bitmap = Nothing
		Static sf As New StringFormat
		Static floatFont As New Font("Tahoma", 12, FontStyle.Bold)

		If buf Is Nothing OrElse Width <> lastWidth OrElse Height <> lastHeight Then
			lastWidth = Width
			lastHeight = Height
			If buf IsNot Nothing Then buf.Dispose()
			buf = New Bitmap(lastWidth, lastHeight)
			sf.Alignment = StringAlignment.Center
		End If

		Dim g As Graphics = Graphics.FromImage(buf)
		g.FillRectangle(_brBg, 0, 0, lastWidth, lastHeight)

		If _isFloatingMessageVisible Then

			If _currentFloatingMessageIconIndex >= 0 AndAlso _currentFloatingMessageIconIndex < _floatingMessageIcons.Count Then
				Dim strHeight As Integer = g.MeasureString(_floatingMessage, floatFont).Height
				Dim w As Integer = _floatingMessageIcons(_currentFloatingMessageIconIndex).Width * _dpiFactor
				Dim h As Integer = _floatingMessageIcons(_currentFloatingMessageIconIndex).Height * _dpiFactor
				' Worked example with Height 200, strHeight 20 and h 60: totalHeight is 80,
				' floatingY is 120 and is halved to 60, which centres the block. If totalHeight
				' reaches Height, floatingY stays at Height - totalHeight and the block is
				' bottom-aligned.
				Dim totalHeight As Integer = strHeight + h
				Dim floatingY As Integer = Height - totalHeight
				If totalHeight < Height Then floatingY >>= 1
				' Horizontal centring: a Width of 300 and w of 64 give x = 118.
				Dim rect As New Rectangle((Width - w) >> 1, floatingY, w, h)
				Dim rectSrc As New Rectangle(0, 0, _floatingMessageIcons(_currentFloatingMessageIconIndex).Width, _floatingMessageIcons(_currentFloatingMessageIconIndex).Height)

				g.DrawImage(_floatingMessageIcons(_currentFloatingMessageIconIndex), rect, rectSrc, GraphicsUnit.Pixel)
				' Centre alignment around the point lastWidth/2 centres the caption horizontally,
				' directly under the icon.
				g.DrawString(_floatingMessage, floatFont, _brFg, lastWidth >> 1, rect.Y + rect.Height, sf)
			End If

		ElseIf _currentSceneCollection >= 0 AndAlso _currentSceneCollection < SceneCollections.Count Then
			Dim sc As PlaybackControlSceneCollection = SceneCollections(_currentSceneCollection)
			sc.DrawSceneCollection(g, New Rectangle(0, 0, Width, Height))
		End If

		g.Dispose()
		' The whole frame is copied in one call. Together with the empty OnPaintBackground, this
		' avoids drawing intermediate states on screen.
		e.Graphics.DrawImage(buf, 0, 0)
	End Sub

	''' <summary>
	''' Left empty because OnPaint fills the background into the buffer itself.
	''' </summary>
	Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
	End Sub

	''' <summary>
	''' Clears buttons in every collection, scene and strip, not only the ones currently shown.
	''' </summary>
	Public Sub ClearButtonStates()

		For Each sceneCol As PlaybackControlSceneCollection In _sceneCol
			For Each scene As PlaybackControlScene In sceneCol.Scenes
				For Each strip As PlaybackControlStrip In scene.Strips
					For Each button As PlaybackControlStripButton In strip.Buttons
						button.ButtonClear()
					Next
				Next
			Next
		Next
	End Sub

	''' <summary>
	''' Each collection is cleared but stays in the list, so collection positions and indexes remain
	''' valid.
	''' </summary>
	Public Sub ClearChildren()
		For Each sc As PlaybackControlSceneCollection In _sceneCol
			sc.Clear()
		Next
	End Sub

	''' <summary>
	''' Calls made before the timer ticks collapse into a single Invalidate.
	''' </summary>
	Public Sub InvalidateSmart()
		TimerInvalidate.Enabled = True
	End Sub

	Private Sub TimerInvalidate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerInvalidate.Tick
		TimerInvalidate.Enabled = False
		Invalidate()
	End Sub

	''' <summary>
	''' Only this path and the click-to-dismiss path raise DelayedHideFinished.
	''' </summary>
	Private Sub TimerFloatingMessageHideAfter_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerFloatingMessageHideAfter.Tick
		TimerFloatingMessageHideAfter.Enabled = False
		DoHideFloatingMessage()
		RaiseEvent DelayedHideFinished()
	End Sub

	''' <summary>
	''' Every active button whose HitRectangle contains the point is pressed, so overlapping buttons
	''' all fire.
	''' </summary>
	Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)

		If Not _isFloatingMessageVisible AndAlso _currentSceneCollection >= 0 AndAlso _currentSceneCollection < _sceneCol.Count Then
			Dim sc As PlaybackControlScene = _sceneCol(_currentSceneCollection).CurrentScene

			For Each strip As PlaybackControlStrip In sc.Strips
				For Each button As PlaybackControlStripButton In strip.Buttons
					If button.IsActive Then
						If button.HitRectangle.Contains(e.X, e.Y) Then
							button.ButtonDown(e.X)
							RaiseEvent ButtonDown(button.FunctionIndex, button.FunctionParameter)
						End If
					End If
				Next
			Next
			sc = Nothing
			InvalidateSmart()
		End If

		MyBase.OnMouseDown(e)
	End Sub

	''' <summary>
	''' Only sliders that are down and active follow the pointer. A redraw is requested only if at
	''' least one slider moved.
	''' </summary>
	Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
		Dim inv As Boolean = False

		If Not _isFloatingMessageVisible AndAlso _currentSceneCollection >= 0 AndAlso _currentSceneCollection < _sceneCol.Count Then
			Dim sc As PlaybackControlScene = _sceneCol(_currentSceneCollection).CurrentScene

			For Each strip As PlaybackControlStrip In sc.Strips
				For Each button As PlaybackControlStripButton In strip.Buttons
					If button.Type = PlaybackControlStripButton.ButtonType.Slider AndAlso _
						button.IsDown AndAlso button.IsActive Then
						button.ButtonDrag(e.X)
						RaiseEvent ButtonDrag(button.FunctionIndex, button.FunctionParameter)
						inv = True
					End If
				Next
			Next
			sc = Nothing
		End If

		If inv Then InvalidateSmart()

		MyBase.OnMouseMove(e)
	End Sub

	''' <summary>
	''' Sliders report ButtonUp wherever the mouse is released. Other buttons report it only if
	''' released inside their HitRectangle, so dragging off a button cancels it. Button states are
	''' cleared afterwards in every case.
	''' </summary>
	Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)

		If Not _isFloatingMessageVisible Then
			If _currentSceneCollection >= 0 AndAlso _currentSceneCollection < _sceneCol.Count Then
				Dim sc As PlaybackControlScene = _sceneCol(_currentSceneCollection).CurrentScene

				For Each strip As PlaybackControlStrip In sc.Strips
					For Each button As PlaybackControlStripButton In strip.Buttons
						If button.IsDown AndAlso button.IsActive Then
							If Not button.Type = PlaybackControlStripButton.ButtonType.Slider Then
								If Not button.HitRectangle.Contains(e.X, e.Y) Then Continue For
							End If

							button.ButtonUp(e.X)
							RaiseEvent ButtonUp(button.FunctionIndex, button.FunctionParameter)
						End If
					Next
				Next
				sc = Nothing
			End If
		Else
			' While a message is showing, any click dismisses it at once, as if the delayed hide
			' had fired.
			TimerFloatingMessageHideAfter.Enabled = False
			DoHideFloatingMessage()
			RaiseEvent DelayedHideFinished()
		End If

		ClearButtonStates()
		InvalidateSmart()

		MyBase.OnMouseUp(e)
	End Sub

	''' <summary>
	''' Redraws at once, because OnPaint rebuilds the buffer to match the new size.
	''' </summary>
	Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
		Invalidate()
		MyBase.OnResize(e)
	End Sub

End Class
