Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports NorveTec.DalraLin
Imports NorveTec.DalraLin.Library.Plugin
Imports NorveTec.DalraLin.Playlists
Imports NorveTec.DalraLin.ControlManager.ControlFunctions

''' <summary>The internet radio directory plug-in (001), loaded and driven as the library's
''' MenuBuilder does, against the stand-in servers (stubs/Servers) on a stations file of the test's;
''' and a station it gives played by the main form through the engine stand-in (stubs/APEngine).</summary>
Public Class RadioTests
    Implements IDisposable

    Private Const StationsText As String =
        "2001|Rock Radio|Rock,Classic Rock|128|audio/mpeg|250|Some Band - Some Song" & vbLf &
        "2002|Jazz Lounge|Jazz|96|audio/mpeg|120|A Trio - Late Blue" & vbLf &
        "2003|Rock Talk|Talk,Rock|64|audio/aacp|80|The Show - Today" & vbLf

    Private ReadOnly _root As String = Path.GetFullPath(Path.Combine(Settings.ApplicationPath, "..", "..", "..", ".."))
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "dalralin-tests", Guid.NewGuid().ToString("N"))
    Private ReadOnly _server As Process
    Private _engine As AudioEngine
    Private _form As DalraLinMain
    ''' <summary>What the program's settings give the plug-in: the stand-in's address.</summary>
    Private _base As String

    ''' <summary>Starts the stand-in servers on a free port and reads the address they print.</summary>
    Public Sub New()
        Directory.CreateDirectory(_dir)
        Dim stations As String = Path.Combine(_dir, "stations.txt")
        System.IO.File.WriteAllText(stations, StationsText)
        Dim exe As String = Path.Combine(_root, "stubs", "Servers", "bin", "Debug", "DalraLinServers.exe")
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ --port 0 --stations """ & stations & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        _server = Process.Start(psi)
        ' "listening on http://127.0.0.1:N/"
        _base = _server.StandardOutput.ReadLine().Substring("listening on ".Length).TrimEnd("/"c)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closed as the program closes it, which stops its timers: a form only disposed keeps them
        ' running, and one playing a stream zeroes the shared track slider.
        If _form IsNot Nothing Then _form.Close()
        If _engine IsNot Nothing Then _engine.EndAudioEngine()
        _server.Kill()
        _server.WaitForExit()
    End Sub

    Private Sub AnswerSetting(ByVal section As String, ByVal key As String, ByRef value As String, ByRef keyFound As Boolean)
        If section = "Shoutcast" AndAlso (key = "APIBaseURL" OrElse key = "TuneInBaseURL") Then
            value = _base
            keyFound = True
        End If
    End Sub

    ''' <summary>The first type in Library's Shoutcast.dll that implements iLibraryPlugin, handlers
    ''' first, then language, colours and the first NextMenu("").</summary>
    Private Function OpenPlugin() As iLibraryPlugin
        Return OpenLibraryPlugin("Shoutcast.dll", AddressOf AnswerSetting)
    End Function

    ''' <summary>Chooses a key that loads in the background and waits for the plug-in to say so.</summary>
    Private Function LoadMenu(ByVal plugin As iLibraryPlugin, ByVal key As String) As iLibraryItem()
        Dim done As New ManualResetEvent(False)
        Dim completed As iLibraryPlugin.NextMenuAsyncCompletedEventHandler = Sub() done.Set()
        AddHandler plugin.NextMenuAsyncCompleted, completed
        Assert.False(plugin.NextMenu(key))
        Assert.True(done.WaitOne(20000))
        RemoveHandler plugin.NextMenuAsyncCompleted, completed
        Return plugin.Items
    End Function

    <Fact>
    Public Sub AllGenresThenAGenreGiveItsMp3Stations()
        Dim plugin As iLibraryPlugin = OpenPlugin()
        Dim genres As iLibraryItem() = LoadMenu(plugin, "browseall")
        Assert.Equal(New String() {"Classic Rock", "Jazz", "Rock", "Talk"}, genres.Select(Function(i) i.Text).ToArray)
        Dim stations As iLibraryItem() = LoadMenu(plugin, "Rock")
        Dim station As iLibraryItem = Assert.Single(stations)
        Assert.Equal("Rock Radio", station.AVPLRef.StreamTitle)
        Assert.Equal(NorveTec.DalraLin.Playlists.AVPLPlaylistEntry.EntryType.Stream, station.AVPLRef.Type)
        Assert.StartsWith(_base & "/sbin/tunein-station.pls?&id=2001&", station.AVPLRef.StreamPlaylistUrlString)
        ' Back goes to the genres, then to the plug-in's own menu.
        Assert.True(plugin.PreviousMenu())
        Assert.Equal(4, plugin.Items.Length)
    End Sub

    <Fact>
    Public Sub SearchFindsTheStationNamed()
        Dim plugin As iLibraryPlugin = OpenPlugin()
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim f As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Name = "SearchInputForm")
                                   If f Is Nothing Then Return
                                   timer.Stop()
                                   f.Controls.Find("TextBoxSearch", True)(0).Text = "lounge"
                                   ' The form's first menu item is Search.
                                   f.Menu.MenuItems(0).PerformClick()
                               End Sub
        timer.Start()
        Dim found As iLibraryItem() = LoadMenu(plugin, "search")
        timer.Dispose()
        Assert.Equal("Jazz Lounge", Assert.Single(found).AVPLRef.StreamTitle)
    End Sub

    <Fact>
    Public Sub UnreachableDirectoryGivesTheErrorItemAndBackReturnsToTheMenu()
        Dim closed As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        closed.Start()
        _base = "http://127.0.0.1:" & CType(closed.LocalEndpoint, Net.IPEndPoint).Port
        closed.Stop()
        Dim plugin As iLibraryPlugin = OpenPlugin()
        Dim items As iLibraryItem() = LoadMenu(plugin, "top50")
        Assert.Equal("Unable to parse SHOUTcast station list", Assert.Single(items).Subtext)
        Assert.True(plugin.PreviousMenu())
        Assert.Equal(5, plugin.Items.Length)
    End Sub

    <Fact>
    Public Sub LinkHandsTheSiteToTheBrowser()
        Dim log As String = Path.Combine(_dir, "xdg-open.log")
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("XDG_OPEN_LOG", log)
        Environment.SetEnvironmentVariable("PATH", Path.Combine(_root, "stubs") & ":" & oldPath)
        Try
            Dim plugin As iLibraryPlugin = OpenPlugin()
            Assert.True(plugin.NextMenu("link"))
            ' Nothing keeps the plug-in's menu on screen.
            Assert.Null(plugin.Items)
            WaitFor(Function() BrowserWasHanded(log))
            Assert.Equal(New String() {"http://www.shoutcast.com"}, System.IO.File.ReadAllLines(log))
        Finally
            Environment.SetEnvironmentVariable("PATH", oldPath)
            Environment.SetEnvironmentVariable("XDG_OPEN_LOG", Nothing)
        End Try
    End Sub

