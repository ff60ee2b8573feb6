''' <summary>
''' A dialog for editing control surfaces, each made of scenes that hold rows of buttons, and for
''' saving them to the controls INI file. Callers must assign Surfaces first: every handler works on
''' that list, and _curSurface with the surface's CurrentSceneIndex selects what is painted and
''' clicked. A small state machine in _mode drives everything. The side buttons switch from Normal
''' into a sub-mode and show the matching selector control. PanelControls_MouseUp reads clicks
''' according to the mode. OK commits the pending sub-mode (or saves and closes in Normal), and
''' Cancel abandons it (or closes in Normal). RestoreNormalMode is the single way back to Normal,
''' resetting visibility, enabled states and the label.
''' </summary>
Public Class ControlEditor

    Private _surfaces As List(Of ControlSurface) = Nothing
    ''' <summary>
    ''' Set in the constructor as AutoScaleDimensions.Height / 192, so a height of 192 gives 1.0 and
    ''' 96 gives 0.5.
    ''' </summary>
    Private _dpiFactor As Single = 0
    ''' <summary>
    ''' Half of _dpiFactor. Only the drawing of the surface uses it.
    ''' </summary>
    Private _smallDPIFactor As Single = 0
    ''' <summary>
    ''' Index into _surfaces of the surface being shown and edited. SetNormalLabel maps 0 and 1 to
    ''' their own captions and any other value to a third caption.
    ''' </summary>
    Private _curSurface As Integer = 0
    ''' <summary>
    ''' The button chosen in Normal mode, kept so OK in EditButton mode knows which button receives
    ''' the selected function.
    ''' </summary>
    Private _curButton As ControlButton = Nothing

    ''' <summary>
    ''' The row picked in RowOrder1, which the next click in RowOrder2 moves.
    ''' </summary>
    Private _moveRow As ControlRow = Nothing


    Public Sub New()

        ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _dpiFactor = MyBase.AutoScaleDimensions.Height / 192
        _smallDPIFactor = _dpiFactor / 2

        ' Gap between the stacked side buttons: 5 px at a factor of 1.0, or 2 px at 0.5 (CInt
        ' rounds 2.5 to even).
        Dim defaultSeperatorSize As Integer = CInt(5 * _dpiFactor)

        ' Splits the panel height so five equal buttons and their gaps fit. For example, a 300 px
        ' panel with 5 px gaps gives (300 - 25) / 5 = 55 px per button. The buttons and four gaps
        ' then use 295 px, leaving one gap spare at the bottom.
        Me.WP7ButtonChangeSurface.Height = CInt((Me.PanelEditor.Height - 5 * defaultSeperatorSize) / 5)
        Me.WP7ButtonChangeSurface.Top = 0

        Me.WP7ButtonRemoveScene.Height = Me.WP7ButtonChangeSurface.Height
        Me.WP7ButtonRemoveScene.Top = Me.WP7ButtonChangeSurface.Bottom + defaultSeperatorSize

        Me.WP7ButtonAddRow.Height = Me.WP7ButtonChangeSurface.Height
        Me.WP7ButtonAddRow.Top = Me.WP7ButtonRemoveScene.Bottom + defaultSeperatorSize

        Me.WP7ButtonRemoveRow.Height = Me.WP7ButtonChangeSurface.Height
        Me.WP7ButtonRemoveRow.Top = Me.WP7ButtonAddRow.Bottom + defaultSeperatorSize

        Me.WP7ButtonRowOrder.Height = Me.WP7ButtonChangeSurface.Height
        Me.WP7ButtonRowOrder.Top = Me.WP7ButtonRemoveRow.Bottom + defaultSeperatorSize

        Me.WP7ButtonChangeSurface.Text = Language.GetLanguageString("ControlButtonSelectSurfaceScene")
        Me.WP7ButtonRemoveScene.Text = Language.GetLanguageString("ControlButtonRemoveScene")
        Me.WP7ButtonAddRow.Text = Language.GetLanguageString("ControlButtonAddRow")
        Me.WP7ButtonRemoveRow.Text = Language.GetLanguageString("ControlButtonRemoveRow")
        Me.WP7ButtonRowOrder.Text = Language.GetLanguageString("ControlButtonRowOrder")

    End Sub

