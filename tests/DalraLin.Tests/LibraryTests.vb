Imports System.Drawing
Imports NorveTec.DalraLin
Imports NorveTec.DalraLin.Library

''' <summary>
''' The library: a scan of a folder of small tagged files the test writes, the real-time monitor,
''' Library.ini's menus and favourites, against the database beside the program's files.
''' </summary>
Public Class LibraryTests
    Implements IDisposable

    Private Shared Function TempFolder() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "dalralin-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' The folder is the library's only scan path from now on (in memory, not saved).
    ''' </summary>
    Private Shared Sub ScanOnly(ByVal folder As String)
        Settings.ValueString("Library", "ScanPath1") = folder
        Settings.RefreshScanAndExcludePathsOnNextPropertyGet()
    End Sub

    ''' <summary>
    ''' After each test the library has no scan path again, as shipped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ScanOnly(String.Empty)
    End Sub

    Private Shared Function Entries(ByVal lmb As MenuBuilder) As List(Of LibraryEntry)
        Return lmb.Items
    End Function

    Private Shared Sub FullScan(ByVal monitor As Monitor)
        monitor.RescanMonitoredPaths()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do While monitor.IsMonitorOrRelatimeScanActive AndAlso sw.Elapsed.TotalSeconds < 60
            Threading.Thread.Sleep(50)
        Loop
        Assert.False(monitor.IsMonitorOrRelatimeScanActive, "scan did not end")
    End Sub

#Region "Small audio files"
    ''' <summary>
    ''' One second of silent MPEG-1 layer III frames, 128 kbit/s, 44.1 kHz.
    ''' </summary>
    Private Shared Function Mp3Bytes() As Byte()
        Dim data As New List(Of Byte)
        For i As Integer = 1 To 39
            Dim frame(416) As Byte
            frame(0) = &HFF : frame(1) = &HFB : frame(2) = &H90 : frame(3) = &H64
            data.AddRange(frame)
        Next
        Return data.ToArray()
    End Function

    ''' <summary>
    ''' One second of silence, 8 kHz mono 16-bit PCM.
    ''' </summary>
    Private Shared Function WavBytes() As Byte()
        Using ms As New MemoryStream, w As New BinaryWriter(ms)
            w.Write("RIFF".ToCharArray) : w.Write(36 + 16000) : w.Write("WAVE".ToCharArray)
            w.Write("fmt ".ToCharArray) : w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1))
            w.Write(8000) : w.Write(16000) : w.Write(CShort(2)) : w.Write(CShort(16))
            w.Write("data".ToCharArray) : w.Write(16000) : w.Write(New Byte(15999) {})
            w.Flush()
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' An Ogg Vorbis stream of one second (8 kHz mono): identification, comment and setup headers
    ''' and one audio packet, in three pages.
    ''' </summary>
    Private Shared Function OggBytes() As Byte()
        Dim id As New List(Of Byte)(New Byte() {1, &H76, &H6F, &H72, &H62, &H69, &H73, 0, 0, 0, 0, 1})
        id.AddRange(BitConverter.GetBytes(8000)) : id.AddRange(BitConverter.GetBytes(0))
        id.AddRange(BitConverter.GetBytes(64000)) : id.AddRange(BitConverter.GetBytes(0))
        id.Add(&HB8) : id.Add(1)
        Dim comment As New List(Of Byte)(New Byte() {3, &H76, &H6F, &H72, &H62, &H69, &H73, 4, 0, 0, 0, &H74, &H65, &H73, &H74, 0, 0, 0, 0, 1})
        Dim setup As Byte() = {5, &H76, &H6F, &H72, &H62, &H69, &H73, 0, 0, 0, 0, 1}
        Dim data As New List(Of Byte)
        data.AddRange(OggPage(2, 0, 0, {id.ToArray()}))
        data.AddRange(OggPage(0, 0, 1, {comment.ToArray(), setup}))
        data.AddRange(OggPage(4, 8000, 2, {New Byte(9) {}}))
        Return data.ToArray()
    End Function

    Private Shared Function OggPage(ByVal flags As Byte, ByVal granule As Long, ByVal sequence As Integer, ByVal packets As Byte()()) As Byte()
        Dim lacing As New List(Of Byte), body As New List(Of Byte)
        For Each p As Byte() In packets
            For i As Integer = 1 To p.Length \ 255
                lacing.Add(255)
            Next
            lacing.Add(CByte(p.Length Mod 255))
            body.AddRange(p)
        Next
        Dim page As New List(Of Byte)(New Byte() {&H4F, &H67, &H67, &H53, 0, flags})
        page.AddRange(BitConverter.GetBytes(granule))
        page.AddRange(BitConverter.GetBytes(&H1234))
        page.AddRange(BitConverter.GetBytes(sequence))
        page.AddRange(New Byte() {0, 0, 0, 0, CByte(lacing.Count)})
        page.AddRange(lacing)
        page.AddRange(body)
        Dim bytes As Byte() = page.ToArray()
        Dim crc As UInteger = 0
        For Each b As Byte In bytes
            crc = crc Xor (CUInt(b) << 24)
            For k As Integer = 1 To 8
                crc = If((crc And &H80000000UI) <> 0, (crc << 1) Xor &H4C11DB7UI, crc << 1)
            Next
        Next
        BitConverter.GetBytes(crc).CopyTo(bytes, 22)
        Return bytes
    End Function

    ''' <summary>
    ''' Writes the audio and tags it with TagLib#; art, when asked, is a small PNG.
    ''' </summary>
    Private Shared Function WriteTagged(ByVal filePath As String, ByVal audio As Byte(), ByVal artist As String, ByVal title As String, _
                                        ByVal album As String, Optional ByVal track As UInteger = 0, Optional ByVal withArt As Boolean = False) As String
        System.IO.File.WriteAllBytes(filePath, audio)
        Using f As TagLib.File = TagLib.File.Create(filePath)
            f.Tag.Performers = New String() {artist}
            f.Tag.Title = title
            f.Tag.Album = album
            f.Tag.Genres = New String() {"Jazz"}
            f.Tag.Year = 1999
            f.Tag.Track = track
            If withArt Then
                Using bmp As New Bitmap(20, 10), ms As New MemoryStream
                    Graphics.FromImage(bmp).Clear(Color.Red)
                    bmp.Save(ms, Imaging.ImageFormat.Png)
                    f.Tag.Pictures = New TagLib.IPicture() {New TagLib.Picture(New TagLib.ByteVector(ms.ToArray()))}
                End Using
            End If
            f.Save()
        End Using
        Return filePath
    End Function
