' Checks podcast subscriptions on a repeating timer and downloads new episode files on one
' low-priority background thread. After Start, the timer first fires after one minute and then
' re-arms at the hourly interval; each tick starts a run. A run reads the subscriptions from an
' INI file, drops database rows whose files are gone, parses each due feed (RSS channel/item or
' Atom feed/entry), and saves the newest wanted enclosures. A small INI record holds the path of
' the file being written, so an interrupted download can be found on a later run. The shared
' _cancel flag is polled between steps and chunks, and every event is raised only while
' RaiseEvents is true.
Imports System.Threading
Imports System.Net
Imports System.IO
Imports System.IO.Compression
Imports System.Math
Imports System.Text
Imports System.Xml

Public Class PodcastManager
    Implements IDisposable

#Region "Variable Declarations"
    Dim _db As DalraLinDB = Nothing
    ''' <summary>
    ''' Stops the device from sleeping during a run; it is started when a run begins and stopped in
    ''' that run's Finally block.
    ''' </summary>
    Dim _dsm As DeviceSleepManager = New DeviceSleepManager
    ''' <summary>
    ''' Non-Nothing while a run is in progress. StartDownloadThread checks it to refuse a second
    ''' run, IsUpdating reports it, and the thread clears it when it ends.
    ''' </summary>
    Dim _downloadThread As Thread = Nothing
    Dim _raiseEvents As Boolean = True
    Dim _ini As Ini.File = Nothing
    ''' <summary>
    ''' Hours between checks; Lit_Tick uses it to re-arm the timer after the short first tick.
    ''' </summary>
    Dim _interval As Integer = 1
    ''' <summary>
    ''' Set by CancelDownloadThread and cleared when a run starts. It is polled between
    ''' subscriptions, feed nodes, items and download chunks, and a run that ends with it set does
    ''' not save the INI.
    ''' </summary>
    Dim _cancel As Boolean = False
    ''' <summary>
    ''' Passed from StartDownloadThread to the new thread, which reads it once; when true, each
    ''' subscription's own interval check is skipped.
    ''' </summary>
    Dim _ignoreUpdateDate As Boolean = False
    WithEvents _lit As OpenNETCF.WindowsCE.LargeIntervalTimer = Nothing
#End Region

#Region "Events"
    ''' <summary>
    ''' One enclosure found in a feed; need records whether it still has to be downloaded.
    ''' </summary>
    Public Class FeedItem
        Implements IComparable(Of FeedItem)

        Public downloadUrl As String = ""
        Public publishDate As Date = DalraLinDB.MinimumDateTime
        Public mime As String = ""
        Public need As Boolean = True

        Public Function CompareTo(other As FeedItem) As Integer _
        Implements IComparable(Of FeedItem).CompareTo
            Dim compared As Integer = Me.publishDate.CompareTo(other.publishDate)

            ' The result is negated so that Sort puts the newest item first: an item published
            ' later compares as smaller and lands at index 0.
            Return (0 - compared)
        End Function
    End Class
    Public Event DownloadThreadStatusChanged(ByVal isRunning As Boolean, ByVal isDownloading As Boolean, ByVal bytesDownloaded As Integer, ByVal bytesSize As Integer)
    Public Event WriteErrorOnMainThread(ByVal err As String)
    Public Event FileIsDownloaded(ByVal filePath As String)
#End Region

#Region "Timer-Interval Functions"
    ''' <summary>
    ''' The timer repeats but stays disabled until Start or IntervalHours enables it.
    ''' </summary>
    Sub New()
        _lit = New OpenNETCF.WindowsCE.LargeIntervalTimer
        _lit.OneShot = False
    End Sub
    Public Sub Start()
        ' Stop disables the timer and aborts any running thread, so calling Start again restarts
        ' cleanly; the first tick then comes after one minute.
        [Stop]()
        _lit.Interval = New TimeSpan(0, 1, 0)
        _lit.Enabled = True
    End Sub
    Public Sub [Stop]()
        _lit.Enabled = False
        KillDownloadThread()
    End Sub
    Public Property IntervalHours As Integer
        Get
            Return _interval
        End Get
        Set(ByVal value As Integer)
            ' A positive value re-arms the timer with the new hours, for example 6 gives a
            ' six-hour TimeSpan, and the timer's previous enabled state is kept.
            If value > 0 Then
                Dim enabled As Boolean = _lit.Enabled
                _lit.Enabled = False
                _interval = value
                _lit.Interval = New TimeSpan(_interval, 0, 0)
                _lit.Enabled = enabled
            Else
                ' Kept, so that a later positive value is known to turn the checks on again.
                _interval = value
                [Stop]()
            End If
        End Set
    End Property
    Public Property RaiseEvents As Boolean
        Get
            Return _raiseEvents
        End Get
        Set(ByVal value As Boolean)
            _raiseEvents = value
        End Set
    End Property
    Private Sub Lit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _lit.Tick
        ' Only the short first tick after Start matches this; it is replaced with the full
        ' interval so later ticks come every _interval hours. Every tick, first or later, starts a
        ' run.
        If _lit.Interval.TotalMinutes <= 1 Then
            _lit.Enabled = False
            _lit.Interval = New TimeSpan(_interval, 0, 0)
            _lit.Enabled = True
        End If
        StartDownloadThread()
    End Sub
