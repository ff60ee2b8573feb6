''' <summary>
''' Holds a horizontal row of buttons, draws them side by side at equal widths and remembers the
''' last rectangle it was drawn into. Clear and Copy pass down to each button, so a row owns its
''' buttons.
''' </summary>
Public Class ControlRow

    Private _buttons As New List(Of ControlButton)
    Private _lastRectangle As Rectangle = Rectangle.Empty

    Public Sub New()
    End Sub

    Public Sub New(ByVal emptyButtonCount As Integer)
        For i As Integer = 0 To emptyButtonCount - 1 : _buttons.Add(New ControlButton(0, 0)) : Next
    End Sub

    Public ReadOnly Property Buttons() As List(Of ControlButton)
        Get
            Return _buttons
        End Get
    End Property

    Public ReadOnly Property LastRectangle() As Rectangle
        Get
            Return _lastRectangle
        End Get
    End Property

    Public Sub DrawRow(ByVal g As Graphics, ByVal rect As Rectangle, ByVal dpiFactor As Single, Optional ByVal drawRowOutline As Boolean = False, Optional ByVal drawButtonOutline As Boolean = False)
        If _buttons.Count > 0 Then
            ' The / operator returns a Double, which is rounded to Integer. A width of 1000 with 3
            ' buttons gives w 333 and places the buttons at x 0, 333 and 666.
            Dim w As Integer = rect.Width / _buttons.Count
            Dim r As Rectangle
            For i As Integer = 0 To _buttons.Count - 1
                r = New Rectangle(w * i, rect.Y, w, rect.Height)
                _buttons(i).DrawButton(g, r, dpiFactor, drawButtonOutline)
            Next
            If drawRowOutline Then g.DrawRectangle(ControlButton.OutlinePen, rect)
            ' Set only when the row has buttons, so an empty row keeps its previous rectangle.
            _lastRectangle = rect
        End If
    End Sub

    Public Sub Clear()
        For Each b As ControlButton In _buttons : b.Clear() : Next
        _buttons.Clear()
    End Sub

    Public Function Copy() As ControlRow
        Dim result As New ControlRow
        For Each b As ControlButton In _buttons : result.Buttons.Add(b.Copy) : Next
        Return result
    End Function

End Class
