' Stand-in for Microsoft.WindowsMobile.Status.SystemState and SystemProperty: the phone's call
' state. There is no phone here; the state is read from PhoneState.txt in the program's folder
' (the AppDomain's base directory):
'   words, in any case, split by spaces, commas or line ends:
'     incoming   a call is ringing            (PhoneIncomingCall)
'     talking    a call is connected          (PhoneCallTalking; SystemProperty.PhoneCall)
'     calling    a call is being placed       (PhoneCallCalling; SystemProperty.PhoneOutgoingCall)
'   an empty or missing file: no call.
' An instance reads the file every half second on a UI timer and raises Changed (NewValue 1 or 0)
' on the thread that made it when its property's value changes; the Shared properties read it now.

Namespace Microsoft.WindowsMobile.Status

    Public Enum SystemProperty
        PhoneIncomingCall
        PhoneCall
        PhoneOutgoingCall
    End Enum

    Public Class SystemState
        Private Const PollInterval As Integer = 500

        Private ReadOnly _property As SystemProperty
        Private WithEvents _timer As New System.Windows.Forms.Timer
        Private _value As Integer

        Public Event Changed As ChangeEventHandler

        Public Sub New(ByVal [property] As SystemProperty, ByVal trackInMemory As Boolean)
            _property = [property]
            _value = CurrentValue()
            _timer.Interval = PollInterval
            _timer.Enabled = True
        End Sub

        Public Shared ReadOnly Property PhoneIncomingCall As Boolean
            Get
                Return HasWord("incoming")
            End Get
        End Property

        Public Shared ReadOnly Property PhoneCallTalking As Boolean
            Get
                Return HasWord("talking")
            End Get
        End Property

        Public Shared ReadOnly Property PhoneCallCalling As Boolean
            Get
                Return HasWord("calling")
            End Get
        End Property

        Private Function CurrentValue() As Integer
            Dim word As String = "incoming"
            If _property = SystemProperty.PhoneCall Then word = "talking"
            If _property = SystemProperty.PhoneOutgoingCall Then word = "calling"
            Return If(HasWord(word), 1, 0)
        End Function

        Private Shared Function HasWord(ByVal word As String) As Boolean
            Dim stateFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PhoneState.txt")
            If Not File.Exists(stateFile) Then Return False
            Dim words As String() = File.ReadAllText(stateFile).Split({" "c, ","c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Return words.Any(Function(w) String.Equals(w, word, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Sub Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _timer.Tick
            Dim value As Integer = CurrentValue()
            If value <> _value Then
                _value = value
                RaiseEvent Changed(Me, New ChangeEventArgs(value))
            End If
        End Sub
    End Class

End Namespace
