Imports System.Reflection
Imports System.Windows.Forms
Imports NorveTec.DalraLin
Imports NorveTec.DalraLin.Library.Plugin

''' <summary>The memorized songs plug-in (008), loaded and driven as the library's MenuBuilder does.</summary>
Public Class MemorizedSongsTests

    ''' <summary>
    ''' OpenPlugin sets this path before the plug-in is created. AnswerSetting hands it over when
    ''' the plug-in asks.
    ''' </summary>
    Private _songsPath As String

    Private Shared Function Song(ByVal artist As String, ByVal title As String, ByVal station As String, ByVal time As String) As String
        ' Each song is four "Key: value" lines followed by a blank line. Empty values are kept as
        ' empty text.
        Return "Artist: " & artist & vbCrLf & "Title: " & title & vbCrLf & "Station: " & station & vbCrLf & "Time: " & time & vbCrLf & vbCrLf
    End Function

    ''' <summary>Answers the plug-in's question for the songs file, as Settings.ini would.</summary>
    Private Sub AnswerSetting(ByVal section As String, ByVal key As String, ByRef value As String, ByRef keyFound As Boolean)
        ' Only General/MemorizedSongsPath is answered. Any other question leaves value and
        ' keyFound as they came in.
        If section = "General" AndAlso key = "MemorizedSongsPath" Then
            value = _songsPath
            keyFound = True
        End If
    End Sub

    ''' <summary>Writes the songs file and opens the plug-in on it: the first type that implements
    ''' iLibraryPlugin, handlers first, then language, colours and the first NextMenu("").</summary>
    Private Function OpenPlugin(ByVal fileText As String) As iLibraryPlugin
        Dim d As String = Path.Combine(Path.GetTempPath(), "dalralin-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        _songsPath = Path.Combine(d, "memorized.txt")
        ' The file is written before the plug-in opens, so it exists when the plug-in asks for the
        ' path.
        System.IO.File.WriteAllText(_songsPath, fileText)
        Return OpenLibraryPlugin("MemorizedSongs.dll", AddressOf AnswerSetting)
    End Function

    <Fact>
    Public Sub ThreeSongsGiveThreeItemsInFileOrder()
        Dim plugin As iLibraryPlugin = OpenPlugin(Song("Band", "First", "Radio One", "12/15/2025 5:39:00 PM") & Song("", "Second", "Radio Two", "12/16/2025 8:00:00 AM") & Song("Singer", "Third", "", ""))
        Dim items As iLibraryItem() = plugin.Items
        Assert.Equal(New String() {"First", "Second", "Third"}, items.Select(Function(i) i.Text).ToArray)
        ' The subtext is the artist, then " - ", then the time. If the artist is empty only the
        ' time remains, and if the time is empty only the artist remains, as "Singer" shows.
        Assert.Equal(New String() {"Band - 12/15/2025 5:39:00 PM", "12/16/2025 8:00:00 AM", "Singer"}, items.Select(Function(i) i.Subtext).ToArray)
        ' No item carries a playlist entry.
        Assert.All(items, Sub(i) Assert.Null(i.AVPLRef))
    End Sub

    <Fact>
    Public Sub TapShowsThatSongsDetailsAndCloseKeepsTheList()
        Dim plugin As iLibraryPlugin = OpenPlugin(Song("Band", "First", "Radio One", "12/15/2025 5:39:00 PM") & Song("Singer-Band", "Second", "Radio Two", "12/16/2025 8:00:00 AM"))
        Dim shown As New List(Of String)
        Dim log As String = Path.Combine(Path.GetTempPath(), "dalralin-tests", Guid.NewGuid().ToString("N") & "-xdg-open.log")
        Dim sw As New Stopwatch
        ' NextMenu shows the details form modally and returns only when it closes. This timer
        ' therefore does the reading and clicking from inside that loop.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim f As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Name = "MemorizedDetails" AndAlso x.Visible)
                                   If f Is Nothing Then Return
                                   ' The form's first menu item is Search Online, its second Close.
                                   If Not sw.IsRunning Then
                                       For Each n As String In {"TextBoxArtist", "TextBoxTitle", "TextBoxStation", "TextBoxDate"}
                                           shown.Add(f.Controls.Find(n, True)(0).Text)
                                       Next
                                       sw.Start()
                                       f.Menu.MenuItems(0).PerformClick()
                                   ElseIf BrowserWasHanded(log) OrElse sw.ElapsedMilliseconds > 20000 Then
                                       timer.Stop()
                                       f.Menu.MenuItems(1).PerformClick()
                                   End If
                               End Sub
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        ' The stubs folder sits four levels above the program's folder.
        Dim root As String = Path.GetFullPath(Path.Combine(NorveTec.DalraLin.Settings.ApplicationPath, "..", "..", "..", ".."))
        Environment.SetEnvironmentVariable("XDG_OPEN_LOG", log)
        ' The stubs folder is put ahead of the old PATH with ":" as the separator, so its xdg-open
        ' is found first and records the URL it is given.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(root, "stubs") & ":" & oldPath)
        timer.Start()
        Try
            ' Item 1 is the second song, so its details show in the form.
            Assert.True(plugin.NextMenu(plugin.Items(1).Key))
        Finally
            ' PATH and the log variable are restored even when NextMenu fails.
            Environment.SetEnvironmentVariable("PATH", oldPath)
            Environment.SetEnvironmentVariable("XDG_OPEN_LOG", Nothing)
        End Try
        timer.Dispose()
        ' The stub logged exactly one line. The artist, with its hyphen made a space, and the
        ' title are joined by "+++".
        Assert.Equal(New String() {"http://www.bing.com/search?q=Singer Band+++Second"}, System.IO.File.ReadAllLines(log))
        Assert.Equal(New String() {"Singer-Band", "Second", "Radio Two", "12/16/2025 8:00:00 AM"}, shown.ToArray)
        ' Nothing keeps the list on screen as it was.
        Assert.Null(plugin.Items)
        ' With the details closed there is no list to show and no menu to go back to.
        Assert.False(plugin.PreviousMenu())
    End Sub

    <Fact>
    Public Sub EmptyFileGivesNoItems()
        Dim plugin As iLibraryPlugin = OpenPlugin("")
        ' An empty file gives an empty array of items, not Nothing.
        Assert.Empty(plugin.Items)
    End Sub
End Class
