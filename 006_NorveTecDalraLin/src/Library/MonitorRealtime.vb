' Keeps a music library database in step with the disk while the program runs. File system
' watchers on each included folder turn file and folder events into queued work items, and one
' low-priority background thread drains that queue through a single DalraLinDB session. Watcher
' handlers only classify the event, enqueue it under a lock on the queue and start the thread if
' none is running. The thread matches each item's name to an audio or playlist extension map,
' checks it against the included and excluded paths, and then marks, renames or rereads the entry
' or asks for a full scan, reporting progress and errors through events. When the queue runs dry
' the thread ends and a two-second timer starts it again, so items queued while it was ending are
' still handled.
Namespace Library
''' <summary>
''' Owns the watchers, the work queue and the worker thread; the queue is locked on every enqueue,
''' dequeue and de-duplication.
''' </summary>
Public Class MonitorRealtime
    Implements IDisposable

    ''' <summary>
    ''' Armed only when a worker thread ends without a stop request; each tick disables it and
    ''' restarts the thread.
    ''' </summary>
    Private WithEvents TimerRecheckQueues As New Windows.Forms.Timer
    ''' <summary>
    ''' Every watcher built by StartRealtimeMonitor, kept for teardown by KillWatchers; a nonzero
    ''' count also blocks a second start.
    ''' </summary>
    Private _monitoredPathWatchers As New List(Of OpenNETCF14.IO.FileSystemWatcher)
    ''' <summary>
    ''' Shared between watcher callbacks and the worker thread; callers lock on the queue itself.
    ''' </summary>
    Private _itemQueue As New Queue(Of LibraryMonitorRealtimeItem)
    ''' <summary>
    ''' Stop flag read by the worker between items and before each sleep; set by StopRealtimeThread,
    ''' cleared again by StartRealtimeMonitor and by every thread start.
    ''' </summary>
    Private _threadExit As Boolean = False
    ''' <summary>
    ''' Nothing when no worker runs; StartRealtimeThread creates a thread only then, and the worker
    ''' sets it back to Nothing in its Finally block.
    ''' </summary>
    Private _workerThread As System.Threading.Thread = Nothing
    ''' <summary>
    ''' Loaded when monitoring starts and used both to build watcher filters and to classify queued
    ''' items, so they stay fixed until the next start.
    ''' </summary>
    Private _emas As List(Of Settings.AudioExtensionMap) = Nothing
    Private _emps As List(Of Settings.PlaylistExtensionMap) = Nothing
    ''' <summary>
    ''' Holds only the include paths that existed at start; excluded paths are kept as given, with
    ''' no existence check.
    ''' </summary>
    Private _includedPaths As New List(Of String)
    Private _excludedPaths As New List(Of String)

    ''' <summary>
    ''' Every event below is raised only inside WorkerThread, so handlers run on the background
    ''' thread.
    ''' </summary>
    Public Event WriteErrorOnMainThread(ByVal err As String)
    Public Event MonitorUpdateStatusChanged(ByVal isUpdating As Boolean, ByVal path As String)
    ''' <summary>
    ''' Raised with String.Empty as the new name when a file is gone, and with both paths after an
    ''' audio file rename.
    ''' </summary>
    Public Event UpdateManagedPlaylists(ByVal oldFileName As String, ByVal newFileName As String)
    Public Event DoFullScan()

    Public Sub New()
        ' Two seconds between a worker ending and the queue being rechecked.
        TimerRecheckQueues.Interval = 2000
    End Sub

    ''' <summary>
    ''' Does nothing while watchers exist, so changing the path sets needs EndRealtimeMonitor first.
    ''' </summary>
    Public Sub StartRealtimeMonitor(ByVal ipaths As List(Of String), ByVal epaths As List(Of String))
        If Not _monitoredPathWatchers.Count > 0 Then
            _includedPaths.Clear()
            _excludedPaths.Clear()

            For Each ipath As String In ipaths
                ' A missing include path is logged and skipped rather than failing the whole
                ' start; if none remain, no watcher is made, though the lists still hold the new
                ' paths.
                If System.IO.Directory.Exists(ipath) Then
                    _includedPaths.Add(ipath)
                Else
                    ErrorLog.WriteToErrorLog("Unable to start realtime monitor on path [ " & ipath & " ] due to failure with IO.Directory.Exists check.")
                End If
            Next

            _excludedPaths.AddRange(epaths)

            If (_includedPaths.Count > 0) Then
                ' Clears any stop request; the watcher list is empty at this point, so
                ' KillWatchers here mainly disables the recheck timer.
                _threadExit = False
                KillWatchers()
                ' Dropping leftover items keeps events from an earlier session from being applied
                ' against the new path set.
                SyncLock _itemQueue
                    _itemQueue.Clear()
                End SyncLock

                _emas = Settings.GetAudioExtensionMaps
                _emps = Settings.GetPlaylistExtensionMaps

                For Each ipath As String In _includedPaths

                    'Update
                    For Each ema As Settings.AudioExtensionMap In _emas
                        ' One watcher per path and file spec; its Changed events become Updated or
                        ' Deleted items. With N paths, A audio maps and P playlist maps the method
                        ' builds 2×N×(A+P)+N watchers; for example, 2 paths, 3 audio maps and 1
                        ' playlist map give 2×2×4+2 = 18.
                        Dim monitored_path_watcher As New OpenNETCF14.IO.FileSystemWatcher(ipath, ema.FileSpec)
                        monitored_path_watcher.NotifyFilter = System.IO.NotifyFilters.LastWrite Or System.IO.NotifyFilters.FileName
                        monitored_path_watcher.IncludeSubdirectories = True
                        monitored_path_watcher.EnableRaisingEvents = True
                        AddHandler monitored_path_watcher.Changed, AddressOf Fsw_FileModifyChanged
                        _monitoredPathWatchers.Add(monitored_path_watcher)
                    Next

                    For Each emp As Settings.PlaylistExtensionMap In _emps
                        Dim monitored_path_watcher As New OpenNETCF14.IO.FileSystemWatcher(ipath, emp.FileSpec)
                        monitored_path_watcher.NotifyFilter = System.IO.NotifyFilters.LastWrite Or System.IO.NotifyFilters.FileName
                        monitored_path_watcher.IncludeSubdirectories = True
                        monitored_path_watcher.EnableRaisingEvents = True
                        AddHandler monitored_path_watcher.Changed, AddressOf Fsw_FileModifyChanged
                        _monitoredPathWatchers.Add(monitored_path_watcher)
                    Next

                Next

                '--------------------------------------

                For Each ipath As String In _includedPaths

                    'Creation Changes
                    For Each ema As Settings.AudioExtensionMap In _emas
                        ' A second watcher for the same path and spec. Because it also handles
                        ' Changed, one write to an existing file queues both an Updated item and a
                        ' Created item, which DeDupeItemQueue merges.
                        Dim monitored_path_watcher As New OpenNETCF14.IO.FileSystemWatcher(ipath, ema.FileSpec)
                        monitored_path_watcher.NotifyFilter = System.IO.NotifyFilters.LastWrite Or System.IO.NotifyFilters.FileName
                        monitored_path_watcher.IncludeSubdirectories = True
                        monitored_path_watcher.EnableRaisingEvents = True
                        AddHandler monitored_path_watcher.Created, AddressOf Fsw_FileNameChanged
                        AddHandler monitored_path_watcher.Deleted, AddressOf Fsw_FileNameChanged
                        AddHandler monitored_path_watcher.Changed, AddressOf Fsw_FileNameChanged
                        AddHandler monitored_path_watcher.Renamed, AddressOf Fsw_Renamed
                        _monitoredPathWatchers.Add(monitored_path_watcher)
                    Next

                    For Each emp As Settings.PlaylistExtensionMap In _emps
                        Dim monitored_path_watcher As New OpenNETCF14.IO.FileSystemWatcher(ipath, emp.FileSpec)
                        monitored_path_watcher.NotifyFilter = System.IO.NotifyFilters.LastWrite Or System.IO.NotifyFilters.FileName
                        monitored_path_watcher.IncludeSubdirectories = True
                        monitored_path_watcher.EnableRaisingEvents = True
                        AddHandler monitored_path_watcher.Created, AddressOf Fsw_FileNameChanged
                        AddHandler monitored_path_watcher.Deleted, AddressOf Fsw_FileNameChanged
                        AddHandler monitored_path_watcher.Changed, AddressOf Fsw_FileNameChanged
                        AddHandler monitored_path_watcher.Renamed, AddressOf Fsw_Renamed
                        _monitoredPathWatchers.Add(monitored_path_watcher)
                    Next

                Next

                ' One folder watcher per path, filtered to directory names; creating, deleting or
                ' renaming a folder ends up as a FullScan item.
                For Each ipath As String In _includedPaths
                    'Folder Changes
                    Dim monitored_path_watcher_folders As New OpenNETCF14.IO.FileSystemWatcher(ipath)
                    monitored_path_watcher_folders.NotifyFilter = System.IO.NotifyFilters.DirectoryName
                    monitored_path_watcher_folders.IncludeSubdirectories = True
                    monitored_path_watcher_folders.EnableRaisingEvents = True
                    AddHandler monitored_path_watcher_folders.Created, AddressOf Fsw_FolderChanged
                    AddHandler monitored_path_watcher_folders.Deleted, AddressOf Fsw_FolderChanged
                    AddHandler monitored_path_watcher_folders.Renamed, AddressOf Fsw_Renamed
                    _monitoredPathWatchers.Add(monitored_path_watcher_folders)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Registers the thread in Main.MainThreadPool under that list's lock before starting it, and
    ''' the worker removes itself in Finally. Because _threadExit is reset here, any new event after
    ''' StopRealtimeThread starts a fresh worker.
    ''' </summary>
    Private Sub StartRealtimeThread()
        If Me._workerThread Is Nothing Then
            _workerThread = New System.Threading.Thread(AddressOf WorkerThread)
            _workerThread.Name = "WorkerThread"
            ' Lowest priority and background, so the thread yields to other work and does not keep
            ' the process alive.
            _workerThread.Priority = System.Threading.ThreadPriority.Lowest
            _workerThread.IsBackground = True
            _threadExit = False
            SyncLock Main.MainThreadPool
                Main.MainThreadPool.Add(_workerThread)
            End SyncLock
            _workerThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Removes the watchers only; a running worker keeps draining the queue until it is empty or
    ''' StopRealtimeThread is called.
    ''' </summary>
    Public Sub EndRealtimeMonitor()
        KillWatchers()
    End Sub

    Private Sub Fsw_FolderChanged(ByVal sender As Object, ByVal e As OpenNETCF14.IO.FileSystemEventArgs)
        Dim item As New LibraryMonitorRealtimeItem
        ' Any folder create or delete is queued as a full rescan rather than handled file by file.
        item.Action = LibraryMonitorRealtimeItem.ActionType.FullScan
        item.FullPath = e.FullPath
        item.Name = e.Name

        SyncLock _itemQueue
            _itemQueue.Enqueue(item)
        End SyncLock

        StartRealtimeThread()
    End Sub

    Private Sub Fsw_FileNameChanged(ByVal sender As Object, ByVal e As OpenNETCF14.IO.FileSystemEventArgs)
        Dim item As New LibraryMonitorRealtimeItem
        ' Existence at callback time decides the action: a Created or Changed event for a file
        ' that is already gone becomes Deleted, and a Deleted event for a file that is present
        ' again becomes Created.
        If System.IO.File.Exists(e.FullPath) Then
            item.Action = LibraryMonitorRealtimeItem.ActionType.Created
        Else
            item.Action = LibraryMonitorRealtimeItem.ActionType.Deleted
        End If
        item.FullPath = e.FullPath
        item.Name = e.Name

        SyncLock _itemQueue
            _itemQueue.Enqueue(item)
        End SyncLock

        StartRealtimeThread()
    End Sub

    Private Sub Fsw_FileModifyChanged(ByVal sender As Object, ByVal e As OpenNETCF14.IO.FileSystemEventArgs)
        Dim item As New LibraryMonitorRealtimeItem
        ' Same existence test as Fsw_FileNameChanged, but a present file becomes Updated, which
        ' DeDupeItemQueue prefers over Created.
        If System.IO.File.Exists(e.FullPath) Then
            item.Action = LibraryMonitorRealtimeItem.ActionType.Updated
        Else
            item.Action = LibraryMonitorRealtimeItem.ActionType.Deleted
        End If
        item.FullPath = e.FullPath
        item.Name = e.Name

        SyncLock _itemQueue
            _itemQueue.Enqueue(item)
        End SyncLock

        StartRealtimeThread()
    End Sub

    Private Sub Fsw_Renamed(ByVal sender As Object, ByVal e As OpenNETCF14.IO.RenamedEventArgs)
        Dim item As New LibraryMonitorRealtimeItem
        item.OldFullPath = e.OldFullPath
        item.FullPath = e.FullPath
        item.Name = e.Name
        ' A renamed directory queues a full scan; a renamed file keeps both its old and new paths
        ' for the worker.
        If System.IO.Directory.Exists(item.FullPath) Then
            item.Action = LibraryMonitorRealtimeItem.ActionType.FullScan
        Else
            item.Action = LibraryMonitorRealtimeItem.ActionType.Renamed
        End If

        SyncLock _itemQueue
            _itemQueue.Enqueue(item)
        End SyncLock

        StartRealtimeThread()
    End Sub

    ''' <summary>
    ''' Queues a forced reread of one file outside the watchers, and ignores a missing path. As an
    ''' Updated item it skips the database-date check that Created items get.
    ''' </summary>
    Public Sub UpdateFileNow(ByVal filePath As String)
        If System.IO.File.Exists(filePath) Then
            Dim item As New LibraryMonitorRealtimeItem
            item.Action = LibraryMonitorRealtimeItem.ActionType.Updated
            item.FullPath = filePath
            item.Name = System.IO.Path.GetFileName(filePath)
            SyncLock _itemQueue
                _itemQueue.Enqueue(item)
            End SyncLock
            StartRealtimeThread()
        End If
    End Sub

    ''' <summary>
    ''' Only sets the flag: the worker finishes its current item, then skips its sleeps and leaves
    ''' its loops, and the timer will not restart it.
    ''' </summary>
    Public Sub StopRealtimeThread()
        _threadExit = True
    End Sub

    ''' <summary>
    ''' Drains the queue within one database session. The inner loop handles items with a 1 ms
    ''' pause. When the queue empties, the outer loop waits one second and checks again, so events
    ''' arriving close together share the session. Once a full second passes with no new item, the
    ''' thread re-arms the timer and ends.
    ''' </summary>
    Private Sub WorkerThread()
        Try
            If (_itemQueue.Count > 0) AndAlso Not _threadExit Then

                ' One DalraLinDB serves the whole batch and is disposed when the loops end.
                Using mudb As New DalraLinDB
                    While (_itemQueue.Count > 0) AndAlso Not _threadExit
                        While (_itemQueue.Count > 0) AndAlso Not _threadExit
                            Try

                                Dim item As LibraryMonitorRealtimeItem = Nothing
                                SyncLock _itemQueue
                                    item = _itemQueue.Dequeue
                                End SyncLock

                                ' d_include_folder starts True and ends False only for a path
                                ' under an included folder and not under an excluded one, so True
                                ' means the item is out of scope.
                                Dim d_include_folder As Boolean = True
                                If (item IsNot Nothing) AndAlso (item.Action <> LibraryMonitorRealtimeItem.ActionType.None) Then

                                    Dim ema As Settings.AudioExtensionMap = Nothing
                                    Dim emp As Settings.PlaylistExtensionMap = Nothing

                                    ' Cancels queued items equal to this one before handling it,
                                    ' so a file hit by several events is processed once.
                                    DeDupeItemQueue(item)

                                    ' Case-insensitive suffix match on the name. The loop does not
                                    ' stop at the first hit, so the last matching map wins. For
                                    ' example, the name Song.MP3 against extension .mp3: Right
                                    ' gives .MP3, which compares equal when case is ignored.
                                    For Each t_ema As Settings.AudioExtensionMap In _emas
                                        If String.Compare(Microsoft.VisualBasic.Right(item.Name, t_ema.Extension.Length), t_ema.Extension, True) = 0 Then
                                            ema = t_ema
                                        End If
                                    Next

                                    ' Playlist maps are tried only when no audio map matched, so
                                    ' at most one of ema and emp is set.
                                    If ema Is Nothing Then
                                        For Each t_emp As Settings.PlaylistExtensionMap In _emps
                                            If String.Compare(Microsoft.VisualBasic.Right(item.Name, t_emp.Extension.Length), t_emp.Extension, True) = 0 Then
                                                emp = t_emp
                                            End If
                                        Next
                                    End If

                                    If Monitor.IsIncludedPath(item.FullPath, _includedPaths) Then
                                        d_include_folder = False
                                    End If

                                    ' Exclusion is checked after inclusion, so an excluded
                                    ' subfolder of an included path counts as out of scope.
                                    If Monitor.IsExcludedPath(item.FullPath, _excludedPaths) Then
                                        d_include_folder = True
                                    End If

                                    Select Case item.Action
                                        Case LibraryMonitorRealtimeItem.ActionType.Renamed

                                            RaiseEvent MonitorUpdateStatusChanged(True, item.FullPath)

                                            ' New path out of scope: both paths are marked not
                                            ' found instead of being renamed in the database.
                                            If d_include_folder Then
                                                mudb.SetAudioFileNotFoundStatus(item.OldFullPath) = True
                                                mudb.SetAudioFileNotFoundStatus(item.FullPath) = True
                                                Exit Select
                                            End If

                                            ' Same scope test for the old path; a file moved in
                                            ' from outside the included folders is treated as new.
                                            Dim old_folder_include As Boolean = True
                                            If Monitor.IsIncludedPath(item.OldFullPath, _includedPaths) Then
                                                old_folder_include = False
                                            End If

                                            If Monitor.IsExcludedPath(item.OldFullPath, _excludedPaths) Then
                                                old_folder_include = True
                                            End If

                                            ' Old path was out of scope and the name has a known
                                            ' extension: the file is read in fresh at its new
                                            ' path, and no rename is recorded.
                                            If old_folder_include Then
                                                If ema IsNot Nothing OrElse emp IsNot Nothing Then
                                                    Dim err As String = String.Empty
                                                    If ema IsNot Nothing Then
                                                        err = Monitor.UpdateAudioFileInDatabase(item.FullPath, ema, mudb)
                                                    End If
                                                    If emp IsNot Nothing Then
                                                        err = Monitor.UpdatePlaylistFileInDatabase(item.FullPath, emp, mudb)
                                                    End If
                                                    If err.Length > 0 Then
                                                        RaiseEvent WriteErrorOnMainThread(err)
                                                    End If
                                                    Exit Select
                                                End If
                                            End If
                                            ' Neither map matches the new name, for example after
                                            ' a rename to an unsupported extension: the old entry
                                            ' is marked missing as both audio and playlist, and
                                            ' managed playlists are told it is gone.
                                            If ema Is Nothing AndAlso emp Is Nothing Then
                                                mudb.SetAudioFileNotFoundStatus(item.OldFullPath) = True
                                                mudb.SetPlaylistFileNotFoundStatus(item.OldFullPath) = True
                                                RaiseEvent UpdateManagedPlaylists(item.OldFullPath, String.Empty)
                                            ElseIf ema IsNot Nothing Then
                                                ' Moves the existing database entry to the new path
                                                ' so its data is kept, then sets the stored modify
                                                ' date to DalraLinDB.MinimumDateTime before the file
                                                ' is reread.
                                                Dim err As String = mudb.RenameFileDatabaseEntry(item.OldFullPath, item.FullPath)

                                                mudb.SetAudioFileModifyDate(item.FullPath) = DalraLinDB.MinimumDateTime
                                                ' If the rename fails, the old entry is marked
                                                ' missing, and the reread below still adds the new
                                                ' path.
                                                If err.Length > 0 Then
                                                    RaiseEvent WriteErrorOnMainThread(err)
                                                    mudb.SetAudioFileNotFoundStatus(item.OldFullPath) = True
                                                End If

                                                err = Monitor.UpdateAudioFileInDatabase(item.FullPath, ema, mudb)
                                                If err.Length > 0 Then
                                                    RaiseEvent WriteErrorOnMainThread(err)
                                                End If
                                                RaiseEvent UpdateManagedPlaylists(item.OldFullPath, item.FullPath)
                                            Else
                                                ' For a playlist, the file is reread only when the
                                                ' database rename reports an error.
                                                Dim err As String = mudb.RenamePlaylistDatabaseEntry(item.OldFullPath, item.FullPath)
                                                If err.Length > 0 Then
                                                    RaiseEvent WriteErrorOnMainThread(err)
                                                    mudb.SetPlaylistFileNotFoundStatus(item.OldFullPath) = True
                                                    err = Monitor.UpdatePlaylistFileInDatabase(item.FullPath, emp, mudb)
                                                    If err.Length > 0 Then
                                                        RaiseEvent WriteErrorOnMainThread(err)
                                                    End If
                                                End If
                                            End If

                                        Case LibraryMonitorRealtimeItem.ActionType.Deleted
                                            ' The busy status is raised only for known extensions,
                                            ' yet every Deleted item marks entries as not found;
                                            ' nothing is removed from the database.
                                            If ema IsNot Nothing OrElse emp IsNot Nothing Then
                                                RaiseEvent MonitorUpdateStatusChanged(True, item.FullPath)
                                            End If

                                            If ema IsNot Nothing Then
                                                'Delete
                                                mudb.SetAudioFileNotFoundStatus(item.FullPath) = True
                                                RaiseEvent UpdateManagedPlaylists(item.FullPath, String.Empty)
                                            End If

                                            If emp IsNot Nothing Then
                                                'Delete
                                                mudb.SetPlaylistFileNotFoundStatus(item.FullPath) = True
                                            End If

                                            If ema Is Nothing AndAlso emp Is Nothing Then 'not an audio or playlist based file
                                                mudb.SetAudioFileNotFoundStatus(item.FullPath) = True
                                                mudb.SetPlaylistFileNotFoundStatus(item.FullPath) = True
                                                RaiseEvent UpdateManagedPlaylists(item.FullPath, String.Empty)
                                            End If
                                        Case LibraryMonitorRealtimeItem.ActionType.Created, LibraryMonitorRealtimeItem.ActionType.Updated
                                            ' Created and Updated items need an in-scope,
                                            ' existing, non-empty file; a zero-length file is
                                            ' skipped, and a later write to it queues it again.
                                            If Not d_include_folder AndAlso System.IO.File.Exists(item.FullPath) AndAlso New System.IO.FileInfo(item.FullPath).Length > 0 Then
                                                If ema IsNot Nothing Then
                                                    ' An Updated item is always reread. A Created item
                                                    ' is reread only when the database has no modify
                                                    ' date for the path (the lookup returns
                                                    ' Date.MinValue or less), so a file that is already
                                                    ' known is not read twice.
                                                    If item.Action <> LibraryMonitorRealtimeItem.ActionType.Created OrElse mudb.GetAudioFileLastModifyDate(item.FullPath, False) <= Date.MinValue Then
                                                        RaiseEvent MonitorUpdateStatusChanged(True, item.FullPath)

                                                        Dim err As String = Monitor.UpdateAudioFileInDatabase(item.FullPath, ema, mudb)
                                                        If err.Length > 0 Then
                                                            RaiseEvent WriteErrorOnMainThread(err)
                                                        End If
                                                    End If
                                                End If

                                                If emp IsNot Nothing Then
                                                    If item.Action <> LibraryMonitorRealtimeItem.ActionType.Created OrElse mudb.GetPlaylistFileLastModifyDate(item.FullPath, False) <= Date.MinValue Then
                                                        RaiseEvent MonitorUpdateStatusChanged(True, item.FullPath)

                                                        Dim err As String = Monitor.UpdatePlaylistFileInDatabase(item.FullPath, emp, mudb)
                                                        If err.Length > 0 Then
                                                            RaiseEvent WriteErrorOnMainThread(err)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        ' Skipped once a stop has been requested.
                                        Case LibraryMonitorRealtimeItem.ActionType.FullScan
                                            If Not _threadExit Then
                                                RaiseEvent DoFullScan()
                                            End If

                                    End Select
                                End If
                                ' Clears the busy status after every item, including items
                                ' cancelled by DeDupeItemQueue.
                                RaiseEvent MonitorUpdateStatusChanged(False, String.Empty)
                            Catch tae As System.Threading.ThreadAbortException
                                'ok
                                Throw
                            Catch ex As Exception
                                ' A failing item is reported and skipped, and the loop goes on
                                ' with the next one.
                                RaiseEvent WriteErrorOnMainThread("Realtime Monitor Thread :: Processing Item :: " & ex.ToString)
                            End Try

                            ' The 1 ms sleep yields between items unless a stop is pending.
                            If Not _threadExit Then
                                System.Threading.Thread.Sleep(1)
                            End If
                        End While
                        If Not _threadExit Then
                            System.Threading.Thread.Sleep(1000)
                        End If
                    End While
                End Using
            End If
            ' Re-arming the timer covers items enqueued after the loops' last check but before
            ' Finally cleared _workerThread, when StartRealtimeThread would have seen a live
            ' thread and done nothing.
            If Not _threadExit Then
                TimerRecheckQueues.Enabled = True
            End If
        Catch tae As System.Threading.ThreadAbortException
            'exit

        Catch ex As Exception
            RaiseEvent WriteErrorOnMainThread("Realtime Monitor Thread :: " & ex.ToString)
        Finally
            ' Runs on every exit, including aborts, so StartRealtimeThread can create a new thread
            ' next time.
            SyncLock Main.MainThreadPool
                Main.MainThreadPool.Remove(_workerThread)
            End SyncLock
            _workerThread = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Walks the queue under its lock and sets the Action of every item equal to compareItem to
    ''' None, so the worker skips them; what counts as equal is decided by
    ''' LibraryMonitorRealtimeItem.Equals. compareItem has already been dequeued, so it is never
    ''' cancelled itself.
    ''' </summary>
    Private Sub DeDupeItemQueue(ByVal compareItem As LibraryMonitorRealtimeItem)
        SyncLock _itemQueue
            For Each item As LibraryMonitorRealtimeItem In _itemQueue
                If compareItem.Equals(item) Then
                    ' One write to a known file is queued as Created and as Updated: kept, it is
                    ' an update.
                    If compareItem.Action = LibraryMonitorRealtimeItem.ActionType.Created AndAlso item.Action = LibraryMonitorRealtimeItem.ActionType.Updated Then compareItem.Action = item.Action
                    item.Action = LibraryMonitorRealtimeItem.ActionType.None
                End If
            Next
        End SyncLock
    End Sub

    Public ReadOnly Property IsMonitorActive() As Boolean
        Get
            ' True while a worker thread exists or any watcher is registered, so it stays True
            ' after EndRealtimeMonitor until the worker ends.
            Return _workerThread IsNot Nothing Or _monitoredPathWatchers.Count > 0
        End Get
    End Property

    Private Sub KillWatchers()
        ' Stops the timer first so it cannot restart the worker during teardown.
        TimerRecheckQueues.Enabled = False

        For Each fsw As OpenNETCF14.IO.FileSystemWatcher In _monitoredPathWatchers
            ' Events stop before the handlers are removed, so no callback runs against a
            ' half-removed watcher.
            fsw.EnableRaisingEvents = False
            Try
                ' Every handler and event pairing is tried in its own Try, including pairs that
                ' were never attached, so one failure cannot stop the rest and the same code
                ' serves all three kinds of watcher.
                RemoveHandler fsw.Created, AddressOf Fsw_FileNameChanged
            Catch
            End Try
            Try
                RemoveHandler fsw.Changed, AddressOf Fsw_FileNameChanged
            Catch
            End Try
            Try
                RemoveHandler fsw.Deleted, AddressOf Fsw_FileNameChanged
            Catch
            End Try
            Try
                RemoveHandler fsw.Created, AddressOf Fsw_FileModifyChanged
            Catch
            End Try
            Try
                RemoveHandler fsw.Changed, AddressOf Fsw_FileModifyChanged
            Catch
            End Try
            Try
                RemoveHandler fsw.Deleted, AddressOf Fsw_FileModifyChanged
            Catch
            End Try
            Try
                RemoveHandler fsw.Created, AddressOf Fsw_FolderChanged
            Catch
            End Try
            Try
                RemoveHandler fsw.Changed, AddressOf Fsw_FolderChanged
            Catch
            End Try
            Try
                RemoveHandler fsw.Deleted, AddressOf Fsw_FolderChanged
            Catch
            End Try
            Try
                RemoveHandler fsw.Renamed, AddressOf Fsw_Renamed
            Catch
            End Try
            fsw.Dispose()
        Next
        ' An empty list lets StartRealtimeMonitor run again.
        _monitoredPathWatchers.Clear()
    End Sub

    ''' <summary>
    ''' One-shot: the timer is disabled on entry and re-armed only when a worker ends without a stop
    ''' request.
    ''' </summary>
    Private Sub TimerRecheckQueues_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerRecheckQueues.Tick
        TimerRecheckQueues.Enabled = False
        If Not _threadExit Then
            StartRealtimeThread()
        End If
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the first call with disposing set tears down the watchers; later calls just set the
        ' flag again.
        If Not Me.disposedValue Then
            If disposing Then
                EndRealtimeMonitor()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
End Namespace