#Region "Properties"

    ''' <summary>
    ''' Setting the background pushes the same colour to every panel, label, side button and
    ''' selector. The paint handler also clears its bitmap with Me.BackColor, so the drawn surface
    ''' matches.
    ''' </summary>
    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.BackColor = value
            Me.PanelEditor.BackColor = value
            Me.PanelTop.BackColor = value
            Me.PanelControls.BackColor = value
            Me.LabelTop.BackColor = value

            Me.WP7ButtonChangeSurface.BackColor = value
            Me.WP7ButtonRemoveScene.BackColor = value
            Me.WP7ButtonAddRow.BackColor = value
            Me.WP7ButtonRemoveRow.BackColor = value
            Me.WP7ButtonRowOrder.BackColor = value

            Me.SelectSurfaceAndScene1.BackColor = value
            Me.SelectRowCount1.BackColor = value
            Me.SelectFunction1.BackColor = value
        End Set
    End Property

    ''' <summary>
    ''' The getter reads only SelectSurfaceAndScene1, while the setter writes all three selectors;
    ''' the value stays consistent only if it is set through this property.
    ''' </summary>
    Public Property BackColorTextbox() As System.Drawing.Color
        Get
            Return Me.SelectSurfaceAndScene1.BackColorTextbox
        End Get
        Set(ByVal value As System.Drawing.Color)
            Me.SelectSurfaceAndScene1.BackColorTextbox = value
            Me.SelectRowCount1.BackColorTextbox = value
            Me.SelectFunction1.BackColorTextbox = value
        End Set
    End Property

    Public Overrides Property ForeColor() As System.Drawing.Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.ForeColor = value
            Me.LabelTop.ForeColor = value

            Me.WP7ButtonChangeSurface.ForeColor = value
            Me.WP7ButtonRemoveScene.ForeColor = value
            Me.WP7ButtonAddRow.ForeColor = value
            Me.WP7ButtonRemoveRow.ForeColor = value
            Me.WP7ButtonRowOrder.ForeColor = value

            Me.SelectSurfaceAndScene1.ForeColor = value
            Me.SelectRowCount1.ForeColor = value
            Me.SelectFunction1.ForeColor = value
        End Set
    End Property

    ''' <summary>
    ''' Read from the first side button only; the setter keeps all five in step.
    ''' </summary>
    Public Property InactiveForeColor() As System.Drawing.Color
        Get
            Return Me.WP7ButtonChangeSurface.InactiveForeColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            Me.WP7ButtonChangeSurface.InactiveForeColor = value
            Me.WP7ButtonRemoveScene.InactiveForeColor = value
            Me.WP7ButtonAddRow.InactiveForeColor = value
            Me.WP7ButtonRemoveRow.InactiveForeColor = value
            Me.WP7ButtonRowOrder.InactiveForeColor = value
        End Set
    End Property

#End Region

