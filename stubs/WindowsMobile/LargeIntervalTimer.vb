' Stand-in for OpenNETCF.WindowsCE.LargeIntervalTimer, a timer for intervals of minutes and hours.
' Tick comes on a thread-pool thread Interval after Enabled turns True (or after Interval changes
' while enabled), then every Interval; with OneShot it comes once and Enabled turns False. A Tick
' handler may change Enabled and Interval.

Namespace OpenNETCF.WindowsCE

    Public Class LargeIntervalTimer
        Private ReadOnly _lock As New Object
        Private _timer As System.Threading.Timer
        ' Counts restarts, so that a tick of a timer already replaced is dropped.
        Private _generation As Integer
        Private _enabled As Boolean
        Private _interval As TimeSpan
        Private _oneShot As Boolean

        Public Event Tick As EventHandler

        Public Property OneShot As Boolean
            Get
                SyncLock _lock
                    Return _oneShot
                End SyncLock
            End Get
            Set(ByVal value As Boolean)
                SyncLock _lock
                    _oneShot = value
                End SyncLock
            End Set
        End Property

        Public Property Interval As TimeSpan
            Get
                SyncLock _lock
                    Return _interval
                End SyncLock
            End Get
            Set(ByVal value As TimeSpan)
                SyncLock _lock
                    _interval = value
                    If _enabled Then Restart()
                End SyncLock
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                SyncLock _lock
                    Return _enabled
                End SyncLock
            End Get
            Set(ByVal value As Boolean)
                SyncLock _lock
                    If value <> _enabled Then
                        _enabled = value
                        Restart()
                    End If
                End SyncLock
            End Set
        End Property

        ' Called with _lock held.
        Private Sub Restart()
            _generation += 1
            If _timer IsNot Nothing Then
                _timer.Dispose()
                _timer = Nothing
            End If
            If _enabled Then
                Dim period As TimeSpan = If(_oneShot, Timeout.InfiniteTimeSpan, _interval)
                _timer = New System.Threading.Timer(AddressOf Fire, _generation, _interval, period)
            End If
        End Sub

        Private Sub Fire(ByVal generation As Object)
            SyncLock _lock
                If CInt(generation) <> _generation OrElse Not _enabled Then Return
                If _oneShot Then
                    _enabled = False
                    Restart()
                End If
            End SyncLock
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace
