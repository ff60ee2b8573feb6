Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports NorveTec.DalraLin
Imports NorveTec.DalraLin.Library.Plugin

''' <summary>The internet radio directory plug-in (001), loaded and driven as the library's
''' MenuBuilder does, against the stand-in servers (stubs/Servers) on a stations file of the test's.</summary>
Public Class RadioTests
    Implements IDisposable

    Private Const StationsText As String =
        "2001|Rock Radio|Rock,Classic Rock|128|audio/mpeg|250|Some Band - Some Song" & vbLf &
        "2002|Jazz Lounge|Jazz|96|audio/mpeg|120|A Trio - Late Blue" & vbLf &
        "2003|Rock Talk|Talk,Rock|64|audio/aacp|80|The Show - Today" & vbLf

    Private ReadOnly _root As String = Path.GetFullPath(Path.Combine(Settings.ApplicationPath, "..", "..", "..", ".."))
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "dalralin-tests", Guid.NewGuid().ToString("N"))
    Private ReadOnly _server As Process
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
        Dim plugAssembly As Assembly = Assembly.LoadFrom(Path.Combine(Settings.ApplicationPath, "Shoutcast.dll"))
        Dim t As Type = plugAssembly.GetTypes.First(Function(x) x.GetInterfaces.Contains(GetType(iLibraryPlugin)))
        Dim plugin As iLibraryPlugin = CType(Activator.CreateInstance(t), iLibraryPlugin)
        AddHandler plugin.GetApplicationSetting, AddressOf AnswerSetting
        plugin.SetLanguageStrings(Language.GetLanguageReader)
        plugin.SetColors(New Colors)
        Assert.True(plugin.NextMenu(""))
        Return plugin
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
    Public Sub RefreshStringLoadsTheSameListInANewPlugin()
        Dim plugin As iLibraryPlugin = OpenPlugin()
        LoadMenu(plugin, "browseprimary")
        LoadMenu(plugin, "Jazz")
        Dim refresh As String = plugin.GetRefreshListString()
        Dim items As iLibraryItem() = OpenPlugin().RefreshListFromString(refresh)
        Assert.Equal("Jazz Lounge", Assert.Single(items).AVPLRef.StreamTitle)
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
            Dim waited As Integer = 0
            While Not System.IO.File.Exists(log) AndAlso waited < 10000
                Thread.Sleep(100)
                waited += 100
            End While
            Assert.Equal(New String() {"http://www.shoutcast.com"}, System.IO.File.ReadAllLines(log))
        Finally
            Environment.SetEnvironmentVariable("PATH", oldPath)
            Environment.SetEnvironmentVariable("XDG_OPEN_LOG", Nothing)
        End Try
    End Sub
End Class
