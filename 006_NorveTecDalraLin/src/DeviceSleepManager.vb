' Keeps the device awake through coredll power calls. StartPreventDeviceSleep enters unattended
' mode, holds WAV1: at full power, creates a named message queue for power notifications and
' starts a loop thread. That thread reads each notification's flags, tracks whether the screen
' went off or the backlight came on, and resets the system idle timer while the screen is off and
' the manager is not paused. StopPreventDeviceSleep undoes these steps. The pause property only
' drops or restores the WAV1: requirement, and pausing also halts the idle-timer resets. The loop
' thread sits in Main.MainThreadPool while it runs, and log lines are marshalled to the main
' form's thread.
Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class DeviceSleepManager
    Implements IDisposable

#Region "Vars"
    ''' <summary>
    ''' Passed to PowerPolicyNotify with -1 to enter unattended mode and 0 to leave it.
    ''' </summary>
    Private Const PPN_UNATTENDEDMODE As Integer = 3
    ''' <summary>
    ''' These two bits are tested against the flags word of each notification. Unattend is checked
    ''' first, so a message carrying both bits counts as screen off.
    ''' </summary>
    Private Const POWER_STATE_UNATTEND As UInt32 = &H400000
    Private Const POWER_STATE_BACKLIGHTON As UInt32 = &H2000000

    ''' <summary>
    ''' Also reused as the notification mask given to RequestPowerNotifications.
    ''' </summary>
    Private Const POWER_NAME As UInt32 = &H1
    Private Const POWER_FORCE As UInt32 = &H1000

    ''' <summary>
    ''' Field order must match the native queue options layout. dwSize is filled from Marshal.SizeOf
    ''' after the other fields are set.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
Public Structure MsgQOptions
        Public dwSize As UInt32
        Public dwFlags As UInt32
        Public dwMaxMessages As UInt32
        Public cbMaxMessage As UInt32
        Public bReadAccess As Boolean
    End Structure

    Private Enum DevicePowerState
        Unspecified = -1
        D0 = &H0
        D1 = &H1
        D2 = &H2
        D3 = &H3
        D4 = &H4
    End Enum

    ''' <summary>
    ''' Makes the queue name unique per instance, so two managers never share a queue.
    ''' </summary>
    Private _guid As Guid = Guid.NewGuid()
    Private _powerQueue As String = String.Empty
    Private _msgQueueHandle As IntPtr = IntPtr.Zero
    Private _powerNotificationHandle As IntPtr = IntPtr.Zero
    Private _messageLoopThread As Thread = Nothing
    ''' <summary>
    ''' Set to True by the loop thread itself. StopPreventDeviceSleep clears it so the loop ends at
    ''' its next check.
    ''' </summary>
    Private _loopUntil As Boolean = False
    Private _unattendEnabled As Boolean = False
    Private _isPaused As Boolean = False
    ''' <summary>
    ''' Zero means no WAV1: requirement is held. The set and release helpers rely on this so
    ''' repeated calls never double-acquire or double-release.
    ''' </summary>
    Private _hWavPowerReq As IntPtr = System.IntPtr.Zero

#End Region

#Region "P/Invokes"
    Private Declare Function PowerPolicyNotify Lib "coredll.dll" (ByVal dwMessage As Int32, ByVal dwData As Int32) As Boolean

    Private Declare Function RequestPowerNotifications Lib "coredll.dll" (ByVal hMsgQueue As IntPtr, ByVal flags As UInt32) As IntPtr

    Private Declare Function StopPowerNotifications Lib "coredll.dll" (ByVal hHandle As IntPtr) As Int32

    Private Declare Function CreateMsgQueue Lib "coredll.dll" ( _
    ByVal name As String, _
    ByRef options As MsgQOptions) As IntPtr

    Private Declare Function CloseMsgQueue Lib "coredll.dll" (ByVal msgqueue As IntPtr) As Boolean

    Private Declare Function WaitForSingleObject Lib "coredll.dll" (ByVal hHandle As IntPtr, ByVal wait As Int32) As UInt32

    Private Declare Function ReadMsgQueue Lib "coredll.dll" (ByVal msgqueue As IntPtr, ByVal lpBuffer As Byte(), ByVal bufsize As UInt32, ByRef numRead As UInt32, ByVal timeout As Int32, ByRef flags As UInt32) As Boolean

    Private Declare Sub SystemIdleTimerReset Lib "coredll.dll" ()

    Private Declare Function SetPowerRequirement Lib "coredll.dll" ( _
    ByVal pvDevice As String, _
    ByVal DeviceState As Int32, _
    ByVal DeviceFlags As UInt32, _
    ByVal pvSystemState As IntPtr, _
    ByVal Reserved As UInt64) As IntPtr

    Private Declare Function ReleasePowerRequirement Lib "coredll.dll" (ByVal hPowerReq As IntPtr) As UInteger
