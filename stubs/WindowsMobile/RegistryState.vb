' Stand-in for Microsoft.WindowsMobile.Status.RegistryState, ChangeEventArgs and
' ChangeEventHandler: a registry value watched for changes. Mono's registry sends no change
' notices, so the value is read again every 100 ms on a UI timer, and Changed comes on the thread
' that made the object, through its message loop, as on the device. Values that MessageWindow's
' link writes into this process are told here as they are written, so two quick writes (0, then
' the old value again) still raise Changed twice.

Namespace Microsoft.WindowsMobile.Status

    Public Delegate Sub ChangeEventHandler(ByVal sender As Object, ByVal args As ChangeEventArgs)

    Public Class ChangeEventArgs
        Inherits EventArgs

        Private ReadOnly _newValue As Object

        Friend Sub New(ByVal newValue As Object)
            _newValue = newValue
        End Sub

        Public ReadOnly Property NewValue As Object
            Get
                Return _newValue
            End Get
        End Property
    End Class

    Public Class RegistryState
        Private Const PollInterval As Integer = 100

        Private Shared ReadOnly _watching As New List(Of RegistryState)

        Private ReadOnly _subKeyName As String
        Private ReadOnly _valueName As String
        Private ReadOnly _written As New Queue(Of Object)
        Private WithEvents _timer As New System.Windows.Forms.Timer
        ' Kept once open: Mono reloads a key from its file once every object on it closes.
        Private _key As RegistryKey
        Private _value As Object

        Public Event Changed As ChangeEventHandler

        ''' <param name="key">HKEY_CURRENT_USER\ and the key's path.</param>
        Public Sub New(ByVal key As String, ByVal valueName As String, ByVal trackInMemory As Boolean)
            Dim root As String = Registry.CurrentUser.Name & "\"
            If Not key.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Only keys under " & root & " are watched here: " & key)
            End If
            _subKeyName = key.Substring(root.Length)
            _valueName = valueName
            _value = ReadValue()
            SyncLock _watching
                _watching.Add(Me)
            End SyncLock
            _timer.Interval = PollInterval
            _timer.Enabled = True
        End Sub

        ''' <summary>
        ''' MessageWindow's link wrote this value into HKEY_CURRENT_USER\subKeyName.
        ''' </summary>
        Friend Shared Sub Wrote(ByVal subKeyName As String, ByVal valueName As String, ByVal value As Object)
            SyncLock _watching
                For Each s As RegistryState In _watching
                    If String.Equals(s._subKeyName, subKeyName, StringComparison.OrdinalIgnoreCase) AndAlso
                        String.Equals(s._valueName, valueName, StringComparison.OrdinalIgnoreCase) Then
                        SyncLock s._written
                            s._written.Enqueue(value)
                        End SyncLock
                    End If
                Next
            End SyncLock
        End Sub

        Private Function ReadValue() As Object
            If _key Is Nothing Then _key = Registry.CurrentUser.OpenSubKey(_subKeyName)
            If _key Is Nothing Then Return Nothing
            Return _key.GetValue(_valueName)
        End Function

        Private Sub Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _timer.Tick
            ' One at a time, so that a handler that pumps messages keeps the order.
            Do
                Dim value As Object
                SyncLock _written
                    If _written.Count = 0 Then Exit Do
                    value = _written.Dequeue()
                End SyncLock
                Notify(value)
            Loop
            Notify(ReadValue())
        End Sub

        Private Sub Notify(ByVal value As Object)
            If Not Object.Equals(value, _value) Then
                _value = value
                RaiseEvent Changed(Me, New ChangeEventArgs(value))
            End If
        End Sub
    End Class

End Namespace
