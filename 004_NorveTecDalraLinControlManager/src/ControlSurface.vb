''' <summary>
''' Keeps a list of scenes and draws only the one chosen by CurrentSceneIndex, where -1 means no
''' scene. Scenes is exposed as a mutable list, so a stored index can outlive the scene it pointed
''' to. For that reason CurrentScene and DrawSurface recheck the bounds before use.
''' </summary>
Public Class ControlSurface

    Private _scenes As New List(Of ControlScene)
    Private _index As Integer = 0
    Private _currentSceneIndex As Integer = -1

    Public ReadOnly Property Scenes() As List(Of ControlScene)
        Get
            Return _scenes
        End Get
    End Property

    Public ReadOnly Property CurrentScene() As ControlScene
        Get
            ' If removing scenes through Scenes has left the index out of range, this returns
            ' Nothing rather than throwing an exception.
            If _currentSceneIndex >= 0 AndAlso _scenes.Count > 0 Then
                Try
                    Return _scenes(_currentSceneIndex)
                Catch ex As ArgumentOutOfRangeException
                End Try
            End If
            Return Nothing
        End Get
    End Property

    Public Property CurrentSceneIndex() As Integer
        Get
            Return _currentSceneIndex
        End Get
        Set(ByVal value As Integer)
            ' Out-of-range values, including any set before scenes are added, become -1 instead of
            ' being stored.
            If value >= 0 AndAlso value < _scenes.Count Then _currentSceneIndex = value Else _currentSceneIndex = -1
        End Set
    End Property

    Public Property Index() As Integer
        Get
            Return _index
        End Get
        Set(ByVal value As Integer)
            _index = value
        End Set
    End Property

    Public Sub DrawSurface(ByVal g As Graphics, ByVal rect As Rectangle, ByVal dpiFactor As Single, Optional ByVal drawRowOutline As Boolean = False, Optional ByVal drawButtonOutline As Boolean = False)
        If _scenes.Count > 0 AndAlso _currentSceneIndex >= 0 AndAlso _currentSceneIndex < _scenes.Count Then
            _scenes(_currentSceneIndex).DrawScene(g, rect, dpiFactor, drawRowOutline, drawButtonOutline)
        End If
    End Sub

    Public Sub Clear()
        For Each s As ControlScene In _scenes : s.Clear() : Next
        _scenes.Clear() : _index = 0 : _currentSceneIndex = -1
    End Sub

    Public Function Copy() As ControlSurface
        Dim result As New ControlSurface
        ' Only the scenes are copied, so the copy starts with Index 0 and no current scene.
        For Each s As ControlScene In _scenes : result.Scenes.Add(s.Copy) : Next
        Return result
    End Function

End Class
