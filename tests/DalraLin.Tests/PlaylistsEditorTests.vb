Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports NorveTec.DalraLin
Imports NorveTec.DalraLin.Playlists

''' <summary>
''' The now-playing lists and the playlist editor, through the main form's own menus, long-press
''' menu items and dialogs. Each test starts the form on empty list caches.
''' </summary>
Public Class PlaylistsEditorTests
    Implements IDisposable

    ''' <summary>
    ''' The paths FileEntry makes point into this folder, though no file is written there.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "dalralin-tests", Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Not ReadOnly, because the restart test swaps in a new form; Dispose disposes whichever one
    ''' is current.
    ''' </summary>
    Private _form As DalraLinMain

    Public Sub New()
        Directory.CreateDirectory(_folder)
        Language.LoadLanguage(Settings.LanguageFolder, Settings.LanguageFolderDefault)
        ErrorLog.LogPath = Path.Combine(Path.GetTempPath(), "dalralin-playlists-tests.log")
        ' The three now-playing caches and the editor's are deleted so the form's Load starts on
        ' empty lists; File.Delete does nothing when a file is already absent.
        For Each cache As String In New String() {Settings.NowPlayingMusicPath, Settings.NowPlayingPodcastPath, Settings.NowPlayingRadioPath, Settings.EditorPath}
            System.IO.File.Delete(cache)
        Next
        _form = StartForm()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _form.Dispose()
    End Sub

#Region "Helpers"
    ''' <summary>Shows the main form (its Load reads the list caches); what runs after load is left out.</summary>
    Private Shared Function StartForm() As DalraLinMain
        Dim f As New DalraLinMain
        f.Show()
        ' Turned off right after Show, so only Load's work has been done when a test begins.
        CType(Member(f, "TimerAfterLoad"), System.Windows.Forms.Timer).Enabled = False
        Return f
    End Function

    Private Sub Click(ByVal o As Object, ByVal menuItem As String)
        ' The menu item is read from any object's member, so it serves the main form and its
        ' dialogs alike.
        CType(Member(o, menuItem), MenuItem).PerformClick()
    End Sub

    Private Function List(ByVal name As String) As AVPLPlaylist
        Return CType(Member(_form, name), AVPLPlaylist)
    End Function

    Private Sub ShowTab(ByVal indexField As String)
        ' The index stored in the named field and False are passed on, switching views as the
        ' strip would; menus such as open-playlist act on the view shown.
        _form.GetType.GetMethod("SetSlidingButtonStripIndex", Flags).Invoke(_form, New Object() {Member(_form, indexField), False})
    End Sub

    ''' <summary>What a long press leaves for the long-press menu: the pressed entry.</summary>
    Private Sub Press(ByVal entry As AVPLPlaylistEntry)
        ' The field the long-press menu handlers read for their entry is set directly, so a
        ' following menu click acts on this entry with no real long press.
        _form.GetType.GetField("_contextMenuAVPLE", Flags).SetValue(_form, entry)
    End Sub

    Private Function FileEntry(ByVal title As String) As AVPLPlaylistEntry
        ' The title doubles as the file name, e.g. "a" points to a.mp3 in the test folder.
        Return New AVPLPlaylistEntry With {.Type = AVPLPlaylistEntry.EntryType.File, .FilePath = Path.Combine(_folder, title & ".mp3"), .Title = title}
    End Function

    Private Shared Function Titles(ByVal avpl As AVPLPlaylist) As String()
        ' Text rather than Title; for entries made by FileEntry it gives the title, as the
        ' assertions show.
        Return avpl.Entries.Select(Function(e) e.Text).ToArray
    End Function

    Private Shared Sub WaitForCacheSave(ByVal f As DalraLinMain)
        Dim sw As Stopwatch = Stopwatch.StartNew
        ' Polls every 20 ms until the form clears its save-thread field, giving up after 10
        ' seconds, so a stuck save fails the reload check instead of hanging.
        While Member(f, "_cacheSaveThread") IsNot Nothing AndAlso sw.ElapsedMilliseconds < 10000
            Thread.Sleep(20)
        End While
    End Sub
