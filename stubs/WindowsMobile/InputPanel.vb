' Stand-in for Microsoft.WindowsCE.Forms.InputPanel, the device's soft keyboard. There is no soft
' keyboard here: Enabled records whether the program wants it shown and raises EnabledChanged when
' that changes; Bounds is where the device's panel sits, the bottom 80 pixels of the primary
' screen, across its width.

Namespace Microsoft.WindowsCE.Forms

    Public Class InputPanel
        Inherits System.ComponentModel.Component

        Private Const PanelHeight As Integer = 80

        Private _enabled As Boolean

        Public Event EnabledChanged As EventHandler

        Public Sub New()
        End Sub

        Public Sub New(ByVal container As System.ComponentModel.IContainer)
            container.Add(Me)
        End Sub

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                If value <> _enabled Then
                    _enabled = value
                    RaiseEvent EnabledChanged(Me, EventArgs.Empty)
                End If
            End Set
        End Property

        Public ReadOnly Property Bounds As Rectangle
            Get
                Dim screen As Rectangle = System.Windows.Forms.Screen.PrimaryScreen.Bounds
                Return New Rectangle(screen.Left, screen.Bottom - PanelHeight, screen.Width, PanelHeight)
            End Get
        End Property
    End Class

End Namespace
