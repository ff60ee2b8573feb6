Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports NorveTec.DalraLin.Playlists

Namespace Library
''' <summary>
''' The library scanner. A full scan walks the scan paths on a thread of its own and puts every
''' audio file and playlist into the database; the real-time monitor (MonitorRealtime) keeps the
''' same folders up to date between scans. The shared members read one file into the database and
''' are used by both, and by the form for a single file.
''' </summary>
Public Class Monitor

    ''' <summary>
    ''' Entries marked NotFound are deleted once they were last found this many days ago.
    ''' </summary>
    Private Const DeleteNotFoundAfterDays As Integer = 30
    ''' <summary>
    ''' The longer side of a stored album-art thumbnail, in pixels.
    ''' </summary>
    Private Const ThumbnailSize As Integer = 64
    Private Shared ReadOnly _fileWrite As New Object

    ''' <summary>
    ''' The form's connection: only used on the thread that owns it (UpdateSingleFile). The scan
    ''' and the real-time worker open their own.
    ''' </summary>
    Private _db As DalraLinDB
    Private WithEvents _realtime As New MonitorRealtime
    Private _scanThread As Thread = Nothing
    Private _scanCancel As Boolean = False
    Private _scanCount As Integer = 0
    Private _realtimeIsUpdating As Boolean = False
    ''' <summary>
    ''' The file the scan or the real-time worker is working on, for the status line.
    ''' </summary>
    Private _currentPath As String = String.Empty

    Public Event WriteErrorOnMainThread(ByVal err As String)
    Public Event MonitorUpdateStatusChanged(ByVal isUpdating As Boolean, ByVal path As String)
    Public Event UpdateManagedPlaylists(ByVal oldFileName As String, ByVal newFileName As String)

    Public Sub New(ByVal db As DalraLinDB)
        _db = db
    End Sub

#Region "Monitors"
    ''' <summary>
    ''' Watches the scan paths, less the excluded ones, as the settings name them now.
    ''' </summary>
    Public Sub StartRealtimeMonitor()
        _realtime.StartRealtimeMonitor(Settings.LibraryScanPaths, Settings.LibraryExcludePaths)
    End Sub

    Public Sub StopRealtimeMonitor()
        _realtime.EndRealtimeMonitor()
        _realtime.StopRealtimeThread()
    End Sub

    ''' <summary>
    ''' Stops the watchers and asks a running scan to stop after its current file; it does not
    ''' wait for the scan thread.
    ''' </summary>
    Public Sub StopAllMonitors()
        StopRealtimeMonitor()
        _scanCancel = True
    End Sub

    ''' <summary>
    ''' Starts a full scan on its own thread. While one runs, this does nothing.
    ''' </summary>
    Public Sub RescanMonitoredPaths()
        SyncLock Me
            If _scanThread IsNot Nothing Then Return
            _scanCancel = False
            _scanCount = 0
            ' The extension maps are filled here, once, before the scan and the real-time monitor
            ' read them on two threads.
            Dim maps As Integer = Settings.GetAudioExtensionMaps.Count + Settings.GetPlaylistExtensionMaps.Count
            _scanThread = New Thread(AddressOf FullScanThread)
            _scanThread.Name = "LibraryScanThread"
            _scanThread.Priority = ThreadPriority.BelowNormal
            _scanThread.IsBackground = True
            SyncLock Main.MainThreadPool
                Main.MainThreadPool.Add(_scanThread)
            End SyncLock
            _scanThread.Start()
        End SyncLock
    End Sub

    Public ReadOnly Property IsMonitorOrRelatimeScanActive() As Boolean
        Get
            Return _scanThread IsNot Nothing OrElse _realtimeIsUpdating
        End Get
    End Property

    ''' <summary>
    ''' What the scan or the real-time worker is doing, for the status line.
    ''' </summary>
    Public ReadOnly Property AdvancedNotificationString() As String
        Get
            Dim name As String = Path.GetFileName(_currentPath)
            If _scanThread IsNot Nothing Then
                Return Language.GetLanguageString("LibraryScanProgress").Replace("%", _scanCount.ToString) & " " & name
            End If
            Return Language.GetLanguageString("LibraryMonitorUpdating") & " " & name
        End Get
    End Property

    ''' <summary>
    ''' Reads one file into the database at once, on the caller's thread (the form's connection).
    ''' </summary>
    Public Sub UpdateSingleFile(ByVal filePath As String)
        Dim err As String = String.Empty
        Dim ema As Settings.AudioExtensionMap = Settings.GetAudioExtensionMapForFile(filePath)
        If ema IsNot Nothing Then
            err = UpdateAudioFileInDatabase(filePath, ema, _db)
        Else
            Dim emp As Settings.PlaylistExtensionMap = Settings.GetPlaylistExtensionMapForFile(filePath)
            If emp IsNot Nothing Then err = UpdatePlaylistFileInDatabase(filePath, emp, _db)
        End If
        If err.Length > 0 Then RaiseEvent WriteErrorOnMainThread(err)
    End Sub

    Private Sub Realtime_WriteErrorOnMainThread(ByVal err As String) Handles _realtime.WriteErrorOnMainThread
        RaiseEvent WriteErrorOnMainThread(err)
    End Sub

    Private Sub Realtime_MonitorUpdateStatusChanged(ByVal isUpdating As Boolean, ByVal path As String) Handles _realtime.MonitorUpdateStatusChanged
        _realtimeIsUpdating = isUpdating
        If isUpdating Then _currentPath = path
        RaiseEvent MonitorUpdateStatusChanged(IsMonitorOrRelatimeScanActive, path)
    End Sub

    Private Sub Realtime_UpdateManagedPlaylists(ByVal oldFileName As String, ByVal newFileName As String) Handles _realtime.UpdateManagedPlaylists
        RaiseEvent UpdateManagedPlaylists(oldFileName, newFileName)
    End Sub

    ''' <summary>
    ''' A folder was added, removed or renamed under a watched path.
    ''' </summary>
    Private Sub Realtime_DoFullScan() Handles _realtime.DoFullScan
        RescanMonitoredPaths()
    End Sub