#End Region

    <Fact>
    Public Sub PlsFileOpenedIntoRadioListGivesItsStreams()
        Dim pls As String = Path.Combine(_folder, "stations.pls")
        System.IO.File.WriteAllText(pls, "[playlist]" & vbLf & "NumberOfEntries=2" & vbLf & "File1=http://127.0.0.1:8731/one" & vbLf & "Title1=One" & vbLf &
                                    "File2=http://127.0.0.1:8731/two" & vbLf & "Title2=Two" & vbLf & "Version=2" & vbLf)
        ShowTab("_radioIndex")
        ' The answer is registered before the click that opens the dialog; it points SelectFile at
        ' the test folder, types the name and confirms.
        AnswerDialog(Of SelectFile)(Sub(sf)
                                        sf.GetType.GetField("_folder", Flags).SetValue(sf, _folder)
                                        CType(Member(sf, "TextBox1"), TextBox).Text = "stations.pls"
                                        Click(sf, "MenuItemOK")
                                    End Sub)
        ' With the radio view shown, the opened playlist goes into the radio list.
        Click(_form, "_menuItemOpenPlaylistFile")
        Dim radio As AVPLPlaylist = List("_radioPlaylist")
        Assert.Equal(New String() {"One", "Two"}, Titles(radio))
        Assert.True(radio.Entries.All(Function(e) e.IsStream))
        Assert.Equal("http://127.0.0.1:8731/two", radio.Entries(1).StreamURLs(0).ToString)
    End Sub

    <Fact>
    Public Sub NowPlayingEntryIsRemovedAndAnotherMovedUp()
        ShowTab("_musicIndex")
        ' The Up button on the list while it is still empty moves to nothing.
        _form.GetType.GetMethod("ProcessButtonPress", Flags, Nothing, {GetType(ControlManager.ControlFunctions.Functions)}, Nothing).Invoke(_form, New Object() {ControlManager.ControlFunctions.Functions.NavigateUp})
        Dim music As AVPLPlaylist = List("_musicPlaylist")
        Dim a As AVPLPlaylistEntry = FileEntry("a"), b As AVPLPlaylistEntry = FileEntry("b"), c As AVPLPlaylistEntry = FileEntry("c")
        music.Entries.AddRange({a, b, c})
        Press(b)
        ' Removing b leaves a, c; moving c up then gives c, a.
        Click(_form, "ContextMenuItemNowPlayingRemoveItem")
        Press(c)
        Click(_form, "ContextMenuItemNowPlayingMoveUp")
        Assert.Equal(New AVPLPlaylistEntry() {c, a}, music.Entries.ToArray)
    End Sub

    <Fact>
    Public Sub StreamUrlsAreRefreshedFromItsPls()
        ' Random.Next excludes its upper bound, so the port is from 20000 to 29999, which makes a
        ' clash with another listener less likely.
        Dim port As Integer = New Random().Next(20000, 30000)
        Using server As New HttpListener
            server.Prefixes.Add("http://127.0.0.1:" & port & "/")
            server.Start()
            ' A single BeginGetContext: the listener answers one request, with a playlist of one
            ' /live URL.
            server.BeginGetContext(Sub(ar)
                                       Dim ctx As HttpListenerContext = server.EndGetContext(ar)
                                       Dim body As Byte() = System.Text.Encoding.ASCII.GetBytes("[playlist]" & vbLf & "NumberOfEntries=1" & vbLf & "File1=http://127.0.0.1:" & port & "/live" & vbLf)
                                       ctx.Response.OutputStream.Write(body, 0, body.Length)
                                       ctx.Response.Close()
                                   End Sub, Nothing)
            ShowTab("_radioIndex")
            ' The station starts with only a playlist URL and no stream URLs.
            Dim station As New AVPLPlaylistEntry With {.Type = AVPLPlaylistEntry.EntryType.Stream, .StreamTitle = "Station", .StreamPlaylistUrlString = "http://127.0.0.1:" & port & "/tune.pls"}
            List("_radioPlaylist").Entries.Add(station)
            Press(station)
            Click(_form, "ContextMenuItemNowPlayingRefreshStreamURLs")
            ' Single throws unless there is exactly one URL, so the refresh replaced the URLs and
            ' did not add to them.
            Assert.Equal("http://127.0.0.1:" & port & "/live", station.StreamURLs.Single.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub MusicListIsSavedAsUpdatedAndLoadedBackAfterRestart()
        ShowTab("_musicIndex")
        Dim first As AVPLPlaylistEntry = FileEntry("first")
        List("_musicPlaylist").Entries.AddRange({first, FileEntry("second")})
        Press(first)
        ' Moving first down gives second, first.
        Click(_form, "ContextMenuItemNowPlayingMoveDown")
        ' The save must finish before the form is disposed, so the new form's Load reads the
        ' complete cache.
        WaitForCacheSave(_form)
        _form.Dispose()
        ' Caches are only deleted by the constructor, so this Load reads what the old form saved.
        _form = StartForm()
        Assert.Equal(New String() {"second", "first"}, Titles(List("_musicPlaylist")))
    End Sub

    <Fact>
    Public Sub EditorListIsSortedReversedSavedAsAvplAndReadBack()
        ShowTab("_editorIndex")
        List("_editorPlaylist").Entries.AddRange({FileEntry("b"), FileEntry("c"), FileEntry("a")})
        Click(_form, "_menuItemEditorSortAlphaL1")
        Assert.Equal(New String() {"a", "b", "c"}, Titles(List("_editorPlaylist")))
        Click(_form, "_menuItemEditorReverse")
        Assert.Equal(New String() {"c", "b", "a"}, Titles(List("_editorPlaylist")))
        ' A unique name, since the file is saved outside the test folder.
        Dim name As String = "composed-" & Guid.NewGuid().ToString("N")
        AnswerDialog(Of GetStringDialog)(Sub(dlg)
                                             dlg.String = name
                                             Click(dlg, "MenuItemOK")
                                         End Sub)
        Click(_form, "_menuItemEditorSaveAs")
        ' The first library scan path if there is one, otherwise the application path, where the
        ' editor's save must have written it.
        Dim saved As String = Path.Combine(If(Settings.LibraryScanPaths.Count > 0, Settings.LibraryScanPaths(0), Settings.ApplicationPath), name & ".avpl")
        Dim readBack As AVPLPlaylist = PlaylistReader.ParseAVPLFile(saved)
        ' Deleted right after it is parsed and before the checks, so a failing check leaves no
        ' file behind.
        System.IO.File.Delete(saved)
        Assert.Equal(New String() {"c", "b", "a"}, Titles(readBack))
        ' The third entry read back keeps its full path.
        Assert.Equal(Path.Combine(_folder, "a.mp3"), readBack.Entries(2).FilePath)
    End Sub

    <Fact>
    Public Sub TappedEditorEntryIsEditedInPlaylistEntryEditor()
        ShowTab("_editorIndex")
        Dim station As New AVPLPlaylistEntry With {.Type = AVPLPlaylistEntry.EntryType.Stream, .StreamTitle = "Old"}
        List("_editorPlaylist").Entries.Add(station)
        AnswerDialog(Of PlaylistEntryEditor)(Sub(dlg)
                                                 CType(Member(dlg, "TextBoxStreamTitle"), TextBox).Text = "New"
                                                 ' One URL to a line; two CRLF-separated lines must
                                                 ' give two URLs, in order.
                                                 CType(Member(dlg, "TextBoxStreamURLs"), TextBox).Text = "http://127.0.0.1:8731/a" & vbCrLf & "http://127.0.0.1:8731/b"
                                                 Click(dlg, "MenuItemOK")
                                             End Sub)
        ' A tap on an editor entry opens the entry editor, whose answer must change this same
        ' object in place.
        _form.GetType.GetMethod("PrettyListMiddle_ItemClicked", Flags).Invoke(_form, New Object() {_form, station, False})
        Assert.Equal("New", station.StreamTitle)
        Assert.Equal(New String() {"http://127.0.0.1:8731/a", "http://127.0.0.1:8731/b"}, station.StreamURLs.Select(Function(u) u.ToString).ToArray)
    End Sub

    <Fact>
    Public Sub EditorListIsSentToMusic()
        ShowTab("_editorIndex")
        List("_editorPlaylist").Entries.AddRange({FileEntry("x"), FileEntry("y")})
        Click(_form, "_menuItemEditorSendToNPMusic")
        Dim music As AVPLPlaylist = List("_musicPlaylist")
        Assert.Equal(New String() {"x", "y"}, Titles(music))
        ' The titles match, yet no music entry may be the same object as any editor entry.
        Assert.DoesNotContain(music.Entries, Function(e) List("_editorPlaylist").Entries.Any(Function(ed) ed Is e))
    End Sub

End Class
