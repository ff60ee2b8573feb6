' Stand-in for OpenNETCF's FileSystemWatcher and its event arguments (named OpenNETCF14.IO by the
' library's monitor), which can't be had here: the members the monitor uses, handed on to
' System.IO.FileSystemWatcher. A folder picked in Settings is stored the device's way, with
' backslashes, and Mono's watcher raises nothing for such a folder; so the folder is watched written
' with "/", and each path is reported with the folder part as it was given, the form in which the scan
' stores the folder's files.

Namespace OpenNETCF14.IO

    Public Delegate Sub FileSystemEventHandler(ByVal sender As Object, ByVal e As FileSystemEventArgs)
    Public Delegate Sub RenamedEventHandler(ByVal sender As Object, ByVal e As RenamedEventArgs)

    Public Class FileSystemEventArgs
        Inherits EventArgs
        Public ReadOnly Property FullPath As String
        Public ReadOnly Property Name As String

        Public Sub New(ByVal fullPath As String, ByVal name As String)
            Me.FullPath = fullPath
            Me.Name = name
        End Sub
    End Class

    Public Class RenamedEventArgs
        Inherits FileSystemEventArgs
        Public ReadOnly Property OldFullPath As String

        Public Sub New(ByVal fullPath As String, ByVal name As String, ByVal oldFullPath As String)
            MyBase.New(fullPath, name)
            Me.OldFullPath = oldFullPath
        End Sub
    End Class

    Public Class FileSystemWatcher
        Implements IDisposable

        ' The folder as it was given.
        Private ReadOnly _path As String
        Private WithEvents _watcher As System.IO.FileSystemWatcher

        Public Event Changed As FileSystemEventHandler
        Public Event Created As FileSystemEventHandler
        Public Event Deleted As FileSystemEventHandler
        Public Event Renamed As RenamedEventHandler

        Public Sub New(ByVal path As String)
            _path = path
            _watcher = New System.IO.FileSystemWatcher(path.Replace("\"c, "/"c))
        End Sub

        Public Sub New(ByVal path As String, ByVal filter As String)
            _path = path
            _watcher = New System.IO.FileSystemWatcher(path.Replace("\"c, "/"c), filter)
        End Sub

        Public Property NotifyFilter As System.IO.NotifyFilters
            Get
                Return _watcher.NotifyFilter
            End Get
            Set(ByVal value As System.IO.NotifyFilters)
                _watcher.NotifyFilter = value
            End Set
        End Property

        Public Property IncludeSubdirectories As Boolean
            Get
                Return _watcher.IncludeSubdirectories
            End Get
            Set(ByVal value As Boolean)
                _watcher.IncludeSubdirectories = value
            End Set
        End Property

        Public Property EnableRaisingEvents As Boolean
            Get
                Return _watcher.EnableRaisingEvents
            End Get
            Set(ByVal value As Boolean)
                _watcher.EnableRaisingEvents = value
            End Set
        End Property

        ''' <summary>
        ''' A path the watcher reports, with its folder part written as the folder was given.
        ''' </summary>
        Private Function AsGiven(ByVal fullPath As String) As String
            Return _path & fullPath.Substring(_watcher.Path.Length)
        End Function

        Private Sub Watcher_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles _watcher.Changed, _watcher.Created, _watcher.Deleted
            Dim args As New FileSystemEventArgs(AsGiven(e.FullPath), e.Name)
            Select Case e.ChangeType
                Case System.IO.WatcherChangeTypes.Created
                    RaiseEvent Created(Me, args)
                Case System.IO.WatcherChangeTypes.Deleted
                    RaiseEvent Deleted(Me, args)
                Case Else
                    RaiseEvent Changed(Me, args)
            End Select
        End Sub

        Private Sub Watcher_Renamed(ByVal sender As Object, ByVal e As System.IO.RenamedEventArgs) Handles _watcher.Renamed
            RaiseEvent Renamed(Me, New RenamedEventArgs(AsGiven(e.FullPath), e.Name, AsGiven(e.OldFullPath)))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _watcher.Dispose()
        End Sub
    End Class

End Namespace
