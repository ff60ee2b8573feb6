' Stand-in for Microsoft.WindowsCE.Forms.Message and MessageWindow, the device's window messages
' between programs: the player (006) sends them, the engine stand-in (stubs/APEngine) is a window.
'
' The link. A MessageWindow is a "window" that another process finds and sends messages to:
' - it listens on a loopback TCP port, which is its handle, and registers itself in the file
'   <dir>/<class>@<title>.window holding "<port> <pid>"; <dir> is $TMPDIR (else $TMP, $TEMP,
'   /tmp) + "/dalralin-windows-<uid>", and every byte of class and title but A-Z a-z 0-9 is
'   written %XX. stubs/coredll's FindWindow reads the same file and returns the port;
' - SendMessage connects to 127.0.0.1:<handle> (one connection kept per handle), sends the message
'   and returns once the window has handled it, as on the device; a window that is gone takes
'   nothing;
' - the two processes share one registry key on the device, HKCU\Software\NorveTec\DalraLin\Audio
'   Engine, but Mono's registry is per process, so the link carries its values: before each
'   message the sender passes on the values that differ from what the link last carried (all of
'   them on a new connection), and the window passes on each value it writes with
'   SetLinkedValue, in order, at once. The other side writes them into its own registry and
'   tells its RegistryState objects of each write.
' Frames, both ways, through BinaryWriter: V name kind(1 DWord, 2 String) value; M msg wParam lParam
' (to the window); R (from the window: handled).
Imports System.Net
Imports System.Net.Sockets

