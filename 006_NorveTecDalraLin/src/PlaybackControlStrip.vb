' Splits a strip's rectangle into equal-width columns, one per button in list order, and hands
' each column to that button's DrawButton; Clear clears each button before emptying the list.
Imports Microsoft.VisualBasic
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports MPFE.MobilePrettyGui
Imports System.Collections.Generic

Public Class PlaybackControlStrip
    Private _buttons As List(Of PlaybackControlStripButton) = New List(Of PlaybackControlStripButton)

    Public Sub New()

    End Sub

    Public ReadOnly Property Buttons() As List(Of PlaybackControlStripButton)
        Get
            Return _buttons
        End Get
    End Property

    Public Sub DrawStrip(ByVal g As Graphics, ByVal rect As Rectangle)
        If _buttons.Count > 0 Then
            ' VB's / divides as floating point and the Integer conversion rounds, so 480 over 3
            ' buttons gives 160 each, while 100 over 6 gives 17, whose columns together reach 102.
            Dim buttonWidth As Integer = (rect.Width / _buttons.Count)
            Dim destRect As Rectangle
            Dim i As Integer

            For i = 0 To _buttons.Count - 1
                destRect = New Rectangle(buttonWidth * i, rect.Y, buttonWidth, rect.Height)
                _buttons(i).DrawButton(g, destRect)
            Next
        End If
    End Sub

    Public Sub Clear()
        Dim button As PlaybackControlStripButton

        For Each button In _buttons
            button.Clear()
        Next

        _buttons.Clear()
    End Sub

End Class