#End Region

#Region "Thread Kill Functions"
    Public Sub KillDownloadThread()
        If _downloadThread IsNot Nothing Then
            ' Abort raises ThreadAbortException inside DownloadThread; its Finally block still
            ' runs, so the pool entry and _downloadThread are cleared.
            _downloadThread.Abort()
        End If
    End Sub
#End Region

#Region "Start Thread Functions"
    ''' <summary>
    ''' Only one run at a time: while a thread exists, the call does nothing and its
    ''' ignoreUpdateDate is dropped. The fields are set before Start so the new thread sees them.
    ''' The thread is registered in Main.MainThreadPool under its lock, and DownloadThread removes
    ''' it under the same lock.
    ''' </summary>
    Public Sub StartDownloadThread(Optional ByVal ignoreUpdateDate As Boolean = False)
        If Me._downloadThread Is Nothing Then
            _cancel = False
            _ignoreUpdateDate = ignoreUpdateDate
            SyncLock Main.MainThreadPool
                _downloadThread = New Thread(AddressOf DownloadThread)
                _downloadThread.Name = "DownloadThread"
                _downloadThread.Priority = ThreadPriority.Lowest
                _downloadThread.Start()
                Main.MainThreadPool.Add(_downloadThread)
            End SyncLock
        End If

    End Sub
#End Region

#Region "Cancel Functions"
    Public Sub CancelDownloadThread()
        If _downloadThread IsNot Nothing Then
            ' Only sets the flag; the thread stops at its next check, not at once.
            _cancel = True
        End If
    End Sub
#End Region

