Imports System.Threading
Imports System.Data.SqlServerCe
Imports NorveTec.DalraLin.Library
Imports NorveTec.DalraLin.Playlists

''' <summary>
''' The library side of the main form: the scan on start-up and from the menu, the library
''' monitor's reports, the long-press menus of library entries, and the loader that brings
''' album-art thumbnails and missing tags into the lists shown.
''' </summary>
Partial Public Class DalraLinMain

    Private Delegate Sub LibraryMonitorStatusChangedDelegate(ByVal isUpdating As Boolean, ByVal path As String)
    Private Delegate Sub LibraryMonitorUpdateManagedPlaylistsDelegate(ByVal oldFileName As String, ByVal newFileName As String)
    Private Delegate Sub SetLibraryEntryThumbnailDelegate(ByVal le As LibraryEntry, ByVal bmp As Bitmap)

#Region "Scan and monitor"
    ''' <summary>
    ''' One-shot: the full scan on start-up, then the real-time monitor if the settings want it.
    ''' </summary>
    Private Sub TimerStartFullScan_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerStartFullScan.Tick
        TimerStartFullScan.Enabled = False
        _libraryMonitor.RescanMonitoredPaths()
        If Settings.MonitorScannedPathsRealtime Then _libraryMonitor.StartRealtimeMonitor()
    End Sub

    ''' <summary>
    ''' The Library menu's Rescan.
    ''' </summary>
    Private Sub LibraryRescanStart()
        _libraryMonitor.RescanMonitoredPaths()
    End Sub

    ''' <summary>
    ''' The Library menu's Cancel: stops the scan; the real-time monitor goes on if the settings
    ''' want it.
    ''' </summary>
    Private Sub LibraryRescanCancel()
        _libraryRestartScan = False
        _libraryMonitor.StopAllMonitors()
        If Settings.MonitorScannedPathsRealtime Then _libraryMonitor.StartRealtimeMonitor()
    End Sub

    ''' <summary>
    ''' The Library menu's Refresh List: the current menu read again, at the same place.
    ''' </summary>
    Private Sub LibraryRefreshList()
        Dim pos As Integer = PrettyListMiddle.ScrollPosition
        _lmb.RefreshMenu()
        PrettyListMiddle.Items = _lmb.Items
        PrettyListMiddle.ScrollPosition = pos
    End Sub

    ''' <summary>
    ''' The scan or the real-time worker started or ended work: the library's status line and
    ''' menu follow, and a scan asked for while one ran (settings changed) starts now.
    ''' </summary>
    Private Sub LibraryMonitor_MonitorUpdateStatusChanged(ByVal isUpdating As Boolean, ByVal path As String) Handles _libraryMonitor.MonitorUpdateStatusChanged
        If Me.InvokeRequired Then
            ' Not waited for: the scan goes on while the screen catches up.
            BeginInvokeLibraryReport(New LibraryMonitorStatusChangedDelegate(AddressOf LibraryMonitor_MonitorUpdateStatusChanged), New Object() {isUpdating, path})
            Return
        End If
        Dim changed As Boolean = (isUpdating <> _lastMonitorIsUpdating)
        _lastMonitorIsUpdating = isUpdating
        If Not isUpdating AndAlso _libraryRestartScan Then
            _libraryRestartScan = False
            _libraryMonitor.RescanMonitoredPaths()
        End If
        If _currentIndex = _libraryIndex Then
            ' Rescan and Cancel follow the scan's start and end.
            If changed Then SetMenuLibrary(MenuItemRight.MenuItems)
            PrettyListMiddle.InvalidateSmart()
        End If
    End Sub

    ''' <summary>
    ''' Hands a report of the scan or the real-time worker to the UI thread without waiting; once
    ''' the window closes, reports are dropped.
    ''' </summary>
    Private Sub BeginInvokeLibraryReport(ByVal d As [Delegate], ByVal args As Object())
        Try
            If Not _isExiting Then Me.BeginInvoke(d, args)
        Catch ex As InvalidOperationException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub LibraryMonitor_WriteErrorOnMainThread(ByVal err As String) Handles _libraryMonitor.WriteErrorOnMainThread
        If Me.InvokeRequired Then
            BeginInvokeLibraryReport(New WriteErrorOnMainThreadDelegate(AddressOf WriteErrorOnMainThread), New Object() {err})
        Else
            WriteErrorOnMainThread(err)
        End If
    End Sub

    ''' <summary>
    ''' A file was renamed (newFileName its new path) or is gone (newFileName empty): the
    ''' now-playing lists and the editor follow. The entry playing now stays.
    ''' </summary>
    Private Sub LibraryMonitor_UpdateManagedPlaylists(ByVal oldFileName As String, ByVal newFileName As String) Handles _libraryMonitor.UpdateManagedPlaylists
        If Me.InvokeRequired Then
            BeginInvokeLibraryReport(New LibraryMonitorUpdateManagedPlaylistsDelegate(AddressOf LibraryMonitor_UpdateManagedPlaylists), New Object() {oldFileName, newFileName})
            Return
        End If
        For Each avpl As AVPLPlaylist In New AVPLPlaylist() {_musicPlaylist, _podcastPlaylist, _radioPlaylist, _editorPlaylist}
            Dim changed As Boolean = False
            For i As Integer = avpl.Entries.Count - 1 To 0 Step -1
                Dim ple As AVPLPlaylistEntry = avpl.Entries(i)
                If ple.IsFile AndAlso String.Compare(ple.FilePath, oldFileName, True) = 0 Then
                    If newFileName.Length > 0 Then
                        ple.FilePath = newFileName
                        changed = True
                    ElseIf ple IsNot AVPLPlaylistEntry.CurrentPlayingItem Then
                        avpl.Entries.RemoveAt(i)
                        changed = True
                    End If
                End If
            Next
            If changed Then
                SaveNPCacheFiles(avpl)
                If PrettyListMiddle.Items Is avpl Then
                    Dim pos As Integer = PrettyListMiddle.ScrollPosition
                    PrettyListMiddle.Items = avpl
                    PrettyListMiddle.ScrollPosition = pos
                End If
            End If
        Next
    End Sub
