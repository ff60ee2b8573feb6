''' <summary>
''' User control for choosing one of three localized surfaces and a scene on that surface. The
''' control holds no scene data itself. Whenever the surface selection changes, RefreshSurfaceScenes
''' raises SceneCount so the host can supply the scene count and the current scene, and then
''' rebuilds the scene list from them. The colour properties push colours onto the labels and combo
''' boxes. Surface and Scene expose the selected indexes.
''' </summary>
Public Class SelectSurfaceAndScene
    ''' <summary>
    ''' Handlers answer through the ByRef arguments by setting the scene to select and the number of
    ''' scenes the surface has. With no handler attached, both values stay 0.
    ''' </summary>
    Public Event SceneCount(ByVal surface As Integer, ByRef currentScene As Integer, ByRef sceneCount As Integer)
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        Me.ComboBoxSurface.Items.Add(Language.GetLanguageString("BottomMenuMusic"))
        Me.ComboBoxSurface.Items.Add(Language.GetLanguageString("BottomMenuPodcast"))
        Me.ComboBoxSurface.Items.Add(Language.GetLanguageString("BottomMenuRadio"))
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.LabelWhichSurface.Text = Language.GetLanguageString("Surface") & ":"
        Me.LabelScene.Text = Language.GetLanguageString("Scene") & ":"
    End Sub

    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.BackColor = value
            LabelScene.BackColor = value
            LabelWhichSurface.BackColor = value
        End Set
    End Property
    Public Property BackColorTextbox() As Color
        Get
            Return ComboBoxScene.BackColor
        End Get
        Set(ByVal value As Color)
            ComboBoxScene.BackColor = value
            ComboBoxSurface.BackColor = value
        End Set
    End Property
    Public Overrides Property ForeColor() As System.Drawing.Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.ForeColor = value
            LabelScene.ForeColor = value
            LabelWhichSurface.ForeColor = value
        End Set
    End Property

    Private Sub ComboBoxSurface_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxSurface.SelectedIndexChanged
        RefreshSurfaceScenes()
    End Sub

    Public Sub RefreshSurfaceScenes()
        If Me.ComboBoxSurface.SelectedIndex > -1 Then
            Dim currentSurface As Integer = Me.ComboBoxSurface.SelectedIndex
            Dim currentScene As Integer = 0
            Dim iSceneCount As Integer = 0


            RaiseEvent SceneCount(currentSurface, currentScene, iSceneCount)

            Me.ComboBoxScene.Items.Clear()
            Dim i As Integer = 0
            ' With a count of 0 the loop adds nothing, so the list holds only the add entry.
            For i = 0 To iSceneCount - 1
                Me.ComboBoxScene.Items.Add(i.ToString)
            Next
            ' The add entry follows the numbered scenes, so its index equals the scene count. For
            ' example, 3 scenes give the entries 0, 1, 2 and then the add entry at index 3.
            Me.ComboBoxScene.Items.Add(Language.GetLanguageString("ControlAddScene"))
            ' The returned currentScene must lie between 0 and the scene count, and a value equal
            ' to the count selects the add entry.
            Me.ComboBoxScene.SelectedIndex = currentScene
        End If
    End Sub

    Public Property Surface() As Integer
        Get
            Return Me.ComboBoxSurface.SelectedIndex
        End Get
        Set(ByVal value As Integer)
            ' Out-of-range values are ignored. A changed index raises SelectedIndexChanged, which
            ' rebuilds the scene list through RefreshSurfaceScenes.
            If value >= 0 AndAlso value <= Me.ComboBoxSurface.Items.Count - 1 Then
                Me.ComboBoxSurface.SelectedIndex = value
            End If
        End Set
    End Property

    Public Property Scene() As Integer
        Get
            Return Me.ComboBoxScene.SelectedIndex
        End Get
        Set(ByVal value As Integer)
            If value >= 0 AndAlso value <= Me.ComboBoxScene.Items.Count - 1 Then
                Me.ComboBoxScene.SelectedIndex = value
            End If
        End Set
    End Property
End Class
