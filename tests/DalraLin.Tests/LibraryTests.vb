Imports System.Drawing
Imports NorveTec.DalraLin
Imports NorveTec.DalraLin.Library

''' <summary>
''' The library: a scan of a folder of small tagged files the test writes, the real-time monitor,
''' Library.ini's menus and favourites, against the database beside the program's files.
''' </summary>
Public Class LibraryTests
    Implements IDisposable

    ''' <summary>
    ''' Each call makes a new GUID-named folder under the temp path, so files written by different
    ''' tests never meet.
    ''' </summary>
    Private Shared Function TempFolder() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "dalralin-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' The folder is the library's only scan path from now on (in memory, not saved).
    ''' </summary>
    Private Shared Sub ScanOnly(ByVal folder As String)
        ' Only ScanPath1 is set. An empty string here means the library has no scan path, as
        ' Dispose relies on.
        Settings.ValueString("Library", "ScanPath1") = folder
        ' Without this call the scan and exclude path lists read earlier would be used again, and
        ' the new folder would not be seen.
        Settings.RefreshScanAndExcludePathsOnNextPropertyGet()
    End Sub

    ''' <summary>
    ''' After each test the library has no scan path again, as shipped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit makes a new instance for each test and disposes it afterwards, so every test
        ' starts with no scan path.
        ScanOnly(String.Empty)
    End Sub

    Private Shared Function Entries(ByVal lmb As MenuBuilder) As List(Of LibraryEntry)
        ' These are the entries of the menu the builder has open, which change with each NextMenu
        ' or PreviousMenu.
        Return lmb.Items
    End Function

    Private Shared Sub FullScan(ByVal monitor As Monitor)
        ' The rescan starts without waiting. The loop below polls every 50 ms for up to 60
        ' seconds.
        monitor.RescanMonitoredPaths()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do While monitor.IsMonitorOrRelatimeScanActive AndAlso sw.Elapsed.TotalSeconds < 60
            Threading.Thread.Sleep(50)
        Loop
        ' If the scan still runs after 60 seconds the test fails here, rather than reading a
        ' half-filled database.
        Assert.False(monitor.IsMonitorOrRelatimeScanActive, "scan did not end")
    End Sub

#Region "Small audio files"
    ''' <summary>
    ''' One second of silent MPEG-1 layer III frames, 128 kbit/s, 44.1 kHz.
    ''' </summary>
    Private Shared Function Mp3Bytes() As Byte()
        Dim data As New List(Of Byte)
        For i As Integer = 1 To 39
            ' VB array bounds are inclusive, so each frame has 417 bytes. That is 144 × 128000 /
            ' 44100 rounded down, the frame length at the summary's rate, so the frames follow
            ' each other without gaps. 39 frames of 1152 samples make about one second at 44.1
            ' kHz.
            Dim frame(416) As Byte
            frame(0) = &HFF : frame(1) = &HFB : frame(2) = &H90 : frame(3) = &H64
            data.AddRange(frame)
        Next
        Return data.ToArray()
    End Function

    ''' <summary>
    ''' Writes the audio and tags it with TagLib#; art, when asked, is a small PNG.
    ''' </summary>
    Private Shared Function WriteTagged(ByVal filePath As String, ByVal audio As Byte(), ByVal artist As String, ByVal title As String, _
                                        ByVal album As String, Optional ByVal track As UInteger = 0, Optional ByVal withArt As Boolean = False) As String
        ' The raw audio is written first. TagLib then opens the file by its extension and adds the
        ' tags to it.
        System.IO.File.WriteAllBytes(filePath, audio)
        Using f As TagLib.File = TagLib.File.Create(filePath)
            f.Tag.Performers = New String() {artist}
            f.Tag.Title = title
            f.Tag.Album = album
            ' Every file gets the genre Jazz and the year 1999, which the scan test checks.
            f.Tag.Genres = New String() {"Jazz"}
            f.Tag.Year = 1999
            f.Tag.Track = track
            If withArt Then
                Using bmp As New Bitmap(20, 10), ms As New MemoryStream
                    ' The art is 20 by 10 pixels. The scan test checks the stored width of 20.
                    Graphics.FromImage(bmp).Clear(Color.Red)
                    bmp.Save(ms, Imaging.ImageFormat.Png)
                    f.Tag.Pictures = New TagLib.IPicture() {New TagLib.Picture(New TagLib.ByteVector(ms.ToArray()))}
                End Using
            End If
            ' Save must run before the Using block disposes the file, or the tags are lost.
            f.Save()
        End Using
        Return filePath
    End Function
#End Region

    <Fact>
    Public Sub ScanFillsDatabaseWithTagsAndFindsDeletedFileNotFound()
        Dim folder As String = TempFolder()
        ' one.mp3 has track 3 and art. two.mp3 lies in a subfolder, so the scan must go into
        ' subfolders. The m3u lists this file and a stream.
        Dim mp3 As String = WriteTagged(Path.Combine(folder, "one.mp3"), Mp3Bytes(), "Scan Artist", "First Song", "Scan Album", 3, True)
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        Dim gone As String = WriteTagged(Path.Combine(folder, "sub", "two.mp3"), Mp3Bytes(), "Gone Artist", "Second Song", "Gone Album")
        Dim m3u As String = Path.Combine(folder, "list.m3u")
        System.IO.File.WriteAllText(m3u, mp3 & vbLf & "http://127.0.0.1:8731/stream" & vbLf)
        ScanOnly(folder)
        Using db As New DalraLinDB
            ' Each scan uses a new Monitor on the same open database.
            FullScan(New Monitor(db))

            Using ft As DalraLinDB.AudioFileTable = db.GetAudioFileDBData(mp3, True, True)
                Assert.Equal("Scan Artist", ft.Artist)
                Assert.Equal("First Song", ft.Title)
                Assert.Equal("Scan Album", ft.Album)
                Assert.Equal("Jazz", ft.Genre)
                Assert.Equal(1999, ft.Year)
                Assert.Equal(3, ft.TrackNumber)
                Assert.Equal("MP3", ft.Format)
                ' 128 is the bitrate of the frames Mp3Bytes writes.
                Assert.Equal(128, ft.Bitrate)
                ' The size is read from the file after tagging, not taken from the raw 39 × 417
                ' bytes.
                Assert.Equal(New FileInfo(mp3).Length, ft.FileSize)
                Assert.True(ft.HasAlbumArt)
                Assert.Equal(20, ft.AlbumArt.Width)
                Assert.NotNull(ft.AlbumArtThumbnail)
                Assert.Equal(DalraLinDB.MD5FileHash(mp3), ft.MD5Hash)
            End Using
            Assert.Equal("Second Song", db.GetAudioFileDBData(gone).Title)
            Dim pl As DalraLinDB.PlaylistFileTable = db.GetPlaylistFileDBData(m3u)
            Assert.Equal("M3U", pl.Format)
            ' The m3u held one file line and one stream line, so both flags are set.
            Assert.True(pl.ContainsFiles)
            Assert.True(pl.ContainsStreams)

            System.IO.File.Delete(gone)
            ' After two.mp3 is deleted, a full rescan removes its record.
            FullScan(New Monitor(db))
            Assert.Null(db.GetAudioFileDBData(gone))
            ' For a file the database no longer holds, the last modify date comes back as
            ' DateTime.MinValue plus one tick.
            Assert.Equal(DateTime.MinValue.AddTicks(1), db.GetAudioFileLastModifyDate(gone, True))
            ' The file that still exists keeps its record.
            Assert.NotNull(db.GetAudioFileDBData(mp3))
        End Using
    End Sub

    <Fact>
    Public Sub FileCreatedInWatchedFolderReachesDatabase()
        ' Picked in the Settings folder tree, the folder is stored the device's way, with backslashes;
        ' its files are stored as that folder, then "/" and the rest.
        Dim folder As String = TempFolder().Replace("/"c, "\"c), outside As String = TempFolder()
        ' The watched path holds backslashes, as the comment above describes.
        ScanOnly(folder)
        Using db As New DalraLinDB
            Dim monitor As New Monitor(db)
            monitor.StartRealtimeMonitor()
            Try
                ' The file is tagged outside the watched folder and then moved in. The monitor
                ' therefore meets a finished, tagged file rather than each write step.
                Dim written As String = WriteTagged(Path.Combine(outside, "new.mp3"), Mp3Bytes(), "Watched Artist", "Arrived", "Watched Album")
                ' The file's path is built as the folder, then "/", then the name: the form the
                ' database stores and the lookup needs.
                Dim arrived As String = folder & "/new.mp3"
                System.IO.File.Move(written, arrived)
                Dim ft As DalraLinDB.AudioFileTable = Nothing
                Dim sw As Stopwatch = Stopwatch.StartNew()
                ' The loop polls every 200 ms, for up to 30 seconds, until the record appears.
                Do While ft Is Nothing AndAlso sw.Elapsed.TotalSeconds < 30
                    Threading.Thread.Sleep(200)
                    ft = db.GetAudioFileDBData(arrived)
                Loop
                Assert.NotNull(ft)
                Assert.Equal("Watched Artist", ft.Artist)
                Assert.Equal("Arrived", ft.Title)
            Finally
                ' The monitors are stopped even when an assertion fails, so no watcher outlives
                ' the test.
                monitor.StopAllMonitors()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub WatchedFileRetaggedAgainAndAgainIsUpdatedEachTime()
        Dim folder As String = TempFolder()
        Dim song As String = WriteTagged(Path.Combine(folder, "retag.mp3"), Mp3Bytes(), "Retag Artist", "Take 0", "Retag Album")
        ScanOnly(folder)
        Using db As New DalraLinDB
            Dim monitor As New Monitor(db)
            ' The full scan puts the song into the database before watching starts.
            ' GetAudioFileDBData therefore has a record to read from the first take.
            FullScan(monitor)
            monitor.StartRealtimeMonitor()
            Try
                For take As Integer = 1 To 4
                    Using f As TagLib.File = TagLib.File.Create(song)
                        f.Tag.Title = "Take " & take
                        f.Save()
                    End Using
                    ' WaitFor pumps messages while it waits, up to 10 seconds for each take. The
                    ' message names the take that failed, so a change missed after the first is
                    ' shown.
                    Assert.True(WaitFor(Function() db.GetAudioFileDBData(song).Title = "Take " & take, 10000), "take " & take)
                Next
            Finally
                monitor.StopAllMonitors()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ArtistMenuListsArtistsAndGoingInListsTheirSongs()
        Dim folder As String = TempFolder()
        ' The database is shared across tests and runs. A random six-character tag keeps these
        ' artists' counts, (2) and (1), limited to this test's files.
        Dim tag As String = Guid.NewGuid().ToString("N").Substring(0, 6)
        WriteTagged(Path.Combine(folder, "a1.mp3"), Mp3Bytes(), "Alpha " & tag, "Song A1", "Album A", 1)
        WriteTagged(Path.Combine(folder, "a2.mp3"), Mp3Bytes(), "Alpha " & tag, "Song A2", "Album A", 2)
        WriteTagged(Path.Combine(folder, "b1.mp3"), Mp3Bytes(), "Beta " & tag, "Song B1", "Album B", 1)
        ScanOnly(folder)
        Using db As New DalraLinDB
            FullScan(New Monitor(db))

            Dim lmb As New MenuBuilder(db)
            Dim artistsEntry As LibraryEntry = Entries(lmb).First(Function(e) e.SubmenuKey = "LibArtists")
            ' NextMenu takes both the entry's key and the entry itself. It returns True when the
            ' menu opened.
            Assert.True(lmb.NextMenu(artistsEntry.SubmenuKey, artistsEntry))
            Dim texts As List(Of String) = Entries(lmb).Select(Function(e) e.Text).ToList()
            ' Artist entries read as the name, then the song count in brackets.
            Assert.Contains("Alpha " & tag & " (2)", texts)
            Assert.Contains("Beta " & tag & " (1)", texts)

            Dim alpha As LibraryEntry = Entries(lmb).First(Function(e) e.Text.StartsWith("Alpha " & tag))
            Assert.True(lmb.NextMenu(alpha.SubmenuKey, alpha))
            ' Listed first: all the artist's songs; then the artist's albums.
            Dim allSongs As LibraryEntry = lmb.Items(0)
            Assert.Equal("Album A (2)", lmb.Items(1).Text)
            Assert.True(lmb.NextMenu(allSongs.SubmenuKey, allSongs))
            ' Song A1 has track 1 and Song A2 track 2, so the list comes out A1 then A2.
            Assert.Equal(New String() {"Song A1", "Song A2"}, Entries(lmb).Select(Function(e) e.AVPLRef.Title).ToArray())
            Assert.True(lmb.LastIsQuery)
            Assert.True(lmb.PreviousMenu())
            ' Going back from the song list returns to the artist's own menu of songs and albums.
            Assert.Equal("LibArtistAlbums", lmb.CurrentMenu)
        End Using
    End Sub

    ''' <summary>A tap on an entry of the form's list, or a long press that picks an item of the menu it opens.</summary>
    Private Shared Sub Tap(ByVal form As DalraLinMain, ByVal entry As LibraryEntry, Optional ByVal menuItem As String = Nothing)
        ' A menu item marks a long press. The context menu runs a modal loop of its own, and the
        ' tap call below does not return until that loop ends.
        If menuItem IsNot Nothing Then
            ' Read by the menu's own message loop, which runs until the menu is hidden.
            form.BeginInvoke(New Action(Sub()
                                            ' This runs inside the menu's loop. After the click,
                                            ' hiding the menu's window ("Wnd" of the item's
                                            ' Parent) ends the loop, so the handler call can
                                            ' return.
                                            Dim item As System.Windows.Forms.MenuItem = CType(Member(form, menuItem), System.Windows.Forms.MenuItem)
                                            item.PerformClick()
                                            CType(Member(item.Parent, "Wnd"), System.Windows.Forms.Control).Hide()
                                        End Sub))
        End If
        ' The handler is called directly, with the form as sender and True as the third argument
        ' for a long press.
        form.GetType.GetMethod("PrettyListMiddle_ItemClicked", Flags).Invoke(form, New Object() {form, entry, menuItem IsNot Nothing})
    End Sub

    <Fact>
    Public Sub LongPressedSongIsSentToMusicAndMadeAFavourite()
        Dim folder As String = TempFolder()
        Dim song As String = WriteTagged(Path.Combine(folder, "fav.mp3"), Mp3Bytes(), "Fav Artist", "Loved", "Fav Album")
        ' The real language files are loaded so the form's texts resolve.
        Language.LoadLanguage(Settings.LanguageFolder, Settings.LanguageFolderDefault)
        ' Errors go to a log in the temp folder, not the program's own.
        ErrorLog.LogPath = Path.Combine(folder, "error.log")
        ScanOnly(folder)
        Using db As New DalraLinDB
            FullScan(New Monitor(db))
        End Using
        Using form As New DalraLinMain
            form.Show()
            CType(Member(form, "TimerAfterLoad"), System.Windows.Forms.Timer).Enabled = False
            ' This switches the bottom strip to the library tab by the form's own index for it.
            form.GetType.GetMethod("SetSlidingButtonStripIndex", Flags).Invoke(form, New Object() {Member(form, "_libraryIndex"), True})
            ' The list shows once the tab's name has gone.
            Assert.True(WaitFor(Function() CType(Member(form, "PrettyListMiddle"), System.Windows.Forms.Control).Visible))
            ' The form's own builder is used, so Entries always reflects what its list holds.
            Dim lmb As MenuBuilder = CType(Member(form, "_lmb"), MenuBuilder)
            Tap(form, Entries(lmb).First(Function(e) e.SubmenuKey = "LibAllSongs"))
            Dim entry As LibraryEntry = Entries(lmb).First(Function(e) e.AVPLRef IsNot Nothing AndAlso e.AVPLRef.FilePath = song)
            Tap(form, entry, "ContextMenuItemLibrarySendToMusic")
            ' Send to Music appends the song to the end of the music playlist.
            Assert.Equal(song, CType(Member(form, "_musicPlaylist"), Playlists.AVPLPlaylist).Entries.Last.FilePath)
            Tap(form, entry, "ContextMenuItemLibraryIsFavorite")
            CType(Member(form, "MenuItemLeft"), System.Windows.Forms.MenuItem).PerformClick()
            ' The left menu item is clicked before this line, and then Favourites and its songs
            ' menu are opened from the list that follows.
            Tap(form, Entries(lmb).First(Function(e) e.SubmenuKey = "LibFavorites"))
            Tap(form, Entries(lmb).First(Function(e) e.SubmenuKey = "LibFavoriteSongs"))
            Assert.Contains(song, Entries(lmb).Select(Function(e) e.AVPLRef.FilePath))
            ' Pressed again, the song is no favourite any more.
            Tap(form, Entries(lmb).First(Function(e) e.AVPLRef.FilePath = song), "ContextMenuItemLibraryIsFavorite")
            ' After the second long press the favourites list no longer holds the song.
            Assert.DoesNotContain(song, Entries(lmb).Select(Function(e) e.AVPLRef.FilePath))
        End Using
    End Sub
End Class