#Region "Download Functions"
    ''' <summary>
    ''' A run, in order: it prunes stale file rows, deletes a leftover partial download, processes
    ''' each due subscription section, and purges files whose subscription has no section. It then
    ''' saves the INI unless cancelled.
    ''' </summary>
    Private Sub DownloadThread()
        Try
            Dim ignoreUpdateDate As Boolean = _ignoreUpdateDate
            ' Each run works from Podcasts.ini as it is now, so a reset of the file holds.
            _ini = New Ini.File(Settings.INIPodcastsPath)
            _dsm.StartPreventDeviceSleep("DalraLin_PodcastManager_")
            If _raiseEvents Then
                RaiseEvent DownloadThreadStatusChanged(True, False, 0, 0)
            End If
            Using db As DalraLinDB = New DalraLinDB
                ' Rows whose file has vanished are collected first and removed in a second loop,
                ' because the list cannot change while For Each walks it.
                Dim subFiles As List(Of DalraLinDB.PodcastSubscriptionTable) = db.GetAllSubscriptionPodcastFiles
                Dim rubFiles As New List(Of DalraLinDB.PodcastSubscriptionTable)
                For Each pst As DalraLinDB.PodcastSubscriptionTable In subFiles
                    If Not File.Exists(pst.FilePath) Then
                        rubFiles.Add(pst)
                    End If
                Next
                For Each pst As DalraLinDB.PodcastSubscriptionTable In rubFiles
                    subFiles.Remove(pst)
                    db.RemoveSubscriptionPodcastFile(pst.Key)
                Next
                ' A recorded temp file that matches a stored subscription file is a finished
                ' download and is kept. Any other one is a partial file from an interrupted run
                ' and is deleted. The match trims and ignores case.
                Dim tempfile As String = GetTempFileFilename()
                If tempfile IsNot Nothing Then
                    tempfile = tempfile.Trim
                    For Each pst As DalraLinDB.PodcastSubscriptionTable In subFiles
                        If String.Compare(pst.FilePath.Trim, tempfile, True) = 0 Then
                            tempfile = Nothing
                            Exit For
                        End If
                    Next
                End If
                If tempfile IsNot Nothing Then
                    Try
                        File.Delete(tempfile)
                    Catch ex As Exception
                        If _raiseEvents Then
                            RaiseEvent WriteErrorOnMainThread("PodcastManager.DownloadThread :: Unable to delete temporary file :: " & ex.ToString)
                        End If
                    End Try
                End If
                For Each iniSec As Ini.Section In _ini.Sections
                    If _cancel Then
                        ' Exit Try jumps to Finally, so a cancelled run also skips the final purge
                        ' of leftover files.
                        Exit Try
                    End If
                    If iniSec IsNot Nothing Then
                        ' Only sections whose names begin with Subscription, in any case, are
                        ' processed; a section without a readable Index is reported as an error.
                        If String.Compare(Left(iniSec.Name, 12), "Subscription", True) = 0 Then
                            Dim index As Integer? = iniSec.IntegerValue("Index")
                            If index.HasValue Then
                                Dim history As Integer = iniSec.IntegerValueNoNull("History", 0)
                                Dim title As String = iniSec.StringValueNoNull("Title", "Podcast " & index.ToString)
                                ' This is called before the interval check, so even a subscription
                                ' that is not due takes its files out of subFiles. After the loop,
                                ' subFiles holds only files whose subscription number matched no
                                ' section with a valid Index.
                                Dim curlist As List(Of DalraLinDB.PodcastSubscriptionTable) = SubscriptionFilter(subFiles, index)
                                If (Not ignoreUpdateDate) Then
                                    Dim n As DateTime = DateTime.Now
                                    ' LastUpdate stores DateTime ticks. A missing value gives 0,
                                    ' which is year 1, so the subscription is due. Example: with
                                    ' Interval 24 and a last update 10 hours ago, 10 > 24 is false
                                    ' and the section is skipped. A missing Interval of 0 makes it
                                    ' due every run.
                                    Dim d As DateTime = New DateTime(iniSec.LongValueNoNull("LastUpdate", 0))
                                    Dim e As TimeSpan = n.Subtract(d)
                                    If Not (e.TotalHours > iniSec.IntegerValueNoNull("Interval", 0)) Then
                                        Continue For
                                    End If
                                End If
                                ' LastUpdate advances and the history is trimmed only when every
                                ' wanted item was saved, so a feed with any failure is retried on
                                ' the next tick.
                                If DownloadPodcasts(db, title, index, iniSec.StringValueNoNull("URL", ""), iniSec.StringValueNoNull("Location", "/"), history, curlist) Then
                                    SubscriptionHistoryMaintenance(db, curlist, history)
                                    iniSec.LongValue("LastUpdate") = DateTime.Now.Ticks
                                End If
                                ' Writes Interval and History back with their defaults, so both
                                ' keys exist in the saved file.
                                iniSec.IntegerValue("Interval") = iniSec.IntegerValueNoNull("Interval", 0)
                                iniSec.IntegerValue("History") = iniSec.IntegerValueNoNull("History", 0)
                            Else
                                If _raiseEvents Then
                                    RaiseEvent WriteErrorOnMainThread("PodcastManager.DownloadThread :: Invalid Section Index in " & iniSec.Name)
                                End If
                            End If
                        End If
                    End If
                Next
                For Each pst As DalraLinDB.PodcastSubscriptionTable In subFiles
                    ' Files of subscriptions that have no section are deleted along with their
                    ' rows.
                    PurgePodcastFile(db, pst)
                Next
            End Using
            
        Catch ex As ThreadAbortException
            'does nothing
        Catch ex As Exception
            If _raiseEvents Then
                RaiseEvent WriteErrorOnMainThread("PodcastManager.DownloadThread :: Uncaught exception :: " & ex.ToString)
            End If
        Finally
            Try
                ' When cancelled, nothing is saved, so the LastUpdate stamps from this run are
                ' lost and the next run rereads the file as it was. An abort through
                ' KillDownloadThread leaves _cancel false, so the file is saved.
                If _cancel = False Then
                    _ini.Save(Settings.INIPodcastsPath, False)
                End If
            Catch ex As ThreadAbortException
                'does nothing
            Catch ex As Exception
                If _raiseEvents Then
                    RaiseEvent WriteErrorOnMainThread("PodcastManager.DownloadThread :: Unable to save podcasts.ini :: " & ex.ToString)
                End If
            End Try
            ' Clearing _downloadThread lets IsUpdating report false and lets a new run start;
            ' sleep prevention is released last.
            SyncLock Main.MainThreadPool
                Main.MainThreadPool.Remove(_downloadThread)
            End SyncLock
            _downloadThread = Nothing
            If _raiseEvents Then
                RaiseEvent DownloadThreadStatusChanged(False, False, 0, 0)
            End If
            _dsm.StopPreventDeviceSleep()
        End Try
    End Sub
    ''' <summary>
    ''' Moves the entries for one subscription out of fileList into a new list and sorts it by the
    ''' table type's own comparison; fileList is changed in place.
    ''' </summary>
    Private Function SubscriptionFilter(ByRef fileList As List(Of DalraLinDB.PodcastSubscriptionTable), subscription As Integer) As List(Of DalraLinDB.PodcastSubscriptionTable)
        Dim result As New List(Of DalraLinDB.PodcastSubscriptionTable)
        For Each pst As DalraLinDB.PodcastSubscriptionTable In fileList
            If pst.Subscription = subscription Then
                result.Add(pst)
            End If
        Next
        For Each pst As DalraLinDB.PodcastSubscriptionTable In result
            fileList.Remove(pst)
        Next
        result.Sort()
        Return result
    End Function
    Private Sub SubscriptionHistoryMaintenance(db As DalraLinDB, ByRef curlist As List(Of DalraLinDB.PodcastSubscriptionTable), historyLength As Integer)
        ' At least one file is always kept. Entries from position historyLength onward in sorted
        ' order are purged; for example, with history 3 and five files, positions 3 and 4 go.
        If historyLength < 1 Then historyLength = 1
        curlist.Sort()
        For n As Integer = 0 To curlist.Count - 1
            If n >= historyLength Then
                PurgePodcastFile(db, curlist(n))
            End If
        Next
    End Sub
    Private Sub PurgePodcastFile(db As DalraLinDB, pst As DalraLinDB.PodcastSubscriptionTable)
        ' The row is removed only when the delete succeeds or the file is already gone. IO and
        ' access errors leave both the file and the row in place, so a later run tries again.
        If File.Exists(pst.FilePath) Then
            Try
                File.Delete(pst.FilePath)
                db.RemoveSubscriptionPodcastFile(pst.Key)
            Catch ex As ThreadAbortException
                Throw
            Catch ex As IO.IOException
                'does nothing
            Catch ex As UnauthorizedAccessException
                'does nothing
            Catch ex As Exception
                If _raiseEvents Then
                    RaiseEvent WriteErrorOnMainThread("PodcastManager.DownloadThread :: Unable to delete file :: " & ex.ToString)
                End If
            End Try
        Else
            db.RemoveSubscriptionPodcastFile(pst.Key)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when every needed item was saved. It returns False for a missing folder,
    ''' cancellation, an exception, or any failed or over-long download; items with an unknown MIME
    ''' type do not count as failures.
    ''' </summary>
    Private Function DownloadPodcasts(db As DalraLinDB, title As String, subscrip As Integer, url As String, location As String, history As Integer, curFiles As List(Of DalraLinDB.PodcastSubscriptionTable))
        If Directory.Exists(location) Then
            Try
                Dim successful As Boolean = True
                Dim items As List(Of FeedItem) = New List(Of FeedItem)
                Dim feedUri As Uri = New Uri(url)
                Dim req As HttpWebRequest = WebRequest.Create(url)
                Using res As HttpWebResponse = req.GetResponse
                    Using reader As XmlTextReader = New XmlTextReader(res.GetResponseStream)
                        While reader.Read
                            If _cancel Then Return False
                            ' Nodes are read until the first element named channel (RSS) or feed
                            ' (Atom). The inner loop then reads the rest of the document, and Exit
                            ' While ends the outer loop.
                            If reader.LocalName.ToLower = "channel" Then
                                Dim item As FeedItem = Nothing
                                While reader.Read
                                    ' An item starts at its opening tag, so pubDate and enclosure
                                    ' outside an item are ignored. The item is kept at its end tag
                                    ' only when it has a download URL.
                                    If reader.NodeType = XmlNodeType.Element Then
                                        If reader.LocalName.ToLower = "item" Then
                                            item = New FeedItem
                                        ElseIf reader.LocalName.ToLower = "pubdate" AndAlso item IsNot Nothing Then
                                            Dim published As String = String.Empty
                                            Try
                                                published = reader.ReadString
                                                ' Date.Parse uses the current culture; on failure
                                                ' the date stays at the minimum and is filled in
                                                ' below.
                                                item.publishDate = Date.Parse(published)
                                            Catch ex As ThreadAbortException
                                                Throw
                                            Catch ex As Exception
                                                If _raiseEvents Then
                                                    RaiseEvent WriteErrorOnMainThread("PodcastManager.DownloadPodcasts :: Unable to parse PublishDate [RSS] on feed " & subscrip.ToString & " :: " & url & " :: " & published)
                                                End If
                                            End Try
                                        ElseIf reader.LocalName.ToLower = "enclosure" AndAlso item IsNot Nothing Then
                                            ' If an item has several enclosures, the last one
                                            ' wins.
                                            item.downloadUrl = reader.GetAttribute("url").Trim
                                            item.mime = reader.GetAttribute("type").Trim
                                        End If
                                    ElseIf reader.NodeType = XmlNodeType.EndElement Then
                                        If reader.LocalName.ToLower = "item" AndAlso item.downloadUrl <> "" Then
                                            items.Add(item)
                                            item = Nothing
                                        End If
                                    End If
                                End While
                                Exit While
                            ElseIf reader.LocalName.ToLower = "feed" Then
                                Dim item As FeedItem = Nothing
                                While reader.Read
                                    If reader.NodeType = XmlNodeType.Element Then
                                        If reader.LocalName.ToLower = "entry" Then
                                            item = New FeedItem
                                        ElseIf reader.LocalName.ToLower = "published" AndAlso item IsNot Nothing Then
                                            Dim published As String = String.Empty
                                            Try
                                                published = reader.ReadString
                                                item.publishDate = Date.Parse(published)
                                            Catch ex As ThreadAbortException
                                                Throw
                                            Catch ex As Exception
                                                If _raiseEvents Then
                                                    RaiseEvent WriteErrorOnMainThread("PodcastManager.DownloadPodcasts :: Unable to parse PublishDate [ATOM] on feed " & subscrip.ToString & " :: " & url & " :: " & published)
                                                End If
                                            End Try
                                        ElseIf reader.LocalName.ToLower = "link" AndAlso reader.GetAttribute("rel") IsNot Nothing AndAlso reader.GetAttribute("rel").ToLower = "enclosure" AndAlso item IsNot Nothing Then
                                            item.downloadUrl = reader.GetAttribute("href").Trim
                                            item.mime = If(reader.GetAttribute("type"), String.Empty).Trim
                                        End If
                                    ElseIf reader.NodeType = XmlNodeType.EndElement Then
                                        If reader.LocalName.ToLower = "entry" AndAlso item.downloadUrl <> "" Then
                                            items.Add(item)
                                            item = Nothing
                                        End If
                                    End If
                                End While
                                Exit While
                            End If
                        End While
                        ' Undated items take the last seen date plus one more second each, or now
                        ' if no dated item came earlier. Example: a dated item at T followed by
                        ' two undated ones gives T and then T+1s, which keeps their feed order.
                        Dim extraSeconds As Integer = 0
                        Dim lastTime As Date = Date.Now
                        For n As Integer = 0 To items.Count - 1
                            If Date.Compare(items(n).publishDate, DalraLinDB.MinimumDateTime) <= 0 Then
                                items(n).publishDate = lastTime.AddSeconds(extraSeconds)
                                extraSeconds += 1
                            Else
                                lastTime = items(n).publishDate
                                extraSeconds = 0
                            End If
                        Next
                        ' After the newest-first sort, items past the history count are not
                        ' wanted; a history of 0 or less marks every item unneeded.
                        items.Sort()
                        For n As Integer = 0 To items.Count - 1
                            If n >= history Then
                                items(n).need = False
                            End If
                        Next
                        ' Items whose URL matches a file already stored for this subscription
                        ' (trimmed, case-insensitive) are not downloaded again.
                        For Each item As FeedItem In items
                            For Each pst As DalraLinDB.PodcastSubscriptionTable In curFiles
                                If item.need AndAlso String.Compare(item.downloadUrl.Trim, pst.DownloadURL.Trim, True) = 0 Then
                                    item.need = False
                                    Exit For
                                End If
                            Next
                        Next
                        For n As Integer = 0 To items.Count - 1
                            If _cancel Then Return False
                            If items(n).need Then
                                Dim ext As String = Settings.GetAudioExtensionForMimeType(items(n).mime)
                                ' An unrecognised MIME type skips the item without affecting the
                                ' result.
                                If ext IsNot Nothing Then
                                    ' The name is built from up to 12 characters of the title, the
                                    ' publish time as yyMMddHHmm, and a random part inside the
                                    ' target folder. Paths of 260 characters or more exceed the
                                    ' usual Windows path limit and are refused.
                                    Dim filePath As String = ExtendedStringMethods.GetRandomFileName(location, String.Concat(Left(title, 12), "_", items(n).publishDate.ToString("yyMMddHHmm"), "_"), 5, 1, ext)
                                    If filePath.Length < 260 Then
                                        If SaveDownload(filePath, items(n).downloadUrl) Then
                                            Try
                                                Dim pst As New DalraLinDB.PodcastSubscriptionTable
                                                pst.FilePath = filePath
                                                pst.Subscription = subscrip
                                                pst.DownloadURL = items(n).downloadUrl
                                                pst.PublishTime = items(n).publishDate
                                                pst.DownloadTime = DateTime.Now
                                                db.InsertSubscriptionPodcastFile(pst)
                                                ' Added to curFiles so
                                                ' SubscriptionHistoryMaintenance counts the new file
                                                ' when it trims the history.
                                                curFiles.Add(pst)
                                            Catch ex As Exception
                                                Try
                                                    ' If the database insert fails, the file just saved
                                                    ' is the one in the temp record; it and the record
                                                    ' are deleted before rethrowing to the outer Catch,
                                                    ' which returns False.
                                                    File.Delete(GetTempFileFilename)
                                                    RemoveTempFile()
                                                Catch
                                                End Try
                                                Throw ex
                                            End Try
                                        Else
                                            If _raiseEvents Then
                                                RaiseEvent WriteErrorOnMainThread("PodcastManager.DownloadPodcasts :: Download failed: " & items(n).downloadUrl)
                                            End If
                                            successful = False
                                        End If
                                    Else
                                        If _raiseEvents Then
                                            RaiseEvent WriteErrorOnMainThread("PodcastManager.DownloadPodcasts :: Unable to save podcast file; path is too long: " & filePath)
                                        End If
                                        successful = False
                                    End If
                                End If
                            End If
                        Next
                    End Using
                End Using
                Return successful
            Catch ex As ThreadAbortException
                Throw
            Catch ex As Exception
                If _raiseEvents Then
                    RaiseEvent WriteErrorOnMainThread("PodcastManager.DownloadPodcasts :: " & ex.ToString)
                End If
                Return False
            Finally
                If _raiseEvents Then
                    ' Resets the status to running but not downloading, whatever the outcome.
                    RaiseEvent DownloadThreadStatusChanged(True, False, 0, 0)
                End If
            End Try
        Else
            If _raiseEvents Then
                RaiseEvent WriteErrorOnMainThread("PodcastManager.DownloadPodcasts :: Folder does not exist")
            End If
            Return False
        End If
    End Function

    Private Function SaveDownload(filename As String, url As String) As Boolean
        Dim success As Boolean = False
        Try
            Dim total As Integer = 0
            Dim expect As Integer = 0
            ' The path is recorded before the file is created, so a write interrupted by an abort
            ' or a power loss can be found by the next run. The record is left in place on
            ' success, and DownloadThread then keeps the file because it matches a database row.
            Me.SetTempFilename(filename)
            Using fileStream As FileStream = New FileStream(filename, FileMode.Create, FileAccess.Write, FileShare.Read)
                Dim req As HttpWebRequest = WebRequest.Create(url)
                Using res As HttpWebResponse = req.GetResponse
                    Dim stream As Stream = res.GetResponseStream
                    ' ContentLength is -1 when the server sends no length, and that value is
                    ' passed on as the expected size.
                    expect = res.ContentLength
                    If _raiseEvents Then
                        RaiseEvent DownloadThreadStatusChanged(True, True, 0, expect)
                    End If
                    ' A 32768-byte buffer (indexes 0 to 32767).
                    Dim data(32767) As Byte
                    Dim read As Integer = stream.Read(data, 0, data.Length())
                    ' Cancellation is checked before each chunk; a cancelled download leaves
                    ' success False, so Finally deletes the partial file.
                    While read > 0 AndAlso _cancel = False
                        fileStream.Write(data, 0, read)
                        total += read
                        read = stream.Read(data, 0, data.Length())
                        If _raiseEvents Then
                            RaiseEvent DownloadThreadStatusChanged(True, True, total, expect)
                        End If
                    End While
                    If _raiseEvents Then
                        ' Reports the transfer as complete by sending the expected size as both
                        ' values.
                        RaiseEvent DownloadThreadStatusChanged(True, True, expect, expect)
                    End If
                    stream.Flush()
                    stream.Close()
                End Using
            End Using
            If Not _cancel Then
                success = True
                If Me.RaiseEvents Then
                    RaiseEvent FileIsDownloaded(filename)
                End If
            End If
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            If _raiseEvents Then
                RaiseEvent WriteErrorOnMainThread("PodcastManager.SaveDownload :: " & ex.ToString)
            End If
        Finally
            ' A failed or cancelled download deletes its partial file, and errors from that delete
            ' are ignored.
            If success = False Then
                Try
                    File.Delete(filename)
                Catch
                End Try
            End If
            If _raiseEvents Then
                RaiseEvent DownloadThreadStatusChanged(True, False, 0, 0)
            End If
        End Try
        Return success
    End Function

