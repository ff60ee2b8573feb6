Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports NorveTec.DalraLin

''' <summary>
''' PodcastManager (006) against the stand-in servers (stubs/Servers) serving feeds and episodes
''' from a folder the test writes, by itself and through the main form's Library menu; the
''' subscriptions go to INI/Podcasts.ini, which is put back, as are the settings changed.
''' </summary>
Public Class PodcastTests
    Implements IDisposable

    ''' <summary>
    ''' Four levels above the application path is where the stubs folder is looked for.
    ''' </summary>
    Private ReadOnly _root As String = Path.GetFullPath(Path.Combine(Settings.ApplicationPath, "..", "..", "..", ".."))
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "dalralin-tests", Guid.NewGuid().ToString("N"))
    Private ReadOnly _feeds As String = Path.Combine(_dir, "feeds")
    ''' <summary>
    ''' Podcasts.ini is read when the instance is built, before Subscribe rewrites it, and Dispose
    ''' writes these bytes back.
    ''' </summary>
    Private ReadOnly _savedIni As Byte() = System.IO.File.ReadAllBytes(Settings.INIPodcastsPath)
    Private ReadOnly _server As Process
    Private ReadOnly _base As String
    ''' <summary>
    ''' Errors from WriteErrorOnMainThread, gathered under a lock; tests expect none.
    ''' </summary>
    Private ReadOnly _errors As New List(Of String)
    ''' <summary>
    ''' One value for each section and key pair of _savedSettings, found at index i \ 2.
    ''' </summary>
    Private ReadOnly _settingValues As New List(Of String)

    Public Sub New()
        ' VB runs field initializers before the constructor body, so _savedSettings, declared
        ' further down, is already filled here.
        For i As Integer = 0 To _savedSettings.Length - 1 Step 2
            _settingValues.Add(Settings.ValueString(_savedSettings(i), _savedSettings(i + 1)))
        Next
        Directory.CreateDirectory(_feeds)
        Dim stations As String = Path.Combine(_dir, "stations.txt")
        System.IO.File.WriteAllText(stations, "")
        Dim exe As String = Path.Combine(_root, "stubs", "Servers", "bin", "Debug", "DalraLinServers.exe")
        ' Port 0 lets the server pick a free port and print it; the station list is empty and the
        ' podcasts are served from _feeds.
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ --port 0 --stations """ & stations & """ --podcasts """ & _feeds & """")
        ' Shell execution must be off for the standard output to be redirected.
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        _server = Process.Start(psi)
        ' "listening on http://127.0.0.1:N/"
        _base = _server.StandardOutput.ReadLine().Substring("listening on ".Length) & "podcasts/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Kill()
        ' Waiting for the exit makes sure the server is gone before another test starts one.
        _server.WaitForExit()
        System.IO.File.WriteAllBytes(Settings.INIPodcastsPath, _savedIni)
        System.IO.File.Delete(Settings.PodcastDownloadTemporaryPath)
        For i As Integer = 0 To _savedSettings.Length - 1 Step 2
            ' i \ 2 turns a pair's start into its value's place, e.g. the pair at 4 into value 2.
            Settings.ValueString(_savedSettings(i), _savedSettings(i + 1)) = _settingValues(i \ 2)
        Next
        Using db As New DalraLinDB
            For Each pst As DalraLinDB.PodcastSubscriptionTable In db.GetAllSubscriptionPodcastFiles
                ' Only rows for files under this instance's folder are removed; Norm turns
                ' backslashes into slashes before the comparison.
                If Norm(pst.FilePath).StartsWith(_dir) Then db.RemoveSubscriptionPodcastFile(pst.Key)
            Next
        End Using
    End Sub

    Private Shared Function Norm(ByVal p As String) As String
        Return p.Replace("\"c, "/"c)
    End Function

    ''' <summary>Episode n of a feed: its own bytes under feeds/name/, published on day n.</summary>
    Private Sub WriteEpisodes(ByVal name As String, ByVal count As Integer)
        Directory.CreateDirectory(Path.Combine(_feeds, name))
        For n As Integer = 1 To count
            ' Chr(64 + n) gives 'A' for episode 1, 'B' for 2, and so on, 40000 times; Contents
            ' reads back the first character, so each file shows its episode.
            System.IO.File.WriteAllText(Path.Combine(_feeds, name, "ep" & n & ".bin"), New String(Chr(64 + n), 40000))
        Next
    End Sub

    Private Sub WriteRss(ByVal name As String, ByVal count As Integer, Optional ByVal query As String = "")
        WriteEpisodes(name, count)
        Dim items As String = ""
        For n As Integer = 1 To count
            ' Episode n is published on day n at 10:00 in "R" (RFC 1123) form, so a higher n is
            ' newer.
            items &= "<item><title>Episode " & n & "</title><pubDate>" & New DateTime(2024, 1, n, 10, 0, 0).ToString("R") & "</pubDate>" &
                     "<enclosure url=""" & _base & name & "/ep" & n & ".bin" & query & """ length=""40000"" type=""audio/mpeg""/></item>"
        Next
        System.IO.File.WriteAllText(Path.Combine(_feeds, name, "feed.rss"), "<?xml version=""1.0""?><rss version=""2.0""><channel><title>" & name & "</title>" & items & "</channel></rss>")
    End Sub

    Private Sub WriteAtom(ByVal name As String, ByVal count As Integer)
        WriteEpisodes(name, count)
        Dim entries As String = ""
        For n As Integer = 1 To count
            ' Each Atom entry has an alternate link to the feed's folder and an enclosure link to
            ' its episode.
            entries &= "<entry><title>Episode " & n & "</title><published>" & New DateTime(2024, 1, n, 10, 0, 0).ToString("yyyy-MM-ddTHH:mm:ssZ") & "</published>" &
                       "<link rel=""alternate"" href=""" & _base & name & "/""/><link rel=""enclosure"" href=""" & _base & name & "/ep" & n & ".bin"" type=""audio/ogg""/></entry>"
        Next
        System.IO.File.WriteAllText(Path.Combine(_feeds, name, "feed.atom"), "<?xml version=""1.0""?><feed xmlns=""http://www.w3.org/2005/Atom""><title>" & name & "</title>" & entries & "</feed>")
    End Sub

    ''' <summary>Podcasts.ini with one subscription a feed (index, feed file), each History 2, and
    ''' the folder each downloads to.</summary>
    Private Function Subscribe(ParamArray feeds As String()) As String()
        Dim ini As String = ""
        Dim folders As New List(Of String)
        For i As Integer = 0 To feeds.Length - 1
            ' Folders are numbered from 1: episodes1 for the first feed, episodes2 for the second.
            Dim folder As String = Path.Combine(_dir, "episodes" & i + 1)
            Directory.CreateDirectory(folder)
            folders.Add(folder)
            ' Index 9100 + i gives 9100 for the first feed and 9101 for the second, the numbers
            ' Recorded asks for.
            ini &= "[Subscription" & i + 1 & "]" & vbLf & "Index = " & 9100 + i & vbLf & "Title = " & feeds(i) & vbLf &
                   "URL = " & _base & feeds(i) & vbLf & "Location = " & folder & vbLf & "History = 2" & vbLf
        Next
        ' The whole file is rewritten, so a later call with fewer feeds drops the other
        ' subscriptions.
        System.IO.File.WriteAllText(Settings.INIPodcastsPath, ini)
        Return folders.ToArray
    End Function

    ''' <summary>Update now, as the Library menu does, and waits for the run to end.</summary>
    Private Sub UpdateNow(ByVal pcm As PodcastManager)
        ' Added before the run starts, so no error raised during it is missed.
        AddHandler pcm.WriteErrorOnMainThread, Sub(err)
                                                   SyncLock _errors
                                                       _errors.Add(err)
                                                   End SyncLock
                                               End Sub
        pcm.StartDownloadThread(True)
        ' It ends and lets the device sleep again.
        Dim dsm As DeviceSleepManager = CType(Member(pcm, "_dsm"), DeviceSleepManager)
        ' The run has ended only when IsUpdating is false and the sleep manager has let go as
        ' well.
        Assert.True(WaitFor(Function() Not pcm.IsUpdating AndAlso Not KeepsAwake(dsm)), "the update did not end")
    End Sub

    ''' <summary>The download URLs recorded for a subscription, newest first.</summary>
    Private Shared Function Recorded(ByVal index As Integer) As String()
        Using db As New DalraLinDB
            ' Each download URL is cut after its last slash, e.g. ".../rss/ep3.bin" gives
            ' "ep3.bin".
            Return db.GetAllSubscriptionPodcastFiles.Where(Function(p) p.Subscription = index).Select(Function(p) p.DownloadURL.Substring(p.DownloadURL.LastIndexOf("/"c) + 1)).ToArray
        End Using
    End Function

    ''' <summary>The contents of the files in a folder, sorted.</summary>
    Private Shared Function Contents(ByVal folder As String) As String()
        ' Only the first character of each file is taken and the results sorted, so the generated
        ' names do not decide the order.
        Return Directory.GetFiles(folder).Select(Function(f) System.IO.File.ReadAllText(f).Substring(0, 1)).OrderBy(Function(c) c).ToArray
    End Function

#Region "The main form"
    ''' <summary>
    ''' Section and key pairs; their values are saved by the constructor and put back by Dispose.
    ''' </summary>
    Private ReadOnly _savedSettings As String() = {"General", "SystemIdleTimerResetWhilePlaying", "General", "SaveNPCache", "Library", "PerformFullScanOnStartup", "Library", "MonitorScannedPathsRealtime", "Podcasts", "PodcastSubscriptionInterval"}

    ''' <summary>Whether a DeviceSleepManager holds the power requirement and runs its
    ''' power-notification loop.</summary>
    Private Shared Function KeepsAwake(ByVal dsm As DeviceSleepManager) As Boolean
        ' Both must hold: a non-zero handle and a running loop thread.
        Return CType(Member(dsm, "_hWavPowerReq"), IntPtr) <> IntPtr.Zero AndAlso Member(dsm, "_messageLoopThread") IsNot Nothing
    End Function

    ''' <summary>The main form as Main starts it, with the podcast manager, after its TimerAfterLoad
    ''' (no library scan, no now-playing lists saved), showing the Library.</summary>
    Private Function OpenForm(ByVal pcm As PodcastManager) As DalraLinMain
        Language.LoadLanguage(Settings.LanguageFolder, Settings.LanguageFolderDefault)
        ErrorLog.LogPath = Path.Combine(_dir, "error.log")
        ' Saving the caches, the full scan and realtime monitoring are all off, so only podcast
        ' work runs.
        Settings.ValueString("General", "SaveNPCache") = "0"
        Settings.ValueString("Library", "PerformFullScanOnStartup") = "0"
        Settings.ValueString("Library", "MonitorScannedPathsRealtime") = "0"
        Dim form As New DalraLinMain
        form.SetPodcastManager(pcm)
        form.Show()
        ' The form is ready once TimerAfterLoad has been disabled.
        Assert.True(WaitFor(Function() Not CType(Member(form, "TimerAfterLoad"), System.Windows.Forms.Timer).Enabled))
        Dim strip As IEnumerable(Of BottomStripButton) = CType(Member(form, "_buttonStripItems"), IEnumerable).Cast(Of BottomStripButton)
        ' The Library view is chosen through the strip button whose ViewIndexIndex equals the
        ' form's library index, as a tap would.
        strip.First(Function(b) b.ViewIndexIndex = CInt(Member(form, "_libraryIndex"))).OnItemSelected()
        Return form
    End Function
#End Region

    <Fact>
    Public Sub RssAndAtomFeedsGiveTheNewestHistoryEpisodes()
        WriteRss("rss", 3)
        WriteAtom("atom", 3)
        ' The oldest entry's enclosure link has no type, which Atom allows.
        Dim atom As String = Path.Combine(_feeds, "atom", "feed.atom")
        ' Removes the type from episode 1's enclosure link; that episode falls outside History 2
        ' in any case.
        System.IO.File.WriteAllText(atom, System.IO.File.ReadAllText(atom).Replace("ep1.bin"" type=""audio/ogg""", "ep1.bin"""))
        Dim folders As String() = Subscribe("rss/feed.rss", "atom/feed.atom")
        Using pcm As New PodcastManager
            UpdateNow(pcm)
        End Using
        Assert.Empty(_errors)
        ' History 2 keeps only episodes 3 and 2 of each feed.
        Assert.Equal(New String() {"ep3.bin", "ep2.bin"}, Recorded(9100))
        Assert.Equal(New String() {"ep3.bin", "ep2.bin"}, Recorded(9101))
        ' Episodes 2 and 3 (B, C), the oldest (A) not fetched; named by the code.
        Assert.Equal(New String() {"B", "C"}, Contents(folders(0)))
        Assert.Equal(New String() {"B", "C"}, Contents(folders(1)))
        ' Names must match the asserted pattern, with .mp3 for audio/mpeg and .ogg for audio/ogg.
        Assert.All(Directory.GetFiles(folders(0)), Sub(f) Assert.Matches("^rss_feed_rss_2401\d{6}_[0-9a-f]{5}0\.mp3$", Path.GetFileName(f)))
        Assert.All(Directory.GetFiles(folders(1)), Sub(f) Assert.Matches("^atom_feed_at_2401\d{6}_[0-9a-f]{5}0\.ogg$", Path.GetFileName(f)))
        ' Podcasts.ini written back with LastUpdate.
        Dim ini As New NorveTec.Ini.File(Settings.INIPodcastsPath)
        ' A completed run must write LastUpdate to both sections.
        Assert.True(ini.Section("Subscription1").LongValue("LastUpdate").HasValue)
        Assert.True(ini.Section("Subscription2").LongValue("LastUpdate").HasValue)
    End Sub

    <Fact>
    Public Sub ANewerEpisodeDeletesTheOldestKeptAndARemovedSubscriptionItsFiles()
        WriteRss("rss", 3)
        WriteAtom("atom", 3)
        Dim folders As String() = Subscribe("rss/feed.rss", "atom/feed.atom")
        Using pcm As New PodcastManager
            UpdateNow(pcm)
        End Using
        WriteRss("rss", 4)
        ' The feed grows to 4 episodes and the atom subscription is dropped from Podcasts.ini.
        Subscribe("rss/feed.rss")
        Using pcm As New PodcastManager
            UpdateNow(pcm)
        End Using
        Assert.Empty(_errors)
        Assert.Equal(New String() {"ep4.bin", "ep3.bin"}, Recorded(9100))
        ' Episode 4 in and episode 2 gone leaves C and D; the dropped subscription loses its
        ' records and files.
        Assert.Equal(New String() {"C", "D"}, Contents(folders(0)))
        Assert.Empty(Recorded(9101))
        Assert.Empty(Directory.GetFiles(folders(1)))
    End Sub

    <Fact>
    Public Sub CancelFromTheLibraryMenuStopsASlowDownloadAndLeavesNoPartialFile()
        ' The "?slow=4" query makes this a slow download, so there is time to cancel it.
        WriteRss("slow", 1, "?slow=4")
        Dim folders As String() = Subscribe("slow/feed.rss")
        Using pcm As New PodcastManager
            Dim form As DalraLinMain = OpenForm(pcm)
            Dim start As MenuItem = CType(Member(form, "_menuItemLibraryUpdatePodcastsStart"), MenuItem)
            Dim cancel As MenuItem = CType(Member(form, "_menuItemLibraryUpdatePodcastsCancel"), MenuItem)
            Dim dsm As DeviceSleepManager = CType(Member(pcm, "_dsm"), DeviceSleepManager)
            start.PerformClick()
            ' Cancel is sent only once bytes have arrived, so it lands in the middle of the
            ' download.
            Assert.True(WaitFor(Function() cancel.Enabled AndAlso CInt(Member(form, "_lastPodcastDownloadedBytes")) > 0), "no download shown")
            ' While a run is going on, start is disabled and the device is kept awake.
            Assert.False(start.Enabled)
            Assert.True(KeepsAwake(dsm))
            cancel.PerformClick()
            Assert.True(WaitFor(Function() start.Enabled AndAlso Not pcm.IsUpdating AndAlso Not KeepsAwake(dsm)), "the update did not end")
            form.Close()
        End Using
        ' Neither a partial file nor a record may be left.
        Assert.Empty(Directory.GetFiles(folders(0)))
        Assert.Empty(Recorded(9100))
        ' A cancelled run leaves Podcasts.ini as it was.
        Assert.False(New NorveTec.Ini.File(Settings.INIPodcastsPath).Section("Subscription1").LongValue("LastUpdate").HasValue)
    End Sub

    <Fact>
    Public Sub WithSystemIdleTimerResetWhilePlayingTheFormKeepsTheDeviceAwakeUntilItCloses()
        Settings.ValueString("General", "SystemIdleTimerResetWhilePlaying") = "1"
        Using pcm As New PodcastManager
            Dim form As DalraLinMain = OpenForm(pcm)
            ' The form's own sleep manager, not the podcast manager's.
            Dim dsm As DeviceSleepManager = CType(Member(form, "_dsm"), DeviceSleepManager)
            Assert.True(KeepsAwake(dsm))
            form.Close()
            ' Closing the form must let go of the device.
            Assert.True(WaitFor(Function() Not KeepsAwake(dsm)))
        End Using
    End Sub

    <Fact>
    Public Sub ResetSubscriptionsStayResetAfterTheNextUpdate()
        WriteRss("rss", 1)
        Subscribe("rss/feed.rss")
        Using pcm As New PodcastManager
            Dim form As DalraLinMain = OpenForm(pcm)
            ' Reset, then a full update; Podcasts.ini must still read exactly as the original.
            CType(Member(form, "_menuItemSettingsResetPodcastsFile"), MenuItem).PerformClick()
            UpdateNow(pcm)
            form.Close()
        End Using
        Assert.Equal(System.IO.File.ReadAllText(Settings.INIPodcastsOriginalPath), System.IO.File.ReadAllText(Settings.INIPodcastsPath))
    End Sub

    <Fact>
    Public Sub AnIntervalOfZeroTurnsTheChecksOff()
        Settings.ValueString("Podcasts", "PodcastSubscriptionInterval") = "0"
        Using pcm As New PodcastManager
            Dim form As DalraLinMain = OpenForm(pcm)
            ' With an interval of 0, the podcast manager's timer must be off.
            Assert.False(CType(Member(pcm, "_lit"), OpenNETCF.WindowsCE.LargeIntervalTimer).Enabled)
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub APartialFileOfAnInterruptedRunIsDeleted()
        WriteRss("rss", 1)
        Dim folders As String() = Subscribe("rss/feed.rss")
        ' The leftover is named as a downloaded file would be.
        Dim leftOver As String = Path.Combine(folders(0), "rss_feed_rss_2401011000_abcde0.mp3")
        System.IO.File.WriteAllText(leftOver, "leftOver")
        Using pcm As New PodcastManager
            ' What a run writes before it creates the file it downloads to.
            pcm.SetTempFilename(leftOver)
            UpdateNow(pcm)
        End Using
        Assert.Empty(_errors)
        ' The run deleted the leftover and then downloaded episode 1 as usual.
        Assert.False(System.IO.File.Exists(leftOver))
        Assert.Equal(New String() {"ep1.bin"}, Recorded(9100))
        Assert.Equal(New String() {"A"}, Contents(folders(0)))
    End Sub

End Class