#Region "The station played by the main form"

    ''' <summary>Starts the engine stand-in and the main form as Main does, then plays the station
    ''' the plug-in lists under Rock as a tap on it in the Radio list does.</summary>
    Private Function PlayRockStation() As PlaybackLabel
        Language.LoadLanguage(Settings.LanguageFolder, Settings.LanguageFolderDefault)
        ErrorLog.LogPath = Path.Combine(_dir, "error.log")
        Dim plugin As iLibraryPlugin = OpenPlugin()
        LoadMenu(plugin, "browseall")
        Dim station As New AVPLPlaylistEntry(LoadMenu(plugin, "Rock")(0).AVPLRef, False)
        _engine = New AudioEngine
        _engine.StartAudioEngine()
        _form = New DalraLinMain
        _form.SetAudioEngine(_engine)
        _form.Show()
        CType(Member(_form, "TimerAfterLoad"), System.Windows.Forms.Timer).Enabled = False
        Dim radio As AVPLPlaylist = CType(Member(_form, "_radioPlaylist"), AVPLPlaylist)
        radio.Entries.Clear()
        radio.Entries.Add(station)
        _form.GetType.GetMethod("LoadAndPlayPLEFromNowPlayingList", Flags).Invoke(_form, New Object() {station, radio})
        Return CType(Member(_form, "PlaybackLabelTop"), PlaybackLabel)
    End Function

    <Fact>
    Public Sub PlayedStationShowsItsNameAndTheTitleTheServerSends()
        Dim label As PlaybackLabel = PlayRockStation()
        Assert.True(WaitFor(Function() label.Title = "Some Song"))
        Assert.Equal("Some Band", label.Artist)
        Assert.True(WaitFor(Function() label.StatusMessage = "Rock Radio - 128 kbps"))
    End Sub

    <Fact>
    Public Sub SongMemorizedTwiceIsWrittenOnce()
        System.IO.File.Delete(Settings.MemorizedSongsPath)
        Dim label As PlaybackLabel = PlayRockStation()
        Assert.True(WaitFor(Function() label.Title = "Some Song"))
        Dim press As MethodInfo = GetType(DalraLinMain).GetMethod("ProcessButtonPress", Flags, Nothing, New Type() {GetType(Functions)}, Nothing)
        press.Invoke(_form, New Object() {Functions.AddStationtoFavoritelist})
        Assert.True(label.ShowMemorizeIcon)
        press.Invoke(_form, New Object() {Functions.AddStationtoFavoritelist})
        Dim lines As String() = System.IO.File.ReadAllLines(Settings.MemorizedSongsPath)
        Assert.Equal(New String() {"Artist: Some Band", "Title: Some Song", "Station: Rock Radio"}, lines.Take(3).ToArray)
        Assert.Equal(5, lines.Length)
    End Sub
#End Region
End Class