#End Region

    <Fact>
    Public Sub ScanFillsDatabaseWithTagsAndFindsDeletedFileNotFound()
        Dim folder As String = TempFolder()
        Dim mp3 As String = WriteTagged(Path.Combine(folder, "one.mp3"), Mp3Bytes(), "Scan Artist", "First Song", "Scan Album", 3, True)
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        Dim wav As String = WriteTagged(Path.Combine(folder, "sub", "two.wav"), WavBytes(), "Wave Artist", "Second Song", "Wave Album", 7)
        Dim ogg As String = WriteTagged(Path.Combine(folder, "three.ogg"), OggBytes(), "Ogg Artist", "Third Song", "Ogg Album", 1)
        Dim m3u As String = Path.Combine(folder, "list.m3u")
        System.IO.File.WriteAllText(m3u, mp3 & vbLf & "http://127.0.0.1:8731/stream" & vbLf)
        ScanOnly(folder)
        Using db As New DalraLinDB
            FullScan(New Monitor(db))

            Using ft As DalraLinDB.AudioFileTable = db.GetAudioFileDBData(mp3, True, True)
                Assert.Equal("Scan Artist", ft.Artist)
                Assert.Equal("First Song", ft.Title)
                Assert.Equal("Scan Album", ft.Album)
                Assert.Equal("Jazz", ft.Genre)
                Assert.Equal(1999, ft.Year)
                Assert.Equal(3, ft.TrackNumber)
                Assert.Equal("MP3", ft.Format)
                Assert.Equal(128, ft.Bitrate)
                Assert.Equal(New FileInfo(mp3).Length, ft.FileSize)
                Assert.True(ft.HasAlbumArt)
                Assert.Equal(20, ft.AlbumArt.Width)
                Assert.NotNull(ft.AlbumArtThumbnail)
                Assert.Equal(DalraLinDB.MD5FileHash(mp3), ft.MD5Hash)
            End Using
            Using ft As DalraLinDB.AudioFileTable = db.GetAudioFileDBData(wav)
                Assert.Equal("Wave Artist", ft.Artist)
                Assert.Equal("Second Song", ft.Title)
                Assert.Equal(7, ft.TrackNumber)
                Assert.Equal("WAV", ft.Format)
                Assert.Equal(1, ft.LengthSeconds)
            End Using
            Using ft As DalraLinDB.AudioFileTable = db.GetAudioFileDBData(ogg)
                Assert.Equal("Ogg Artist", ft.Artist)
                Assert.Equal("Ogg Album", ft.Album)
                Assert.Equal("OGG", ft.Format)
            End Using
            Dim pl As DalraLinDB.PlaylistFileTable = db.GetPlaylistFileDBData(m3u)
            Assert.Equal("M3U", pl.Format)
            Assert.True(pl.ContainsFiles)
            Assert.True(pl.ContainsStreams)

            System.IO.File.Delete(wav)
            FullScan(New Monitor(db))
            Assert.Null(db.GetAudioFileDBData(wav))
            Assert.Equal(DateTime.MinValue.AddTicks(1), db.GetAudioFileLastModifyDate(wav, True))
            Assert.NotNull(db.GetAudioFileDBData(mp3))
        End Using
    End Sub

    <Fact>
    Public Sub FileCreatedInWatchedFolderReachesDatabase()
        Dim folder As String = TempFolder(), outside As String = TempFolder()
        ScanOnly(folder)
        Using db As New DalraLinDB
            Dim monitor As New Monitor(db)
            monitor.StartRealtimeMonitor()
            Try
                Dim written As String = WriteTagged(Path.Combine(outside, "new.mp3"), Mp3Bytes(), "Watched Artist", "Arrived", "Watched Album")
                Dim arrived As String = Path.Combine(folder, "new.mp3")
                System.IO.File.Move(written, arrived)
                Dim ft As DalraLinDB.AudioFileTable = Nothing
                Dim sw As Stopwatch = Stopwatch.StartNew()
                Do While ft Is Nothing AndAlso sw.Elapsed.TotalSeconds < 30
                    Threading.Thread.Sleep(200)
                    ft = db.GetAudioFileDBData(arrived)
                Loop
                Assert.NotNull(ft)
                Assert.Equal("Watched Artist", ft.Artist)
                Assert.Equal("Arrived", ft.Title)
            Finally
                monitor.StopAllMonitors()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ArtistMenuListsArtistsAndGoingInListsTheirSongs()
        Dim folder As String = TempFolder()
        Dim tag As String = Guid.NewGuid().ToString("N").Substring(0, 6)
        WriteTagged(Path.Combine(folder, "a1.mp3"), Mp3Bytes(), "Alpha " & tag, "Song A1", "Album A", 1)
        WriteTagged(Path.Combine(folder, "a2.mp3"), Mp3Bytes(), "Alpha " & tag, "Song A2", "Album A", 2)
        WriteTagged(Path.Combine(folder, "b1.mp3"), Mp3Bytes(), "Beta " & tag, "Song B1", "Album B", 1)
        ScanOnly(folder)
        Using db As New DalraLinDB
            FullScan(New Monitor(db))

            Dim lmb As New MenuBuilder(db)
            Dim artistsEntry As LibraryEntry = Entries(lmb).First(Function(e) e.SubmenuKey = "LibArtists")
            Assert.True(lmb.NextMenu(artistsEntry.SubmenuKey, artistsEntry))
            Dim texts As List(Of String) = Entries(lmb).Select(Function(e) e.Text).ToList()
            Assert.Contains("Alpha " & tag & " (2)", texts)
            Assert.Contains("Beta " & tag & " (1)", texts)

            Dim alpha As LibraryEntry = Entries(lmb).First(Function(e) e.Text.StartsWith("Alpha " & tag))
            Assert.True(lmb.NextMenu(alpha.SubmenuKey, alpha))
            ' Listed first: all the artist's songs; then the artist's albums.
            Dim allSongs As LibraryEntry = lmb.Items(0)
            Assert.Equal("Album A (2)", lmb.Items(1).Text)
            Assert.True(lmb.NextMenu(allSongs.SubmenuKey, allSongs))
            Assert.Equal(New String() {"Song A1", "Song A2"}, Entries(lmb).Select(Function(e) e.AVPLRef.Title).ToArray())
            Assert.True(lmb.LastIsQuery)
            Assert.True(lmb.PreviousMenu())
            Assert.Equal("LibArtistAlbums", lmb.CurrentMenu)
        End Using
    End Sub

    <Fact>
    Public Sub FavouriteToggledIsStored()
        Dim folder As String = TempFolder()
        Dim song As String = WriteTagged(Path.Combine(folder, "fav.mp3"), Mp3Bytes(), "Fav Artist", "Loved", "Fav Album")
        Dim list As String = Path.Combine(folder, "fav.m3u")
        System.IO.File.WriteAllText(list, song & vbLf)
        ScanOnly(folder)
        Using db As New DalraLinDB
            FullScan(New Monitor(db))
            Assert.False(db.IsAudioFileFavorite(song))
            db.IsAudioFileFavorite(song) = True
            db.IsPlaylistFavorite(list) = True
        End Using
        Using db As New DalraLinDB
            Assert.True(db.IsAudioFileFavorite(song))
            Assert.True(db.IsPlaylistFavorite(list))
            ' A later scan of the changed file keeps it.
            System.IO.File.SetLastWriteTime(song, DateTime.Now.AddMinutes(1))
            FullScan(New Monitor(db))
            Assert.True(db.IsAudioFileFavorite(song))

            Dim lmb As New MenuBuilder(db)
            Assert.True(lmb.NextMenu("LibFavoriteSongs"))
            Assert.Contains(song, Entries(lmb).Select(Function(e) e.AVPLRef.FilePath))
            Assert.True(lmb.NextMenu("LibFavoritePlaylists"))
            Assert.Contains(list, Entries(lmb).Select(Function(e) e.PlaylistPath))

            db.IsAudioFileFavorite(song) = False
            Assert.False(db.IsAudioFileFavorite(song))
        End Using
    End Sub
End Class
