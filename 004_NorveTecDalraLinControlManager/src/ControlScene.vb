''' <summary>
''' Stacks its rows from the bottom of the target rectangle upwards, one fixed-height band per row.
''' Clear and Copy pass down to each row.
''' </summary>
Public Class ControlScene

    Private _Rows As New List(Of ControlRow)

    Public ReadOnly Property Rows() As List(Of ControlRow)
        Get
            Return _Rows
        End Get
    End Property

    Public Sub DrawScene(ByVal g As Graphics, ByVal rect As Rectangle, ByVal dpifactor As Single, Optional ByVal drawRowOutline As Boolean = False, Optional ByVal drawButtonOutline As Boolean = False)
        ' With dpifactor 1.5 each row is 180 pixels. For a rect bottom of 600, the first row spans
        ' y 420 to 600 and the second spans 240 to 420.
        Dim rheight As Integer = 120 * dpifactor
        Dim r As New Rectangle(rect.X, rect.Bottom - rheight, rect.Width, rheight)
        For Each row As ControlRow In _Rows
            row.DrawRow(g, r, dpifactor, drawRowOutline, drawButtonOutline)
            r = New Rectangle(rect.X, r.Top - rheight, rect.Width, rheight)
        Next
        If drawRowOutline OrElse drawButtonOutline Then
            ' After the loop, r sits one band above the last row drawn, so adding rheight gives
            ' the top of the stack.
            Dim fullRect As New Rectangle(rect.X, r.Y + rheight, rect.Width - 1, rheight * _Rows.Count - 1)
            g.DrawRectangle(ControlButton.OutlinePen, fullRect)
        End If
    End Sub

    Public Sub Clear()
        For Each r As ControlRow In _Rows : r.Clear() : Next
        _Rows.Clear()
    End Sub

    Public Function Copy() As ControlScene
        Dim result As New ControlScene
        For Each r As ControlRow In _Rows : result.Rows.Add(r.Copy) : Next
        Return result
    End Function

End Class