#End Region

#Region "Full scan"
    Private Sub FullScanThread()
        Try
            RaiseEvent MonitorUpdateStatusChanged(True, String.Empty)
            Using scandb As New DalraLinDB
                ' Entries whose files are gone, or now lie outside the scan paths, are marked
                ' first, so a file found below under a new name can take over its moved entry.
                scandb.UpdateAllFileNotFoundStatus()
                Dim movedAudio As New List(Of DalraLinDB.MD5FileTable)
                Dim movedPlaylists As New List(Of DalraLinDB.MD5FileTable)
                If Settings.CalculateMD5Hashes Then
                    movedAudio = scandb.GetNotFoundMD5AudioFileHashes
                    movedPlaylists = scandb.GetNotFoundMD5PlaylistFileHashes
                End If
                Dim excludePaths As New List(Of String)(Settings.LibraryExcludePaths)
                For Each scanPath As String In New List(Of String)(Settings.LibraryScanPaths)
                    If _scanCancel Then Exit For
                    If Directory.Exists(scanPath) AndAlso Not IsExcludedPath(scanPath, excludePaths) Then
                        ScanFolder(scanPath, excludePaths, scandb, movedAudio, movedPlaylists)
                    End If
                Next
                If Not _scanCancel Then scandb.DeleteFileDBNotFoundOlderThan(DateTime.Now.AddDays(-DeleteNotFoundAfterDays))
            End Using
        Catch tae As ThreadAbortException
            'exit
        Catch ex As Exception
            RaiseEvent WriteErrorOnMainThread("Library Scan Thread :: " & ex.ToString)
        Finally
            SyncLock Main.MainThreadPool
                Main.MainThreadPool.Remove(_scanThread)
            End SyncLock
            SyncLock Me
                _scanThread = Nothing
            End SyncLock
            RaiseEvent MonitorUpdateStatusChanged(IsMonitorOrRelatimeScanActive, String.Empty)
        End Try
    End Sub

    Private Sub ScanFolder(ByVal folder As String, ByVal excludePaths As List(Of String), ByVal scandb As DalraLinDB, _
                           ByVal movedAudio As List(Of DalraLinDB.MD5FileTable), ByVal movedPlaylists As List(Of DalraLinDB.MD5FileTable))
        Dim files As String() = New String() {}
        Dim folders As String() = New String() {}
        Try
            files = Directory.GetFiles(folder)
            folders = Directory.GetDirectories(folder)
        Catch ex As Exception
            RaiseEvent WriteErrorOnMainThread("Library Scan :: Unable to read folder " & folder & " :: " & ex.Message)
        End Try

        For Each f As String In files
            If _scanCancel Then Return
            Try
                ScanFile(f, scandb, movedAudio, movedPlaylists)
            Catch tae As ThreadAbortException
                Throw
            Catch ex As Exception
                RaiseEvent WriteErrorOnMainThread("Library Scan :: " & f & " :: " & ex.ToString)
            End Try
        Next

        For Each subFolder As String In folders
            If _scanCancel Then Return
            If Not IsExcludedPath(subFolder, excludePaths) Then
                ScanFolder(subFolder, excludePaths, scandb, movedAudio, movedPlaylists)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A file is read again when its modify time differs from the stored one (or it has no entry);
    ''' otherwise only its last-found date is set. An unknown file whose hash equals that of an
    ''' entry marked NotFound takes over that entry (a moved file keeps its favourite and
    ''' position).
    ''' </summary>
    Private Sub ScanFile(ByVal f As String, ByVal scandb As DalraLinDB, _
                         ByVal movedAudio As List(Of DalraLinDB.MD5FileTable), ByVal movedPlaylists As List(Of DalraLinDB.MD5FileTable))
        Dim ema As Settings.AudioExtensionMap = Settings.GetAudioExtensionMapForFile(f)
        Dim emp As Settings.PlaylistExtensionMap = Nothing
        If ema Is Nothing Then emp = Settings.GetPlaylistExtensionMapForFile(f)
        If ema Is Nothing AndAlso emp Is Nothing Then Return
        Dim fi As New FileInfo(f)
        If fi.Length <= 0 Then Return

        _currentPath = f
        _scanCount += 1
        Dim stored As DateTime
        If ema IsNot Nothing Then
            stored = scandb.GetAudioFileLastModifyDate(f, True)
            If stored = DateTime.MinValue AndAlso movedAudio.Count > 0 Then
                Dim moved As DalraLinDB.MD5FileTable = FindByHash(f, movedAudio)
                If moved IsNot Nothing Then
                    Dim err As String = scandb.RenameFileDatabaseEntry(moved.FilePath, f)
                    If err.Length > 0 Then RaiseEvent WriteErrorOnMainThread(err)
                    RaiseEvent UpdateManagedPlaylists(moved.FilePath, f)
                End If
            End If
        Else
            stored = scandb.GetPlaylistFileLastModifyDate(f, True)
            If stored = DateTime.MinValue AndAlso movedPlaylists.Count > 0 Then
                Dim moved As DalraLinDB.MD5FileTable = FindByHash(f, movedPlaylists)
                If moved IsNot Nothing Then
                    Dim err As String = scandb.RenamePlaylistDatabaseEntry(moved.FilePath, f)
                    If err.Length > 0 Then RaiseEvent WriteErrorOnMainThread(err)
                End If
            End If
        End If

        ' Compared to the second: the stored time has passed through the database as text.
        If stored.Ticks \ TimeSpan.TicksPerSecond <> fi.LastWriteTime.Ticks \ TimeSpan.TicksPerSecond Then
            RaiseEvent MonitorUpdateStatusChanged(True, f)
            Dim err As String
            If ema IsNot Nothing Then
                err = UpdateAudioFileInDatabase(f, ema, scandb)
            Else
                err = UpdatePlaylistFileInDatabase(f, emp, scandb)
            End If
            If err.Length > 0 Then RaiseEvent WriteErrorOnMainThread(err)
        ElseIf ema IsNot Nothing Then
            scandb.SetAudioFileLastFoundDate(f) = DateTime.Now
        Else
            scandb.SetPlaylistFileLastFoundDate(f) = DateTime.Now
        End If
    End Sub

    ''' <summary>
    ''' The entry of the list with the file's hash, taken out of the list; Nothing if none.
    ''' </summary>
    Private Shared Function FindByHash(ByVal f As String, ByVal hashes As List(Of DalraLinDB.MD5FileTable)) As DalraLinDB.MD5FileTable
        Dim hash As Byte() = DalraLinDB.MD5FileHash(f)
        For Each m As DalraLinDB.MD5FileTable In hashes
            If DalraLinDB.AreByteArraysEqual(m.MD5Hash, hash) Then
                hashes.Remove(m)
                Return m
            End If
        Next
        Return Nothing
    End Function
#End Region

#Region "Paths"
    ''' <summary>
    ''' True when the file exists and lies under a scan path and under no excluded path.
    ''' </summary>
    Public Shared Function IsFileInScanPathAndExists(ByVal filePath As String, ByVal scanPaths As List(Of String), ByVal excludePaths As List(Of String)) As Boolean
        Return File.Exists(filePath) AndAlso IsIncludedPath(filePath, scanPaths) AndAlso Not IsExcludedPath(filePath, excludePaths)
    End Function

    Public Shared Function IsIncludedPath(ByVal filePath As String, ByVal paths As List(Of String)) As Boolean
        Return IsUnderAnyPath(filePath, paths)
    End Function

    Public Shared Function IsExcludedPath(ByVal filePath As String, ByVal paths As List(Of String)) As Boolean
        Return IsUnderAnyPath(filePath, paths)
    End Function

    ''' <summary>
    ''' The path is one of the folders or lies below one. Case is ignored, as on the device, and
    ''' "\" and "/" are the same separator, so "\Storage Card\Music" holds "/Storage
    ''' Card/Music/a.mp3" but not "\Storage Card\Music2\a.mp3".
    ''' </summary>
    Private Shared Function IsUnderAnyPath(ByVal filePath As String, ByVal paths As List(Of String)) As Boolean
        If filePath Is Nothing OrElse paths Is Nothing Then Return False
        Dim p As String = filePath.Replace("\"c, "/"c)
        For Each folder As String In paths
            If folder Is Nothing Then Continue For
            Dim d As String = folder.Replace("\"c, "/"c).TrimEnd("/"c)
            If d.Length = 0 Then Return True
            If String.Compare(p, d, True) = 0 Then Return True
            If p.StartsWith(d & "/", StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function
#End Region

#Region "One file into the database"
    ''' <summary>
    ''' Reads the file's tags and properties and inserts or updates its FileLibrary entry, keeping
    ''' the entry's favourite and rating. Returns an empty string, or what went wrong.
    ''' </summary>
    Public Shared Function UpdateAudioFileInDatabase(ByVal filePath As String, ByVal ema As Settings.AudioExtensionMap, ByVal db As DalraLinDB) As String
        Try
            Dim fi As New FileInfo(filePath)
            Using ft As New DalraLinDB.AudioFileTable
                ft.FilePath = filePath
                ft.Format = ema.Type.ToString
                ft.FileSize = CInt(Math.Min(fi.Length, Integer.MaxValue))
                ft.FileModifyDate = fi.LastWriteTime
                ft.LastFoundDate = DateTime.Now

                Dim tagError As String = ReadTags(filePath, ft)
                FillTagsFromPath(filePath, ft)
                If Settings.FillMissingArtistOrAlbumArtistTags Then
                    If ft.Artist.Length = 0 Then ft.Artist = ft.AlbumArtist
                    If ft.AlbumArtist.Length = 0 Then ft.AlbumArtist = ft.Artist
                End If
                If ft.Title.Length = 0 Then ft.Title = Path.GetFileNameWithoutExtension(filePath)

                Dim ip As New IsPodcast
                ip.FilePath = filePath
                ip.Artist = ft.Artist
                ip.AlbumArtist = ft.AlbumArtist
                ip.Title = ft.Title
                ip.Album = ft.Album
                ip.Genre = ft.Genre
                ip.Comments = ft.Comments
                ft.IsPodcast = ip.IsPodcast

                If Settings.CalculateMD5Hashes Then ft.MD5Hash = DalraLinDB.MD5FileHash(filePath)

                Using existing As DalraLinDB.AudioFileTable = db.GetAudioFileDBData(filePath)
                    If existing IsNot Nothing Then
                        ft.IsFavorite = existing.IsFavorite
                        ft.Rating = existing.Rating
                    End If
                End Using
                ' One file's check and write run as one: the scan and the real-time worker can both
                ' have it.
                SyncLock _fileWrite
                    If db.GetAudioFileLastModifyDate(filePath, True) <> DateTime.MinValue Then
                        db.UpdateAudioFileDBData(ft)
                    Else
                        db.InsertAudioFileDBData(ft)
                    End If
                End SyncLock
                Return tagError
            End Using
        Catch tae As ThreadAbortException
            Throw
        Catch ex As Exception
            Return "UpdateAudioFileInDatabase :: " & filePath & " :: " & ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Reads the playlist to know whether it holds files, streams or both, and inserts or updates
    ''' its PlaylistLibrary entry, keeping the favourite. Returns an empty string, or what went
    ''' wrong.
    ''' </summary>
    Public Shared Function UpdatePlaylistFileInDatabase(ByVal filePath As String, ByVal emp As Settings.PlaylistExtensionMap, ByVal db As DalraLinDB) As String
        Try
            Dim fi As New FileInfo(filePath)
            Dim ft As New DalraLinDB.PlaylistFileTable
            ft.FilePath = filePath
            ft.Title = Path.GetFileNameWithoutExtension(filePath)
            ft.Format = emp.Type.ToString
            ft.FileModifyDate = fi.LastWriteTime
            ft.LastFoundDate = DateTime.Now

            Dim pl As AVPLPlaylist = Nothing
            Select Case emp.Type
                Case Settings.PlaylistFileType.AVPL
                    pl = PlaylistReader.ParseAVPLFile(filePath)
                Case Settings.PlaylistFileType.M3U
                    pl = AVPLPlaylist.FromStandardPlaylist(PlaylistReader.ParseM3UFile(filePath))
                Case Settings.PlaylistFileType.PLS
                    pl = AVPLPlaylist.FromStandardPlaylist(PlaylistReader.ParsePLSFile(filePath))
            End Select
            If pl IsNot Nothing Then
                For Each entry As AVPLPlaylistEntry In pl.Entries
                    If entry.IsFile Then ft.ContainsFiles = True
                    If entry.IsStream Then ft.ContainsStreams = True
                Next
            End If

            If Settings.CalculateMD5Hashes Then ft.MD5Hash = DalraLinDB.MD5FileHash(filePath)

            Dim existing As DalraLinDB.PlaylistFileTable = db.GetPlaylistFileDBData(filePath)
            If existing IsNot Nothing Then ft.IsFavorite = existing.IsFavorite
            SyncLock _fileWrite
                If db.GetPlaylistFileLastModifyDate(filePath, True) <> DateTime.MinValue Then
                    db.UpdatePlaylistFileDBData(ft)
                Else
                    db.InsertPlaylistFileDBData(ft)
                End If
            End SyncLock
        Catch tae As ThreadAbortException
            Throw
        Catch ex As Exception
            Return "UpdatePlaylistFileInDatabase :: " & filePath & " :: " & ex.ToString
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Fills the table from the file's tags and audio properties (TagLib#). A file whose tags
    ''' can't be read keeps empty tags; the reason is returned.
    ''' </summary>
    Private Shared Function ReadTags(ByVal filePath As String, ByVal ft As DalraLinDB.AudioFileTable) As String
        Try
            Using tf As TagLib.File = TagLib.File.Create(filePath)
                Dim t As TagLib.Tag = tf.Tag
                ft.Artist = If(t.FirstPerformer, String.Empty).Trim
                ft.AlbumArtist = If(t.FirstAlbumArtist, String.Empty).Trim
                ft.Title = If(t.Title, String.Empty).Trim
                ft.Album = If(t.Album, String.Empty).Trim
                ft.Genre = If(t.FirstGenre, String.Empty).Trim
                ft.Comments = If(t.Comment, String.Empty).Trim
                ft.Copyright = If(t.Copyright, String.Empty).Trim
                ft.Year = CInt(Math.Min(t.Year, Integer.MaxValue))
                ft.TrackNumber = CInt(Math.Min(t.Track, Integer.MaxValue))
                If tf.Properties IsNot Nothing Then
                    ft.Bitrate = tf.Properties.AudioBitrate
                    ft.LengthSeconds = CInt(tf.Properties.Duration.TotalSeconds)
                End If
                If t.Pictures IsNot Nothing AndAlso t.Pictures.Length > 0 Then
                    ReadAlbumArt(t.Pictures(0).Data.Data, ft)
                End If
            End Using
        Catch tae As ThreadAbortException
            Throw
        Catch ex As Exception
            Return "ReadTags :: " & filePath & " :: " & ex.Message
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' The art and its thumbnail are stored together: both or neither.
    ''' </summary>
    Private Shared Sub ReadAlbumArt(ByVal data As Byte(), ByVal ft As DalraLinDB.AudioFileTable)
        Try
            Using ms As New MemoryStream(data)
                Using img As Image = Image.FromStream(ms)
                    Dim art As New Bitmap(img)
                    Dim scale As Double = ThumbnailSize / Math.Max(art.Width, art.Height)
                    If scale > 1 Then scale = 1
                    Dim thumb As New Bitmap(art, Math.Max(1, CInt(art.Width * scale)), Math.Max(1, CInt(art.Height * scale)))
                    ft.AlbumArt = art
                    ft.AlbumArtThumbnail = thumb
                End Using
            End Using
        Catch ex As Exception
            ' Art that is no image leaves the entry without art.
        End Try
    End Sub

    ''' <summary>
    ''' Tags from the file's path by Settings.TagsFromPathRegEx, whose named groups (artist,
    ''' albumartist, album, title, genre, year, track) give the tags: missing tags are filled when
    ''' FillMissingTagsFromPath is set, all found ones replace the file's when
    ''' OverrideTagsWithTagsFromPath is set.
    ''' </summary>
    Private Shared Sub FillTagsFromPath(ByVal filePath As String, ByVal ft As DalraLinDB.AudioFileTable)
        Dim override As Boolean = Settings.OverrideTagsWithTagsFromPath
        If Not (override OrElse Settings.FillMissingTagsFromPath) Then Return
        Dim pattern As String = Settings.TagsFromPathRegEx
        If pattern.Trim.Length = 0 Then Return
        Dim m As Match = Regex.Match(filePath, pattern, RegexOptions.IgnoreCase)
        If Not m.Success Then Return

        Dim v As String = PathGroup(m, "artist")
        If v.Length > 0 AndAlso (override OrElse ft.Artist.Length = 0) Then ft.Artist = v
        v = PathGroup(m, "albumartist")
        If v.Length > 0 AndAlso (override OrElse ft.AlbumArtist.Length = 0) Then ft.AlbumArtist = v
        v = PathGroup(m, "album")
        If v.Length > 0 AndAlso (override OrElse ft.Album.Length = 0) Then ft.Album = v
        v = PathGroup(m, "title")
        If v.Length > 0 AndAlso (override OrElse ft.Title.Length = 0) Then ft.Title = v
        v = PathGroup(m, "genre")
        If v.Length > 0 AndAlso (override OrElse ft.Genre.Length = 0) Then ft.Genre = v
        v = PathGroup(m, "year")
        If IsNumeric(v) AndAlso (override OrElse ft.Year = 0) Then ft.Year = CInt(v)
        v = PathGroup(m, "track")
        If IsNumeric(v) AndAlso (override OrElse ft.TrackNumber = 0) Then ft.TrackNumber = CInt(v)
    End Sub

    Private Shared Function PathGroup(ByVal m As Match, ByVal name As String) As String
        Return m.Groups(name).Value.Trim
    End Function
#End Region

End Class
End Namespace