#End Region

#Region "Long-press menus of library entries"
    Private Sub ContextMenuLibraryAVPLItem_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenuLibraryAVPLItem.Popup
        ContextMenuItemLibrarySendToMusic.Text = GetLanguageString("LibSendToMusic")
        ContextMenuItemLibrarySendToPodcast.Text = GetLanguageString("LibSendToPodcast")
        ContextMenuItemLibrarySendToRadio.Text = GetLanguageString("LibSendToRadio")
        ContextMenuItemLibrarySendToEditor.Text = GetLanguageString("LibSendToEditor")
        ContextMenuItemLibraryIsFavorite.Text = GetLanguageString("LibIsFavorite")
        ContextMenuItemLibraryIsFavorite.Enabled = _contextMenuAVPLE IsNot Nothing AndAlso _contextMenuAVPLE.IsFile
        ContextMenuItemLibraryIsFavorite.Checked = ContextMenuItemLibraryIsFavorite.Enabled AndAlso _db.IsAudioFileFavorite(_contextMenuAVPLE.FilePath)
    End Sub

    Private Sub ContextMenuLibraryPlaylistItem_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenuLibraryPlaylistItem.Popup
        ContextMenuLibraryPlaylistItemIsFavorite.Text = GetLanguageString("LibIsFavorite")
        ContextMenuLibraryPlaylistItemIsFavorite.Checked = _contextMenuPlaylist IsNot Nothing AndAlso _db.IsPlaylistFavorite(_contextMenuPlaylist)
    End Sub

    ''' <summary>
    ''' Adds a copy of the pressed entry to the end of a now-playing list or the editor.
    ''' </summary>
    Private Sub ContextMenuItemLibrarySendTo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenuItemLibrarySendToMusic.Click, ContextMenuItemLibrarySendToPodcast.Click, ContextMenuItemLibrarySendToRadio.Click, ContextMenuItemLibrarySendToEditor.Click
        If _contextMenuAVPLE Is Nothing Then Return
        Dim dest As AVPLPlaylist
        If sender Is ContextMenuItemLibrarySendToMusic Then
            dest = _musicPlaylist
        ElseIf sender Is ContextMenuItemLibrarySendToPodcast Then
            dest = _podcastPlaylist
        ElseIf sender Is ContextMenuItemLibrarySendToRadio Then
            dest = _radioPlaylist
        Else
            dest = _editorPlaylist
        End If
        Dim newEntry As New AVPLPlaylistEntry(_contextMenuAVPLE, True)
        newEntry.IgnoreLoadedItem = (dest Is _editorPlaylist)
        dest.Entries.Add(newEntry)
        SaveNPCacheFiles(dest)
    End Sub

    Private Sub ContextMenuItemLibraryIsFavorite_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenuItemLibraryIsFavorite.Click
        If _contextMenuAVPLE Is Nothing OrElse Not _contextMenuAVPLE.IsFile Then Return
        _db.IsAudioFileFavorite(_contextMenuAVPLE.FilePath) = Not _db.IsAudioFileFavorite(_contextMenuAVPLE.FilePath)
        ' A favourites list shows the change at once.
        If _lmb.LastIsQuery Then LibraryRefreshList()
    End Sub

    Private Sub ContextMenuLibraryPlaylistItemIsFavorite_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenuLibraryPlaylistItemIsFavorite.Click
        If _contextMenuPlaylist Is Nothing Then Return
        _db.IsPlaylistFavorite(_contextMenuPlaylist) = Not _db.IsPlaylistFavorite(_contextMenuPlaylist)
        If _lmb.LastIsQuery Then LibraryRefreshList()
    End Sub
#End Region

#Region "Thumbnails and tags of the list shown"
    ''' <summary>
    ''' A list was put on screen: what of it waits for the loader thread (_nowPlayingUpdateThread)
    ''' replaces what still waited. _nowPlayingEntries takes the files of its entries without
    ''' thumbnail (or, in the now-playing lists, without album and genre), _thumbnailEntries its
    ''' library menu entries without thumbnail, found by their ThumbnailQuery.
    ''' </summary>
    Private Sub PrettyListMiddle_NewItemsAssignedEnd(ByVal sender As Object) Handles PrettyListMiddle.NewItemsAssignedEnd
        AVPLPlaylistEntry.AlbumArtListDisplayMode = Settings.AlbumArtListDisplayMode
        Dim showArt As Boolean = AVPLPlaylistEntry.AlbumArtListDisplayMode <> AVPLPlaylistEntry.AlbumArtListDisplayModeEnum.NoAlbumArt
        SyncLock _nowPlayingEntries
            _nowPlayingEntries.Clear()
            _thumbnailEntries.Clear()
            If PrettyListMiddle.Items IsNot Nothing Then
                For Each item As iPrettyListItem In PrettyListMiddle.Items
                    Dim le As LibraryEntry = TryCast(item, LibraryEntry)
                    Dim ple As AVPLPlaylistEntry = TryCast(item, AVPLPlaylistEntry)
                    If le IsNot Nothing AndAlso le.AVPLRef IsNot Nothing Then ple = le.AVPLRef
                    If ple IsNot Nothing Then
                        If ple.IsFile AndAlso ((showArt AndAlso ple.HasDBThumbnail AndAlso ple.Thumbnail Is Nothing) OrElse _
                                               (le Is Nothing AndAlso ple.Album.Length = 0 AndAlso ple.Genre.Length = 0)) Then _nowPlayingEntries.Add(ple.FilePath)
                    ElseIf le IsNot Nothing AndAlso showArt AndAlso le.Thumbnail Is Nothing AndAlso le.ThumbnailQuery IsNot Nothing Then
                        _thumbnailEntries.Add(New ThumbnailData(le))
                    End If
                Next
            End If
            If (_nowPlayingEntries.Count > 0 OrElse _thumbnailEntries.Count > 0) AndAlso _nowPlayingUpdateThread Is Nothing Then
                _nowPlayingUpdateThread = New Thread(AddressOf ThumbnailLoaderThread)
                _nowPlayingUpdateThread.Name = "ThumbnailLoaderThread"
                _nowPlayingUpdateThread.Priority = ThreadPriority.BelowNormal
                _nowPlayingUpdateThread.IsBackground = True
                SyncLock Main.MainThreadPool
                    Main.MainThreadPool.Add(_nowPlayingUpdateThread)
                End SyncLock
                _nowPlayingUpdateThread.Start()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Works through the files, then the menu entries, with a connection of its own and ends when
    ''' nothing waits.
    ''' </summary>
    Private Sub ThumbnailLoaderThread()
        Try
            Using tdb As New DalraLinDB
                Do
                    Dim filePath As String = Nothing
                    Dim td As ThumbnailData = Nothing
                    SyncLock _nowPlayingEntries
                        If _isExiting OrElse (_nowPlayingEntries.Count = 0 AndAlso _thumbnailEntries.Count = 0) Then
                            _nowPlayingUpdateThread = Nothing
                            Exit Do
                        End If
                        If _nowPlayingEntries.Count > 0 Then
                            filePath = _nowPlayingEntries(0)
                            _nowPlayingEntries.RemoveAt(0)
                        Else
                            td = _thumbnailEntries(0)
                            _thumbnailEntries.RemoveAt(0)
                        End If
                    End SyncLock
                    If filePath IsNot Nothing Then
                        LoadPlaylistEntryData(filePath, tdb)
                    Else
                        LoadLibraryEntryThumbnail(td.entry, tdb)
                    End If
                Loop
            End Using
        Catch tae As ThreadAbortException
            'exit
        Catch ex As Exception
            ErrorLog.WriteToErrorLog("ThumbnailLoaderThread :: " & ex.ToString)
        Finally
            SyncLock _nowPlayingEntries
                If _nowPlayingUpdateThread Is Thread.CurrentThread Then _nowPlayingUpdateThread = Nothing
            End SyncLock
            SyncLock Main.MainThreadPool
                Main.MainThreadPool.Remove(Thread.CurrentThread)
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Album, album artist and genre from the database for the entries of the file, then its
    ''' thumbnail if it has one.
    ''' </summary>
    Private Sub LoadPlaylistEntryData(ByVal path As String, ByVal tdb As DalraLinDB)
        Using ft As DalraLinDB.AudioFileTable = tdb.GetAudioFileDBData(path)
            If ft Is Nothing Then Return
            UpdateMiscDataItem(path, ft.Album, ft.AlbumArtist, ft.Genre)
            If ft.HasAlbumArt AndAlso AVPLPlaylistEntry.AlbumArtListDisplayMode <> AVPLPlaylistEntry.AlbumArtListDisplayModeEnum.NoAlbumArt Then
                Dim bmp As Bitmap = CachedThumbnail(path, tdb)
                If bmp IsNot Nothing AndAlso Not _isExiting Then UpdateThumbnailItem(New ThumbnailData(path, New Bitmap(bmp)))
            End If
        End Using
    End Sub

    ''' <summary>
    ''' A menu entry (an artist, an album …) shows the art of the first file its ThumbnailQuery
    ''' finds.
    ''' </summary>
    Private Sub LoadLibraryEntryThumbnail(ByVal le As LibraryEntry, ByVal tdb As DalraLinDB)
        Dim filePath As Object
        Using com As SqlCeCommand = tdb.CreateAdHocCommand
            com.CommandText = le.ThumbnailQuery
            For Each p As SqlCeParameter In le.ThumbnailParameters
                com.Parameters.Add(p)
            Next
            filePath = com.ExecuteScalar()
        End Using
        If filePath Is Nothing OrElse IsDBNull(filePath) Then Return
        Dim bmp As Bitmap = CachedThumbnail(filePath.ToString, tdb)
        If bmp IsNot Nothing AndAlso Not _isExiting Then
            Me.Invoke(New SetLibraryEntryThumbnailDelegate(AddressOf SetLibraryEntryThumbnail), New Object() {le, bmp})
        End If
    End Sub

    Private Sub SetLibraryEntryThumbnail(ByVal le As LibraryEntry, ByVal bmp As Bitmap)
        ' The entry owns its thumbnail; the cache keeps its own copy.
        If _lmb.Items.Contains(le) Then
            le.Thumbnail = New Bitmap(bmp)
            If PrettyListMiddle.Items Is _lmb.Items Then PrettyListMiddle.InvalidateSmart()
        End If
    End Sub

    ''' <summary>
    ''' The file's thumbnail from the cache, else from the database. The cache keeps the last
    ''' Settings.AlbumArtListCache thumbnails (at least the one just read); only this thread uses it,
    ''' and whoever shows a thumbnail takes a copy.
    ''' </summary>
    Private Function CachedThumbnail(ByVal filePath As String, ByVal tdb As DalraLinDB) As Bitmap
        For Each td As ThumbnailData In _thumbnailCache
            If String.Compare(td.filepath, filePath, True) = 0 Then Return td.bmp
        Next
        Dim bmp As Bitmap = tdb.GetAlbumArtThumbnailByFilePath(filePath)
        If bmp IsNot Nothing Then
            _thumbnailCache.Add(New ThumbnailData(filePath, bmp))
            Do While _thumbnailCache.Count > Math.Max(1, Settings.AlbumArtListCache)
                _thumbnailCache(0).bmp.Dispose()
                _thumbnailCache.RemoveAt(0)
            Loop
        End If
        Return bmp
    End Function
#End Region

End Class
