Imports NorveTec.DalraLin
Imports NorveTec.DalraLin.Playlists

''' <summary>What the library parts do for the program: INI files, language, error log, playlists.</summary>
Public Class LibraryPartsTests

    ''' <summary>
    ''' Each call makes a new folder under the temp path, named by a GUID in "N" form (32 hex
    ''' digits, no hyphens). Tests therefore never share or overwrite each other's files. The
    ''' folders are not removed afterwards.
    ''' </summary>
    Private Shared Function TempFolder() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "dalralin-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    <Fact>
    Public Sub IniFileIsReadChangedAndSaved()
        Dim p As String = Path.Combine(TempFolder(), "a.ini")
        System.IO.File.WriteAllText(p, "[General]" & vbCrLf & "Name=First" & vbCrLf & "Count=3" & vbCrLf & "[A]" & vbCrLf & "K=1" & vbCrLf)
        Dim ini As New NorveTec.Ini.File(p)
        Assert.Equal("First", ini.Section("general").StringValue("name"))
        Assert.Equal("1", ini.Section("a").StringValue("k"))
        ' Count is changed in memory from 3 to 4 before Save writes the file.
        ini.Section("General").IntegerValue("Count") = 4
        ini.AddSection("New")
        ini.Section("New").Add("Flag", True)
        ini.Save(p)
        ' Reading a second File object from the same path proves that Save wrote the changes, not
        ' just that the first object kept them.
        Dim again As New NorveTec.Ini.File(p)
        Assert.Equal(4, again.Section("General").IntegerValueNoNull("Count", 0))
        Assert.True(again.Section("New").BooleanValueNoNull("Flag", False))
        ' K belongs to [A], so General must not contain it. Keys stay in their own section across
        ' a save.
        Assert.False(again.Section("General").ContainsKey("K"))
        ' A section that is not in the file gives Nothing rather than an exception.
        Assert.Null(again.Section("Missing"))
    End Sub

    <Fact>
    Public Sub LanguageStringFallsBackToDefaultThenMissingMarker()
        ' Two folders, each holding an a.ini of the same name. The first stands for the chosen
        ' language and the second for the default one.
        Dim main As String = TempFolder(), fallback As String = TempFolder()
        System.IO.File.WriteAllText(Path.Combine(main, "a.ini"), "[Strings]" & vbCrLf & "Hello=Hallo" & vbCrLf)
        System.IO.File.WriteAllText(Path.Combine(fallback, "a.ini"), "[Strings]" & vbCrLf & "Hello=Hello" & vbCrLf & "Bye=Goodbye" & vbCrLf)
        Language.LoadLanguage(main, fallback)
        ' "HELLO" differs in case from the key "Hello" and is still found in the main file.
        Assert.Equal("Hallo", Language.GetLanguageString("HELLO"))
        ' Bye exists only in the default file, so it comes back with "[ENG] " in front.
        Assert.Equal("[ENG] Goodbye", Language.GetLanguageString("Bye"))
        ' A key found in neither file gives the missing marker with the key's name in it.
        Assert.Equal("<Missing: Nope>", Language.GetLanguageString("Nope"))
    End Sub

    <Fact>
    Public Sub ErrorLogWritesLinesAndTrimsToItsRowLimit()
        Dim p As String = Path.Combine(TempFolder(), "error.log")
        ErrorLog.Language = Language.GetLanguageReader()
        ErrorLog.LogPath = p
        ErrorLog.MaxRows = 2
        For i As Integer = 1 To 5
            ErrorLog.WriteToErrorLog("line " & i)
        Next
        ' ErrorLog's settings are shared, so the limit is set to -1 before the file is read rather
        ' than left at 2.
        ErrorLog.MaxRows = -1
        Dim lines As String() = System.IO.File.ReadAllLines(p)
        Assert.Equal(3, lines.Length)
        Assert.EndsWith("line+5", lines(2))
        Assert.EndsWith("line+3", lines(0))
    End Sub

    <Fact>
    Public Sub M3uWithExtinfAndFolderLineIsRead()
        Dim folder As String = TempFolder()
        System.IO.File.WriteAllText(Path.Combine(folder, "one.mp3"), "")
        System.IO.File.WriteAllText(Path.Combine(folder, "two.mp3"), "")
        ' The playlist gives four entries. These are the stream, with length and title taken from
        ' #EXTINF; the folder line, which becomes its two files one.mp3 and two.mp3; and the
        ' rooted path last. That is 1 + 2 + 1 = 4.
        Dim pl As StandardPlaylist = PlaylistReader.ParseM3UString("#EXTM3U" & vbLf & "#EXTINF:123,Artist - Song" & vbLf & "http://127.0.0.1/stream" & vbLf & folder & vbLf & "\Music\Album\three.mp3" & vbLf)
        Assert.Equal(4, pl.Entries.Count)
        ' A line without #EXTINF is titled by its file name.
        Assert.Equal("three.mp3", pl.Entries(3).Title)
        Assert.Equal(123, pl.Entries(0).Length)
        Assert.Equal("Artist - Song", pl.Entries(0).Title)
        Assert.Equal("http://127.0.0.1/stream", pl.Entries(0).Location)
        Assert.Contains(pl.Entries, Function(e) e.Location.EndsWith("two.mp3"))
        ' A rooted path stays as it is.
        Assert.Contains(AVPLPlaylist.FromStandardPlaylist(pl).Entries, Function(e) e.FilePath = Path.Combine(folder, "two.mp3"))
    End Sub

    <Fact>
    Public Sub PlsIsRead()
        ' Length1 is -1 and Length2 is the unparsable "x", and entry 2 has no Title.
        Dim pl As StandardPlaylist = PlaylistReader.ParsePLSString("[playlist]" & vbLf & "NumberOfEntries=2" & vbLf & "File1=http://127.0.0.1/a" & vbLf & "Title1=A" & vbLf & "Length1=-1" & vbLf & "File2=http://127.0.0.1/b" & vbLf & "Length2=x" & vbLf)
        Assert.Equal(2, pl.Entries.Count)
        Assert.Equal("A", pl.Entries(0).Title)
        Assert.Equal("http://127.0.0.1/b", pl.Entries(1).Location)
        ' Neither the negative nor the unparsable length counts as an error on load.
        Assert.False(pl.ErrorsOnLoad)
    End Sub

    <Fact>
    Public Sub AvplIsSavedAndReadBack()
        Dim p As String = Path.Combine(TempFolder(), "list.avpl")
        Dim pl As New AVPLPlaylist()
        ' One entry is a file and one is a stream, so both kinds are saved and parsed back.
        Dim f As New AVPLPlaylistEntry() With {.Type = AVPLPlaylistEntry.EntryType.File, .FilePath = "/music/a.mp3", .Artist = "Someone", .Title = "Song"}
        Dim s As New AVPLPlaylistEntry() With {.Type = AVPLPlaylistEntry.EntryType.Stream, .StreamTitle = "Station", .StreamPlaylistUrlString = "http://127.0.0.1:8731/tune.pls"}
        pl.Entries.Add(f)
        pl.Entries.Add(s)
        pl.SaveToFile(p)
        Dim back As AVPLPlaylist = PlaylistReader.ParseAVPLFile(p)
        Assert.Equal(2, back.Count)
        Assert.Equal("/music/a.mp3", back.Entries(0).FilePath)
        Assert.Equal("Someone", back.Entries(0).Artist)
        Assert.Equal(AVPLPlaylistEntry.EntryType.Stream, back.Entries(1).Type)
        Assert.Equal("Station", back.Entries(1).StreamTitle)
        ' A path that does not exist gives Nothing rather than an exception.
        Assert.Null(PlaylistReader.ParseAVPLFile(Path.Combine(TempFolder(), "none.avpl")))
    End Sub
    <Fact>
    Public Sub SettingsAreReadWithAMissingKeyCopiedInFromTheOriginal()
        ' This is the program's real settings file. Its text is kept, or Nothing when it is
        ' absent, so the Finally block can restore or delete it.
        Dim saved As String = If(System.IO.File.Exists(Settings.INISettingsPath), System.IO.File.ReadAllText(Settings.INISettingsPath), Nothing)
        Try
            ' Only one key is written in [Control]. Every other value has to come from the
            ' original file.
            System.IO.File.WriteAllText(Settings.INISettingsPath, "[Control]" & vbCrLf & "LongPressTime = 777" & vbCrLf)
            Settings.ReloadSettingsIni()
            Assert.Equal(777, Settings.LongPressTime)
            Dim original As New NorveTec.Ini.File(Settings.INISettingsOriginalPath)
            ' RewTimerInterval is missing from the written file, so the value the settings report
            ' must be the original's.
            Assert.Equal(original.Section("Control").IntegerValue("RewTimerInterval"), Settings.RewTimerInterval)
            Dim written As New NorveTec.Ini.File(Settings.INISettingsPath)
            ' The reload also writes the merged file back. It keeps the test's 777 and copies in
            ' the missing key and the whole Library section.
            Assert.Equal(777, written.Section("Control").IntegerValue("LongPressTime"))
            Assert.True(written.Section("Control").ContainsKey("RewTimerInterval"))
            Assert.NotNull(written.Section("Library"))
        Finally
            If saved Is Nothing Then System.IO.File.Delete(Settings.INISettingsPath) Else System.IO.File.WriteAllText(Settings.INISettingsPath, saved)
            ' Reloading after the restore makes the shared Settings values match the file again
            ' for the tests that follow.
            Settings.ReloadSettingsIni()
        End Try
    End Sub

    <Fact>
    Public Sub SkinColoursAreReadFromSkinIni()
        Dim ini As New NorveTec.Ini.File(Path.Combine(Settings.SkinPath, "skin.ini"))
        ' The skin stores the colour as "r, g, b" text. For example, "10, 20, 30" splits and
        ' parses to {10, 20, 30}.
        Dim rgb As Integer() = ini.Section("Lists").StringValue("TextColorPrimary").Split(","c).Select(Function(v) Integer.Parse(v.Trim)).ToArray
        ' Colours are compared by ToArgb, because Color equality also looks at how a colour was
        ' made, not only its ARGB value.
        Assert.Equal(System.Drawing.Color.FromArgb(rgb(0), rgb(1), rgb(2)).ToArgb, Skin.ListTextColorPrimary.ToArgb)
        ' An image in the skin's folder is the button's.
        Dim image As String = Path.Combine(Settings.SkinPath, "Button_Play_Normal.png")
        ' A 7 by 5 PNG is written under the play button's normal-state file name.
        Using bmp As New System.Drawing.Bitmap(7, 5), png As FileStream = System.IO.File.Create(image)
            bmp.Save(png, System.Drawing.Imaging.ImageFormat.Png)
        End Using
        Try
            ' A width of 7 shows the button's bitmap came from this file.
            Assert.Equal(7, Skin.SkinBitmapButton_PlayNormal.Width)
        Finally
            ' The image is deleted even when the assertion fails.
            System.IO.File.Delete(image)
        End Try
    End Sub
End Class