Namespace Microsoft.WindowsCE.Forms

    Public Structure Message
        Public Property HWnd As IntPtr
        Public Property Msg As Integer
        Public Property WParam As IntPtr
        Public Property LParam As IntPtr
    End Structure

    Public Class MessageWindow
        Implements IDisposable

        Private ReadOnly _listener As TcpListener
        Private ReadOnly _windowFile As String
        Private ReadOnly _connections As New List(Of LinkConnection)
        Private ReadOnly _wndProcLock As New Object
        Friend ReadOnly Handle As IntPtr

        ''' <summary>
        ''' The device's MessageWindow takes no names; here they are the class and title that
        ''' FindWindow looks for.
        ''' </summary>
        Public Sub New(ByVal className As String, ByVal windowName As String)
            _listener = New TcpListener(IPAddress.Loopback, 0)
            _listener.Start()
            Dim port As Integer = CType(_listener.LocalEndpoint, IPEndPoint).Port
            Handle = New IntPtr(port)
            _windowFile = WindowLink.WindowFile(className, windowName)
            WindowLink.Register(_windowFile, port)
            Dim t As New Thread(AddressOf AcceptLoop)
            t.IsBackground = True
            t.Start()
        End Sub

        ''' <summary>
        ''' Called on the link's thread of the sender, one message at a time.
        ''' </summary>
        Protected Overridable Sub WndProc(ByRef m As Message)
        End Sub

        Friend Sub Dispatch(ByRef m As Message)
            SyncLock _wndProcLock
                WndProc(m)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Writes a value (Integer or String) of the shared key into this process's registry and
        ''' carries it to every process linked to this window, in the order written.
        ''' </summary>
        Public Sub SetLinkedValue(ByVal valueName As String, ByVal value As Object)
            SyncLock _connections
                WindowLink.WriteLocal(valueName, value)
                For Each c As LinkConnection In _connections
                    c.SendValue(valueName, value)
                Next
            End SyncLock
        End Sub

        Public Shared Sub SendMessage(ByRef m As Message)
            Dim c As LinkConnection = WindowLink.Connect(m.HWnd)
            If c IsNot Nothing Then c.Send(m)
        End Sub

        Private Sub AcceptLoop()
            Try
                Do
                    Dim client As TcpClient = _listener.AcceptTcpClient()
                    Dim c As New LinkConnection(client, Me)
                    ' Listed before it reads, so that what the first message writes reaches it.
                    SyncLock _connections
                        _connections.RemoveAll(Function(x) x.Closed)
                        _connections.Add(c)
                    End SyncLock
                    c.Start()
                Loop
            Catch ex As SocketException
                ' Dispose stopped the listener.
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        ''' <summary>
        ''' The window is no longer found; links already made stay until the process ends.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _listener.Stop()
            WindowLink.Unregister(_windowFile)
        End Sub
    End Class

    Friend Module WindowLink
        Friend Const LinkedKey As String = "Software\NorveTec\DalraLin\Audio Engine"

        Private ReadOnly _senders As New Dictionary(Of Integer, LinkConnection)
        Private ReadOnly _registryLock As New Object
        Private _key As RegistryKey

        Private Declare Function getuid Lib "libc" () As UInteger

        Friend Function WindowFile(ByVal className As String, ByVal windowName As String) As String
            Dim tmp As String = Nothing
            For Each name As String In {"TMPDIR", "TMP", "TEMP"}
                tmp = Environment.GetEnvironmentVariable(name)
                If Not String.IsNullOrEmpty(tmp) Then Exit For
            Next
            If String.IsNullOrEmpty(tmp) Then tmp = "/tmp"
            Return Path.Combine(tmp, "dalralin-windows-" & getuid().ToString(), Escape(className) & "@" & Escape(windowName) & ".window")
        End Function

        Private Function Escape(ByVal s As String) As String
            Dim sb As New Text.StringBuilder
            For Each b As Byte In Text.Encoding.UTF8.GetBytes(If(s, ""))
                Dim c As Char = ChrW(b)
                If (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "0"c AndAlso c <= "9"c) Then
                    sb.Append(c)
                Else
                    sb.Append("%"c).Append(b.ToString("X2"))
                End If
            Next
            Return sb.ToString()
        End Function

        Friend Sub Register(ByVal windowFile As String, ByVal port As Integer)
            Directory.CreateDirectory(Path.GetDirectoryName(windowFile))
            Dim pid As Integer = Process.GetCurrentProcess().Id
            ' Written aside and moved in, so that FindWindow never reads half a file.
            Dim temp As String = windowFile & "." & pid.ToString() & ".tmp"
            File.WriteAllText(temp, port.ToString() & " " & pid.ToString() & vbLf)
            If File.Exists(windowFile) Then File.Delete(windowFile)
            File.Move(temp, windowFile)
        End Sub

        Friend Sub Unregister(ByVal windowFile As String)
            File.Delete(windowFile)
        End Sub

        ''' <summary>
        ''' The link to the window with this handle, made if there is none; Nothing when no
        ''' window listens there.
        ''' </summary>
        Friend Function Connect(ByVal hwnd As IntPtr) As LinkConnection
            Dim port As Long = hwnd.ToInt64()
            If port <= 0 OrElse port > 65535 Then Return Nothing
            SyncLock _senders
                Dim c As LinkConnection = Nothing
                If _senders.TryGetValue(CInt(port), c) AndAlso Not c.Closed Then Return c
                _senders.Remove(CInt(port))
                Dim client As New TcpClient()
                Try
                    client.Connect(IPAddress.Loopback, CInt(port))
                Catch ex As SocketException
                    client.Close()
                    Return Nothing
                End Try
                c = New LinkConnection(client, Nothing)
                c.Start()
                _senders(CInt(port)) = c
                Return c
            End SyncLock
        End Function

        ' One key object is kept: Mono reloads a key from its file once every object on it closes.
        Private Function SharedKey() As RegistryKey
            If _key Is Nothing Then _key = Registry.CurrentUser.CreateSubKey(LinkedKey)
            Return _key
        End Function

        Friend Sub WriteLocal(ByVal valueName As String, ByVal value As Object)
            SyncLock _registryLock
                If TypeOf value Is Integer Then
                    SharedKey().SetValue(valueName, value, RegistryValueKind.DWord)
                Else
                    SharedKey().SetValue(valueName, CStr(value), RegistryValueKind.String)
                End If
            End SyncLock
            Microsoft.WindowsMobile.Status.RegistryState.Wrote(LinkedKey, valueName, value)
        End Sub

        ''' <summary>
        ''' The Integer and String values of the shared key in this process's registry.
        ''' </summary>
        Friend Function ReadLocal() As Dictionary(Of String, Object)
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            SyncLock _registryLock
                Dim k As RegistryKey = SharedKey()
                For Each name As String In k.GetValueNames()
                    Dim v As Object = k.GetValue(name)
                    If TypeOf v Is Integer OrElse TypeOf v Is String Then values(name) = v
                Next
            End SyncLock
            Return values
        End Function
    End Module

    ''' <summary>
    ''' One connection between a sender and a window; see the top of the file.
    ''' </summary>
    Friend NotInheritable Class LinkConnection
        Private Const FrameValue As Byte = 86 ' V
        Private Const FrameMessage As Byte = 77 ' M
        Private Const FrameReply As Byte = 82 ' R
        Private Const KindDWord As Byte = 1
        Private Const KindString As Byte = 2

        Private ReadOnly _client As TcpClient
        Private ReadOnly _writer As BinaryWriter
        Private ReadOnly _window As MessageWindow
        ' What the link last carried, either way, a value name.
        Private ReadOnly _known As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _state As New Object
        Private ReadOnly _writeLock As New Object
        Private ReadOnly _sendLock As New Object
        Private _replies As Integer
        Private _closed As Boolean

        ''' <param name="window">The window on its side; Nothing on the sender's.</param>
        Friend Sub New(ByVal client As TcpClient, ByVal window As MessageWindow)
            _client = client
            _client.NoDelay = True
            _window = window
            _writer = New BinaryWriter(client.GetStream(), Text.Encoding.UTF8)
        End Sub

        Friend Sub Start()
            Dim t As New Thread(AddressOf ReadLoop)
            t.IsBackground = True
            t.Start()
        End Sub

        Friend ReadOnly Property Closed As Boolean
            Get
                SyncLock _state
                    Return _closed
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' The sender's side: the values changed since the link last carried them, then the
        ''' message; returns once the window has handled it or is gone.
        ''' </summary>
        Friend Sub Send(ByRef m As Message)
            SyncLock _sendLock
                Dim changed As New List(Of KeyValuePair(Of String, Object))
                Dim before As Integer
                SyncLock _state
                    If _closed Then Return
                    before = _replies
                    For Each kv As KeyValuePair(Of String, Object) In WindowLink.ReadLocal()
                        Dim known As Object = Nothing
                        If Not _known.TryGetValue(kv.Key, known) OrElse Not Object.Equals(known, kv.Value) Then
                            _known(kv.Key) = kv.Value
                            changed.Add(kv)
                        End If
                    Next
                End SyncLock
                Try
                    SyncLock _writeLock
                        For Each kv As KeyValuePair(Of String, Object) In changed
                            WriteValue(kv.Key, kv.Value)
                        Next
                        _writer.Write(FrameMessage)
                        _writer.Write(m.Msg)
                        _writer.Write(m.WParam.ToInt64())
                        _writer.Write(m.LParam.ToInt64())
                        _writer.Flush()
                    End SyncLock
                Catch ex As IOException
                    Close()
                Catch ex As ObjectDisposedException
                    Close()
                End Try
                SyncLock _state
                    While Not _closed AndAlso _replies = before
                        Monitor.Wait(_state)
                    End While
                End SyncLock
            End SyncLock
        End Sub

        ''' <summary>
        ''' The window's side: one value it wrote.
        ''' </summary>
        Friend Sub SendValue(ByVal valueName As String, ByVal value As Object)
            SyncLock _state
                If _closed Then Return
                _known(valueName) = value
            End SyncLock
            Try
                SyncLock _writeLock
                    WriteValue(valueName, value)
                    _writer.Flush()
                End SyncLock
            Catch ex As IOException
                Close()
            Catch ex As ObjectDisposedException
                Close()
            End Try
        End Sub

        Private Sub WriteValue(ByVal valueName As String, ByVal value As Object)
            _writer.Write(FrameValue)
            _writer.Write(valueName)
            If TypeOf value Is Integer Then
                _writer.Write(KindDWord)
                _writer.Write(CInt(value))
            Else
                _writer.Write(KindString)
                _writer.Write(CStr(value))
            End If
        End Sub

        Private Sub ReadLoop()
            Try
                Dim reader As New BinaryReader(_client.GetStream(), Text.Encoding.UTF8)
                Do
                    Select Case reader.ReadByte()
                        Case FrameValue
                            Dim valueName As String = reader.ReadString()
                            Dim value As Object
                            If reader.ReadByte() = KindDWord Then
                                value = reader.ReadInt32()
                            Else
                                value = reader.ReadString()
                            End If
                            SyncLock _state
                                _known(valueName) = value
                                WindowLink.WriteLocal(valueName, value)
                            End SyncLock
                        Case FrameMessage
                            Dim m As New Message
                            m.HWnd = _window.Handle
                            m.Msg = reader.ReadInt32()
                            m.WParam = New IntPtr(reader.ReadInt64())
                            m.LParam = New IntPtr(reader.ReadInt64())
                            _window.Dispatch(m)
                            SyncLock _writeLock
                                _writer.Write(FrameReply)
                                _writer.Flush()
                            End SyncLock
                        Case FrameReply
                            SyncLock _state
                                _replies += 1
                                Monitor.PulseAll(_state)
                            End SyncLock
                    End Select
                Loop
            Catch ex As IOException
                ' The other side has gone (EndOfStreamException is one).
            Catch ex As ObjectDisposedException
            End Try
            Close()
        End Sub

        Private Sub Close()
            SyncLock _state
                _closed = True
                Monitor.PulseAll(_state)
            End SyncLock
            _client.Close()
        End Sub
    End Class

End Namespace