#End Region

#Region "Is Updating"
    Public ReadOnly Property IsUpdating As Boolean
        Get
            Return (_downloadThread IsNot Nothing)
        End Get
    End Property
#End Region

#Region "Temp File Calls"
    ''' <summary>
    ''' Returns the recorded path only when both Path and Hash are present, the file exists, and
    ''' Hash equals the MD5 of the path text. Otherwise it deletes the record and returns Nothing;
    ''' exceptions also give Nothing.
    ''' </summary>
    Public Function GetTempFileFilename() As String
        Try
            If File.Exists(Settings.PodcastDownloadTemporaryPath) Then
                Dim tempIni As New Ini.File(Settings.PodcastDownloadTemporaryPath)
                Dim tempFile As String = tempIni.SectionNoNull("PodcastTempFile").StringValue("Path")
                Dim tempHash As String = tempIni.SectionNoNull("PodcastTempFile").StringValue("Hash")
                If tempFile IsNot Nothing AndAlso tempFile.Trim.Length > 0 AndAlso tempHash IsNot Nothing AndAlso tempHash.Trim.Length > 0 AndAlso File.Exists(tempFile) Then
                    If tempHash = GetMD5String(tempFile) Then
                        Return tempFile
                    End If
                End If
                RemoveTempFile()
            End If
        Catch ex As Exception
            If _raiseEvents Then
                RaiseEvent WriteErrorOnMainThread("PodcastManager.GetTempFileFilename :: " & ex.ToString)
            End If
        End Try
        Return Nothing
    End Function
    Public Sub SetTempFilename(path As String)
        Try
            ' A new INI with only this section is saved over the record, so only the most recent
            ' download's path is kept.
            Dim tempIni As New Ini.File
            tempIni.AddSection("PodcastTempFile")
            tempIni.Section("PodcastTempFile").StringValue("Path") = path
            tempIni.Section("PodcastTempFile").StringValue("Hash") = GetMD5String(path)
            tempIni.Save(Settings.PodcastDownloadTemporaryPath, False)
        Catch ex As Exception
            If _raiseEvents Then
                RaiseEvent WriteErrorOnMainThread("PodcastManager.SetTempFilename :: " & ex.ToString)
            End If
        End Try
    End Sub
    Public Sub RemoveTempFile()
        If File.Exists(Settings.PodcastDownloadTemporaryPath) Then
            Try
                File.Delete(Settings.PodcastDownloadTemporaryPath)
            Catch ex As Exception
                If _raiseEvents Then
                    RaiseEvent WriteErrorOnMainThread("PodcastManager.RemoveTempFile :: " & ex.ToString)
                End If
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Hashes the UTF-8 bytes of the given text, here the file path and not the file's contents,
    ''' and returns the digest as Base64.
    ''' </summary>
    Private Function GetMD5String(str As String) As String
        Try
            Using md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
                ' Note that I converted to byte array the string 
                ' to be encrypted by using UTF8 encoding 
                Dim byteSourceText As Byte() = New UTF8Encoding().GetBytes(str)
                ' Get the result of MD5 using Byte form of my text and store it in 
                'variable byteHash
                Dim byteHash As Byte() = md5.ComputeHash(byteSourceText)

                ' Convert to string
                Dim strHash As String = Convert.ToBase64String(byteHash)
                Return strHash
            End Using
        Catch ex As Exception
            If _raiseEvents Then
                RaiseEvent WriteErrorOnMainThread("PodcastManager.GetMD5String :: " & ex.ToString)
            End If
            Return String.Empty
        End Try
    End Function
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Events are switched off first so that stopping the timer and aborting the thread
                ' report nothing to listeners.
                RaiseEvents = False
                [Stop]()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