#End Region

    ''' <summary>
    ''' Does nothing while already started. The salt prefixes the queue name, so "app" gives "app"
    ''' followed by 32 hex digits.
    ''' </summary>
    Public Sub StartPreventDeviceSleep(Optional ByVal msgQueueSalt As String = "")

        If Not _unattendEnabled Then
            _unattendEnabled = True

            WriteErrorOnMainThread("DeviceSleepManager :: StartPreventDeviceSleep")

            PowerPolicyNotify(PPN_UNATTENDEDMODE, -1)

            SetWavDevicePowerRequirement()

            _powerQueue = msgQueueSalt + _guid.ToString("N")

            ' Msg Queue Options
            Dim options As New MsgQOptions()
            options.dwFlags = &H0
            ' With 20 messages of at most 50 bytes, the loop's 50-byte buffer always fits one
            ' message.
            options.dwMaxMessages = 20
            options.cbMaxMessage = 50
            options.bReadAccess = True
            options.dwSize = CType(Marshal.SizeOf(options), UInt32)

            _msgQueueHandle = CreateMsgQueue(_powerQueue, options)

            ' The returned handle is kept so StopPreventDeviceSleep can end the notifications.
            _powerNotificationHandle = RequestPowerNotifications(_msgQueueHandle, POWER_NAME)

            _messageLoopThread = New Thread(AddressOf ThreadMsgQueueLoop)
            _messageLoopThread.Name = "DeviceSleepMessageLoopThread"
            ' The pool is shared, and the loop's Finally block removes this thread under the same
            ' lock.
            SyncLock Main.MainThreadPool
                Main.MainThreadPool.Add(_messageLoopThread)
            End SyncLock
            _messageLoopThread.Start()
        End If

    End Sub

    ''' <summary>
    ''' The flag is cleared first. The abort makes the loop's catch handler call back in here, and
    ''' that re-entry then does nothing. When the loop thread itself fails and calls this, it skips
    ''' aborting itself.
    ''' </summary>
    Public Sub StopPreventDeviceSleep()

        If _unattendEnabled Then
            _unattendEnabled = False

            WriteErrorOnMainThread("DeviceSleepManager :: StopPreventDeviceSleep")

            ' Release info about the Wav device or levels will be stupidly wrong!!!
            ReleaseWavDevicePowerRequirement()

            PowerPolicyNotify(PPN_UNATTENDEDMODE, 0)

            If _messageLoopThread IsNot Nothing Then
                ' Clearing the flag alone would end the loop within one 4-second wait. Abort
                ' interrupts that wait at once.
                _loopUntil = False
                If _messageLoopThread IsNot Thread.CurrentThread Then
                    _messageLoopThread.Abort()
                End If
            End If

            If _powerNotificationHandle <> IntPtr.Zero Then
                StopPowerNotifications(_powerNotificationHandle)
            End If

            If _msgQueueHandle <> IntPtr.Zero Then
                CloseMsgQueue(_msgQueueHandle)
            End If
        End If

    End Sub

    Public Property PausePreventDeviceSleep() As Boolean
        Get
            Return _isPaused
        End Get
        Set(ByVal value As Boolean)
            ' Pausing leaves the loop thread and queue alive.
            _isPaused = value
            If _isPaused Then
                WriteErrorOnMainThread("DeviceSleepManager :: PausePreventDeviceSleep :: Start Pause")
                ReleaseWavDevicePowerRequirement()
            Else
                WriteErrorOnMainThread("DeviceSleepManager :: StopPreventDeviceSleep :: End Pause")
                SetWavDevicePowerRequirement()
            End If
        End Set
    End Property

    Private Sub ThreadMsgQueueLoop()

        Try

            Dim msgQueueBuffer As Byte() = New Byte(49) {}
            Dim flags As UInt32 = 0
            Dim bytesRead As UInt32 = 0
            Dim isScreenOff As Boolean = False

            _loopUntil = True
            While _loopUntil

                ' A return of 0 means the queue has a message. On the 4000 ms timeout the code
                ' still falls through, so the idle timer is reset at least every 4 seconds while
                ' the screen is off.
                If WaitForSingleObject(_msgQueueHandle, 4000) = 0 Then
                    ' The infinite timeout cannot block here, because the wait has just reported a
                    ' message.
                    ReadMsgQueue(_msgQueueHandle, msgQueueBuffer, CType(msgQueueBuffer.Length, UInt32), bytesRead, -1, flags)

                    ' The flags word follows the 4-byte message field, so it starts at byte 4.
                    Dim msg As UInt32 = ConvertByteArray(msgQueueBuffer, 4)

                    If (msg And POWER_STATE_UNATTEND) = POWER_STATE_UNATTEND Then
                        isScreenOff = True
                        WriteErrorOnMainThread("DeviceSleepManager :: ThreadMsgQueueLoop :: Screen Off")
                    ElseIf (msg And POWER_STATE_BACKLIGHTON) = POWER_STATE_BACKLIGHTON Then
                        isScreenOff = False
                        WriteErrorOnMainThread("DeviceSleepManager :: ThreadMsgQueueLoop :: Screen On")
                    End If
                End If

                ' isScreenOff keeps its value across timeouts until a backlight-on notification
                ' arrives.
                If isScreenOff AndAlso Not _isPaused Then
                    SystemIdleTimerReset()
                End If

            End While
        Catch ex As ThreadAbortException
            ' Only the currently registered loop thread tears the manager down.
            If _messageLoopThread Is Thread.CurrentThread Then
                StopPreventDeviceSleep()
            End If

        Catch ex As Exception
            If _messageLoopThread Is Thread.CurrentThread Then
                StopPreventDeviceSleep()
            End If

        Finally
            ' This runs on every exit path, so the pool never keeps a finished loop thread.
            SyncLock Main.MainThreadPool
                Main.MainThreadPool.Remove(Thread.CurrentThread)
            End SyncLock
            If _messageLoopThread Is Thread.CurrentThread Then
                _messageLoopThread = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds a little-endian UInt32 from four bytes. For example, bytes 00 00 40 00 give 64 *
    ''' 65536 = &amp;H400000. The UI literals keep the arithmetic unsigned, and the largest term,
    ''' 255 * 16777216, still fits.
    ''' </summary>
    Private Shared Function ConvertByteArray(ByVal array As Byte(), ByVal offset As Integer) As UInt32
        Dim result As UInt32 = 0

        result += array(offset)
        result += array(offset + 1) * 256UI
        result += array(offset + 2) * 65536UI
        result += array(offset + 3) * 16777216UI


        Return result
    End Function

    Private Sub SetWavDevicePowerRequirement()
        If Me._hWavPowerReq = System.IntPtr.Zero Then
            ' Holds WAV1: in D0. POWER_NAME marks the first argument as a device name, and
            ' POWER_FORCE applies the requirement.
            Me._hWavPowerReq = SetPowerRequirement("WAV1:", DevicePowerState.D0, POWER_NAME Or POWER_FORCE, System.IntPtr.Zero, 0UL)
        End If
    End Sub

    Private Sub ReleaseWavDevicePowerRequirement()
        If Me._hWavPowerReq <> System.IntPtr.Zero Then
            ReleasePowerRequirement(Me._hWavPowerReq)
            Me._hWavPowerReq = System.IntPtr.Zero
        End If
    End Sub

    Public Sub WriteErrorOnMainThread(ByVal err As String)
        If Main.MainFormReference IsNot Nothing AndAlso Settings.PowerManagementDebugLogging Then
            ' Invoke is synchronous, so a background caller waits until the UI thread has written
            ' the log line.
            If Main.MainFormReference.InvokeRequired Then
                Dim del As New WriteErrorOnMainThreadDelegate(AddressOf WriteErrorOnMainThread)
                Main.MainFormReference.Invoke(del, err)
            Else
                ErrorLog.WriteToErrorLog(err)
            End If
        End If
    End Sub

    Private Delegate Sub WriteErrorOnMainThreadDelegate(ByVal err As String)

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Disposing stops prevention through the same guarded path, so calling Dispose
                ' after a manual stop does nothing.
                StopPreventDeviceSleep()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