#Region "Public Functions To Load And Save Data"

    ''' <summary>
    ''' The getter returns the dialog's working list, which is not the list the caller assigned. The
    ''' setter calls Clear on any surfaces held before. It then stores the result of Copy() for each
    ''' incoming surface, marks every button active and shows surface 0, scene 0. The value must
    ''' contain at least one surface, because element 0 is indexed directly.
    ''' </summary>
    Public Property Surfaces() As List(Of ControlSurface)
        Get
            Return _surfaces
        End Get
        Set(ByVal value As List(Of ControlSurface))

            If _surfaces IsNot Nothing Then
                For Each surface As ControlSurface In _surfaces
                    surface.Clear()
                Next
            End If

            _surfaces = New List(Of ControlSurface)
            For Each surface As ControlSurface In value
                _surfaces.Add(surface.Copy())
            Next

            ' Every button starts active, so all of them are clickable and drawn as active when
            ' editing begins.
            For Each surf As ControlSurface In _surfaces
                For Each scene As ControlScene In surf.Scenes
                    For Each row As ControlRow In scene.Rows
                        For Each button As ControlButton In row.Buttons
                            button.IsActive = True
                        Next
                    Next
                Next
            Next


            ' Always starts on the first surface and first scene, whatever index the incoming data
            ' held.
            _curSurface = 0
            _surfaces(0).CurrentSceneIndex = 0

            SetNormalLabel()
            ' The Remove Scene button is enabled only when surface 0 has more than one scene.
            Me.WP7ButtonRemoveScene.Enabled = CanRemoveScene()

        End Set
    End Property

    ''' <summary>
    ''' Normal accepts button clicks and the side buttons. Every other mode lasts until OK or
    ''' Cancel. RowOrder1 waits for the row to move, and RowOrder2 waits for the row whose position
    ''' it takes.
    ''' </summary>
    Private Enum EditMode
        Normal
        ChangeSurface
        AddRow
        RemoveRow
        RowOrder1
        RowOrder2
        EditButton
    End Enum

    Private _mode As EditMode = EditMode.Normal


    ''' <summary>
    ''' Renders the current scene into a cached off-screen bitmap and copies it to the panel in one
    ''' call. The static locals keep the bitmap and its size between paints. Nothing is drawn until
    ''' Surfaces has been assigned.
    ''' </summary>
    Private Sub PanelControls_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PanelControls.Paint
        Static lastBitmapWidth As Integer = 0
        Static lastBitmapHeight As Integer = 0
        Static controlBitmap As Bitmap = Nothing

        If _surfaces IsNot Nothing Then

            ' The bitmap is rebuilt only on the first paint or when the panel size changes, and
            ' the old one is disposed before it is replaced.
            If controlBitmap Is Nothing OrElse (PanelControls.Width <> lastBitmapWidth OrElse PanelControls.Height <> lastBitmapHeight) Then
                lastBitmapWidth = Me.PanelControls.Width
                lastBitmapHeight = Me.PanelControls.Height

                If controlBitmap IsNot Nothing Then
                    controlBitmap.Dispose()
                End If
                controlBitmap = New Bitmap(lastBitmapWidth, lastBitmapHeight)
            End If

            Dim g As Graphics = Graphics.FromImage(controlBitmap)

            Using backBrush As New SolidBrush(Me.BackColor)
                g.FillRectangle(backBrush, 0, 0, lastBitmapWidth, lastBitmapHeight)
            End Using

            ' The last two flags are opposites: the first is True in every sub-mode and the second
            ' only in Normal, so the surface is drawn differently while an edit mode is active.
            _surfaces(_curSurface).DrawSurface(g, _
                                                   New Rectangle(0, 0, Me.PanelControls.Width, Me.PanelControls.Height), _
                                                   Me._smallDPIFactor, _
                                                   (Me._mode <> EditMode.Normal), _
                                                   (Me._mode = EditMode.Normal))

            g.Dispose()

            e.Graphics.DrawImage(controlBitmap, 0, 0)

        End If
    End Sub

    ''' <summary>
    ''' Hit-tests the click against the current scene of the current surface in a way that depends
    ''' on _mode. Clicks in AddRow, ChangeSurface and EditButton fall through the Select and are
    ''' ignored.
    ''' </summary>
    Private Sub PanelControls_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PanelControls.MouseUp
        If _surfaces IsNot Nothing Then
            Select Case Me._mode
                Case EditMode.Normal
                    Dim clickedButton As ControlButton = Nothing
                    For Each row As ControlRow In _surfaces(_curSurface).CurrentScene.Rows
                        For Each button As ControlButton In row.Buttons
                            If button.ButtonRectangle.Contains(e.X, e.Y) Then
                                clickedButton = button
                                Exit For
                            End If
                        Next
                        ' The inner Exit For leaves only the button loop, so this second check
                        ' stops the row loop at the first button hit.
                        If clickedButton IsNot Nothing Then
                            Exit For
                        End If
                    Next
                    If clickedButton IsNot Nothing Then
                        ChangeButton(clickedButton)
                    End If
                    Exit Select
                ' Removes the first row whose LastRectangle holds the point. The mode stays
                ' RemoveRow, so several rows can be removed one after another until OK returns to
                ' Normal.
                Case EditMode.RemoveRow
                    Dim removeRow As ControlRow = Nothing
                    For Each row As ControlRow In _surfaces(_curSurface).CurrentScene.Rows
                        If row.LastRectangle.Contains(e.X, e.Y) Then
                            removeRow = row
                            Exit For
                        End If
                    Next

                    If removeRow IsNot Nothing Then
                        _surfaces(_curSurface).CurrentScene.Rows.Remove(removeRow)
                        Me.PanelControls.Invalidate()
                    End If
                ' A click that misses every row leaves _moveRow at Nothing and the mode in
                ' RowOrder1.
                Case EditMode.RowOrder1
                    _moveRow = Nothing
                    For Each row As ControlRow In _surfaces(_curSurface).CurrentScene.Rows
                        If row.LastRectangle.Contains(e.X, e.Y) Then
                            _moveRow = row
                            Exit For
                        End If
                    Next

                    If _moveRow IsNot Nothing Then
                        _mode = EditMode.RowOrder2
                        Me.LabelTop.Text = Language.GetLanguageString("ControlMoveRow2")
                    End If
                ' The target index is read before _moveRow is removed, so the moved row lands
                ' after a target below it and before a target above it. With rows A,B,C,D, moving
                ' A onto C gives B,C,A,D, and moving D onto B gives A,D,B,C. Clicking the moved
                ' row itself changes nothing and returns to RowOrder1, and a miss stays in
                ' RowOrder2.
                Case EditMode.RowOrder2
                    Dim target As ControlRow = Nothing

                    For Each row As ControlRow In _surfaces(_curSurface).CurrentScene.Rows
                        If row.LastRectangle.Contains(e.X, e.Y) Then
                            target = row
                            Exit For
                        End If
                    Next

                    If target IsNot Nothing Then
                        If target IsNot _moveRow Then
                            Dim index As Integer = _surfaces(_curSurface).CurrentScene.Rows.IndexOf(target)
                            _surfaces(_curSurface).CurrentScene.Rows.Remove(_moveRow)
                            _surfaces(_curSurface).CurrentScene.Rows.Insert(index, _moveRow)
                            _moveRow = Nothing
                            Me.PanelControls.Invalidate()
                        End If
                        _mode = EditMode.RowOrder1
                        Me.LabelTop.Text = Language.GetLanguageString("ControlMoveRow1")
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' In Normal mode the dialog closes with Cancel and nothing is written to the INI file. In a
    ''' sub-mode, only the pending selector choice is dropped: no row is added, no surface is
    ''' switched and no button is changed.
    ''' </summary>
    Private Sub MenuItemCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemCancel.Click
        If _mode = EditMode.Normal Then
            MyBase.DialogResult = Windows.Forms.DialogResult.Cancel
            MyBase.Close()
        Else
            RestoreNormalMode()
        End If
    End Sub

    ''' <summary>
    ''' In Normal mode, OK writes every surface to Settings.INIControlsPath under a wait cursor and
    ''' closes with OK. In a sub-mode it applies that mode's pending choice and then returns to
    ''' Normal.
    ''' </summary>
    Private Sub MenuItemOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemOK.Click
        Dim sceneToAdd As ControlScene
        Select Case Me._mode
            Case EditMode.Normal
                Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor
                Configuration.SaveSurfacesCollectionToINI(_surfaces, Settings.INIControlsPath)
                Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default

                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()

            Case EditMode.AddRow
                ' The new row is appended at the end of the current scene, with as many buttons as
                ' the row-count selector shows.
                _surfaces(_curSurface).CurrentScene.Rows.Add(New ControlRow(Me.SelectRowCount1.ButtonCount))
                RestoreNormalMode()
            Case EditMode.RemoveRow, EditMode.RowOrder1, EditMode.RowOrder2
                RestoreNormalMode()
            Case EditMode.ChangeSurface
                ' _curSurface is switched first, so the scene check below counts the scenes of the
                ' newly chosen surface.
                _curSurface = Me.SelectSurfaceAndScene1.Surface
                ' A scene index one past the end means "new scene". For example, with scenes 0 to
                ' 2, choosing 3 appends an empty scene, selects index 3 and refreshes the
                ' selector's scene list.
                If Me.SelectSurfaceAndScene1.Scene >= _surfaces(_curSurface).Scenes.Count Then
                    sceneToAdd = New ControlScene()
                    _surfaces(_curSurface).Scenes.Add(sceneToAdd)
                    _surfaces(_curSurface).CurrentSceneIndex = _surfaces(_curSurface).Scenes.Count - 1
                    Me.SelectSurfaceAndScene1.RefreshSurfaceScenes()
                Else
                    _surfaces(_curSurface).CurrentSceneIndex = Me.SelectSurfaceAndScene1.Scene
                End If
                RestoreNormalMode()
            Case EditMode.EditButton
                _mode = EditMode.Normal
                ' The chosen function and parameter are written to the button kept by
                ' ChangeButton, and the button is marked active.
                _curButton.SetButton(Me.SelectFunction1.SelectedFunction, Me.SelectFunction1.SelectedParameter)
                _curButton.IsActive = True
                RestoreNormalMode()
        End Select

    End Sub

    ''' <summary>
    ''' Disables all five side buttons while a sub-mode is active. Their MouseUp handlers check
    ''' Enabled, so clicks on them are then ignored.
    ''' </summary>
    Private Sub SetFalseEnabledStates()
        Me.WP7ButtonAddRow.Enabled = False
        Me.WP7ButtonChangeSurface.Enabled = False
        Me.WP7ButtonRemoveRow.Enabled = False
        Me.WP7ButtonRemoveScene.Enabled = False
        Me.WP7ButtonRowOrder.Enabled = False
    End Sub

    ''' <summary>
    ''' Hides and disables all three selectors and re-enables the side buttons and both menu items.
    ''' RemoveRow and RowOrder had disabled Cancel. The panel is invalidated because the drawing
    ''' flags depend on the mode.
    ''' </summary>
    Private Sub RestoreNormalMode()
        _mode = EditMode.Normal
        SetNormalLabel()

        Me.SelectSurfaceAndScene1.Enabled = False
        Me.SelectSurfaceAndScene1.Visible = False
        Me.SelectRowCount1.Enabled = False
        Me.SelectRowCount1.Visible = False
        Me.SelectFunction1.Enabled = False
        Me.SelectFunction1.Visible = False

        Me.WP7ButtonAddRow.Enabled = True
        Me.WP7ButtonChangeSurface.Enabled = True
        Me.WP7ButtonRemoveRow.Enabled = True
        ' Remove Scene comes back only when the current surface still has more than one scene.
        Me.WP7ButtonRemoveScene.Enabled = CanRemoveScene()
        Me.WP7ButtonRowOrder.Enabled = True

        Me.MenuItemOK.Enabled = True
        Me.MenuItemCancel.Enabled = True

        Me.PanelControls.Invalidate()
    End Sub

    ''' <summary>
    ''' Builds the caption from the surface name and the zero-based CurrentSceneIndex. It does
    ''' nothing until Surfaces has been assigned.
    ''' </summary>
    Private Sub SetNormalLabel()
        If Me._surfaces IsNot Nothing Then
            Dim strSurface As String = String.Empty
            If _curSurface = 0 Then
                strSurface = Language.GetLanguageString("BottomMenuMusic")
            ElseIf _curSurface = 1 Then
                strSurface = Language.GetLanguageString("BottomMenuPodcast")
            Else
                strSurface = Language.GetLanguageString("BottomMenuRadio")
            End If
            Me.LabelTop.Text = Language.GetLanguageString("Surface") & ": " _
                               & strSurface _
                               & ", " _
                               & Language.GetLanguageString("Scene") & ": " _
                               & Me._surfaces(_curSurface).CurrentSceneIndex.ToString
        End If
    End Sub

    ''' <summary>
    ''' Answers the selector's request for the scene count and current scene of a surface. For an
    ''' index outside the list, both ByRef values are left as the caller passed them, and a negative
    ''' current index is reported as 0.
    ''' </summary>
    Public Sub SelectSurfaceAndScene1_SceneCount(ByVal surface As Integer, ByRef currentScene As Integer, ByRef sceneCount As Integer) Handles SelectSurfaceAndScene1.SceneCount
        If surface >= 0 AndAlso surface < _surfaces.Count Then
            sceneCount = _surfaces(surface).Scenes.Count
            currentScene = _surfaces(surface).CurrentSceneIndex
            If currentScene < 0 Then
                currentScene = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only Normal mode enters ChangeSurface, preloading the selector with the surface and scene on
    ''' display. The label keeps the normal caption while the selector is shown.
    ''' </summary>
    Private Sub WP7ButtonChangeSurface_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WP7ButtonChangeSurface.MouseUp
        If Me.WP7ButtonChangeSurface.Enabled Then
            If _mode = EditMode.Normal Then
                Me._mode = EditMode.ChangeSurface
                Me.SetFalseEnabledStates()

                Me.SelectSurfaceAndScene1.Surface = _curSurface
                Me.SelectSurfaceAndScene1.Scene = _surfaces(_curSurface).CurrentSceneIndex

                Me.SelectSurfaceAndScene1.Enabled = True
                Me.SelectSurfaceAndScene1.Visible = True

            End If

            Me.SetNormalLabel()
            Me.PanelControls.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation, with No as the default button, then removes the current scene of the
    ''' current surface.
    ''' </summary>
    Private Sub WP7ButtonRemoveScene_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WP7ButtonRemoveScene.MouseUp
        If Me.WP7ButtonRemoveScene.Enabled AndAlso Me._surfaces IsNot Nothing Then
            If MessageBox.Show(Language.GetLanguageString("ControlDeleteSceneAreYouSure"), _
                               "DalraLin", _
                               MessageBoxButtons.YesNo, _
                               MessageBoxIcon.Question, _
                               MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then

                Dim currentSceneIndex As Integer = _surfaces(_curSurface).CurrentSceneIndex

                _surfaces(_curSurface).Scenes.Remove(_surfaces(_curSurface).CurrentScene)

                ' Moves the index back only when it fell off the end. Removing index 2 of three
                ' scenes selects 1. Removing index 0 keeps 0, which now holds the next scene. The
                ' loop never goes below 0.
                While currentSceneIndex >= _surfaces(_curSurface).Scenes.Count AndAlso currentSceneIndex > 0
                    currentSceneIndex -= 1
                End While

                _surfaces(_curSurface).CurrentSceneIndex = currentSceneIndex

                Me.WP7ButtonRemoveScene.Enabled = Me.CanRemoveScene()

                Me.SelectSurfaceAndScene1.RefreshSurfaceScenes()

                Me.SetNormalLabel()
                ' Refresh repaints at once instead of waiting, as Invalidate would.
                Me.PanelControls.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only shows the row-count selector; the row is created when OK is pressed in AddRow mode.
    ''' </summary>
    Private Sub WP7ButtonAddRow_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WP7ButtonAddRow.MouseUp
        If Me.WP7ButtonAddRow.Enabled AndAlso Me._surfaces IsNot Nothing Then
            If _mode = EditMode.Normal Then
                _mode = EditMode.AddRow
                Me.SetFalseEnabledStates()

                Me.SelectRowCount1.Enabled = True
                Me.SelectRowCount1.Visible = True

                Me.LabelTop.Text = Language.GetLanguageString("ControlButtonAddRow")
            End If

            Me.PanelControls.Invalidate()
        End If

    End Sub

    ''' <summary>
    ''' Cancel is disabled in this mode, so OK is the only way back to Normal. Rows removed here
    ''' stay removed.
    ''' </summary>
    Private Sub WP7ButtonRemoveRow_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WP7ButtonRemoveRow.MouseUp
        If Me.WP7ButtonRemoveRow.Enabled Then
            If _mode = EditMode.Normal Then
                _mode = EditMode.RemoveRow
                Me.SetFalseEnabledStates()

                Me.MenuItemCancel.Enabled = False
                Me.LabelTop.Text = Language.GetLanguageString("ControlRemoveRowTitle")
            End If
            Me.PanelControls.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Enters the two-click move; Cancel is disabled, so OK ends the mode.
    ''' </summary>
    Private Sub WP7ButtonRowOrder_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WP7ButtonRowOrder.MouseUp
        If Me.WP7ButtonRowOrder.Enabled Then
            If _mode = EditMode.Normal Then
                _mode = EditMode.RowOrder1
                Me.SetFalseEnabledStates()

                Me.MenuItemCancel.Enabled = False
                Me.LabelTop.Text = Language.GetLanguageString("ControlMoveRow1")
            End If
            Me.PanelControls.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' True only when the current surface has more than one scene, so the Remove Scene button can
    ''' never empty a surface. It is False before Surfaces is assigned.
    ''' </summary>
    Private Function CanRemoveScene() As Boolean
        If Me._surfaces IsNot Nothing Then
            Return (Me._surfaces(Me._curSurface).Scenes.Count > 1)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Enters EditButton mode for the clicked button, preloads the function selector with the
    ''' button's current function and parameter, and disables the side buttons inline. Both menu
    ''' items stay enabled, so Cancel can abandon the edit.
    ''' </summary>
    Private Sub ChangeButton(ByRef bt As ControlButton)
        Me._mode = EditMode.EditButton
        Me._curButton = bt
        Me.SelectFunction1.SelectedFunction = bt.FunctionIndex
        Me.SelectFunction1.SelectedParameter = bt.FunctionParameter

        Me.SelectFunction1.Enabled = True
        Me.SelectFunction1.Visible = True

        Me.WP7ButtonAddRow.Enabled = False
        Me.WP7ButtonChangeSurface.Enabled = False
        Me.WP7ButtonRemoveRow.Enabled = False
        Me.WP7ButtonRemoveScene.Enabled = False
        Me.WP7ButtonRowOrder.Enabled = False
    End Sub

#End Region

End Class
