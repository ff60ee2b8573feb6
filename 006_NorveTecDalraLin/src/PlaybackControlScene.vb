' Stacks playback control strips as horizontal bands from the bottom of a drawing area upward, and
' keeps a list of such scenes of which only the one at CurrentSceneIndex is drawn. Callers fill
' Scenes and each scene's Strips, set CurrentSceneIndex once the scenes exist, and call
' DrawSceneCollection, which passes the target rectangle down to the chosen scene's strips; Clear
' walks the same chain downward.
Imports Microsoft.VisualBasic
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports MPFE.MobilePrettyGui
Imports System.Collections.Generic

Public Class PlaybackControlScene
    Private _strips As List(Of PlaybackControlStrip) = New List(Of PlaybackControlStrip)
    Private _dpiFactor As Single = 1.0F

    Public Sub New(ByVal newDpiFactor As Single)
        _dpiFactor = newDpiFactor
    End Sub

    Public ReadOnly Property Strips() As List(Of PlaybackControlStrip)
        Get
            Return _strips
        End Get
    End Property

    Public Sub DrawScene(ByVal g As Graphics, ByVal rect As Rectangle)
        ' Converting the Single product to Integer rounds, so a factor of 1.5 gives 180 pixels;
        ' only rect's width and height are used, not its position.
        Dim stripHeight As Integer = (120 * _dpiFactor)
        Dim destRect As Rectangle = New Rectangle(0, rect.Height - stripHeight, rect.Width, stripHeight)
        Dim strip As PlaybackControlStrip

        ' The first strip sits at the bottom and each later one directly above it: with a height
        ' of 480 and a factor of 1, strips start at y 360, 240 and 120.
        For Each strip In _strips
            strip.DrawStrip(g, destRect)
            destRect = New Rectangle(0, destRect.Top - stripHeight, rect.Width, stripHeight)
        Next
    End Sub

    Public Sub Clear()
        Dim strip As PlaybackControlStrip

        For Each strip In _strips
            strip.Clear()
        Next

        _strips.Clear()
    End Sub

End Class

Public Class PlaybackControlSceneCollection
    Private _scenes As List(Of PlaybackControlScene) = New List(Of PlaybackControlScene)
    Private _index As Integer = 0
    Private _currentSceneIndex As Integer = -1

    Public Sub New()

    End Sub

    Public ReadOnly Property Scenes() As List(Of PlaybackControlScene)
        Get
            Return _scenes
        End Get
    End Property

    Public ReadOnly Property CurrentScene() As PlaybackControlScene
        Get
            ' Scenes can be removed through the Scenes list after the index was set, so a stale
            ' index falls into the Try and yields Nothing instead of an exception.
            If _currentSceneIndex >= 0 AndAlso _scenes.Count > 0 Then
                Try
                    Return _scenes(_currentSceneIndex)
                Catch e As ArgumentOutOfRangeException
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
            ' Any out-of-range value, including one set before the scenes are added, becomes -1,
            ' so with three scenes setting 5 leaves no current scene.
            If value >= 0 AndAlso value < _scenes.Count Then
                _currentSceneIndex = value
            Else
                _currentSceneIndex = -1
            End If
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

    Public Sub DrawSceneCollection(ByVal g As Graphics, ByVal rect As Rectangle)
        If _scenes.Count > 0 AndAlso _currentSceneIndex >= 0 AndAlso _currentSceneIndex < _scenes.Count Then
            _scenes(_currentSceneIndex).DrawScene(g, rect)
        End If
    End Sub

    Public Sub Clear()
        Dim scene As PlaybackControlScene

        For Each scene In _scenes
            scene.Clear()
        Next

        _scenes.Clear()
        _index = 0
        _currentSceneIndex = -1
    End Sub

End Class
