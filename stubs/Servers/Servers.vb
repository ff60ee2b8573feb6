' Stand-in for the outside servers DalraLin talks to, so that nothing calls an outside address:
' the internet radio directory that 001_Shoutcast's ShoutcastAPI asks, the stations' MP3 streams
' with ICY titles, and podcast feeds with their enclosures. One small HTTP/1.0 server on
' 127.0.0.1; every answer is made from the files it is given. It runs until it is killed.
'
' Command line:
'   mono DalraLinServers.exe --port 8731 --stations stations.txt --podcasts <folder>
'     --port N       port on 127.0.0.1 (0 picks a free one); once listening it prints
'                    "listening on http://127.0.0.1:N/" on stdout, and nothing else
'     --stations F   the stations file (below), read afresh for every request
'     --podcasts D   the folder served under /podcasts/
'
' Stations file: UTF-8, one station a line, fields split by "|"; blank lines and lines starting
' with "#" are skipped.
'   id|name|genres|bitrate|mime|listeners|current title[|stream urls]
'   genres         comma-separated; the first is the station's primary genre
'   bitrate        kbit/s, as the directory's br and icy-br; the frames use the nearest MPEG-1
'                  Layer III rate
'   mime           the directory's mt (the plug-in keeps audio/mpeg ones); the stream is MP3
'                  whatever it says
'   listeners      a number; Top500 lists the most first
'   current title  "Artist - Title", sent as StreamTitle; a change to the file reaches the next
'                  metadata block of a stream already playing
'   stream urls    optional, comma-separated, listed by the tune-in PLS; one starting with "/" is
'                  on this server; /stream/<id> when left out (a path not served answers 404)
'   e.g.  1001|Rock Radio|Rock,Classic Rock|128|audio/mpeg|250|Some Band - Some Song
'
' URL layout. The directory's api and tune-in bases are both http://127.0.0.1:<port>; after them
' come the paths and queries ShoutcastAPI appends (paths match without case; query values are
' found by name, "+" and %XX decoded; the key k is not checked):
'   /legacy/genrelist?k=KEY                 <genrelist><genre name=".."/>..</genrelist>: every genre
'   /genre/primary?k=KEY&f=xml              <response><statusCode>200</statusCode>..<data><genrelist>
'                                           <genre name=".." id=".."/>..: the primary genres
'   /legacy/genresearch?k=KEY&genre=G       <stationlist><tunein base=".."/><station name mt id br
'                                           genre ct lc/>..</stationlist>: the stations with genre G
'   /legacy/stationsearch?k=KEY&search=S    the same, of the stations with S in name, genres or title
'   /legacy/Top500?k=KEY                    the same, most listeners first, at most 500
'   /sbin/tunein-station.pls?&id=ID&k=KEY   PLS (NumberOfEntries, FileN, TitleN, LengthN) of the
'                                           station's stream urls
'   /stream/ID                              silent MP3 frames (48 kHz, mono) paced in real time
'                                           until the client goes; icy-name, icy-genre, icy-br; with
'                                           "Icy-MetaData: 1" also icy-metaint 8192, and every block
'                                           carries StreamTitle='<current title>'; in UTF-8
'   /podcasts/<relative path>               the file as it is, Content-Length set, Content-Type by
'                                           extension; "?slow=N" sends it at N KB a second, for a
'                                           test to cancel mid-way
' Anything else answers 404.
Imports System.Xml

Public Module Servers

    Private Const MetaInt As Integer = 8192
    ' MPEG-1 Layer III bit rates by their header index; index 0 (free format) is not used.
    Private ReadOnly Rates As Integer() = {0, 32, 40, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320}

    Private _port As Integer = 8731
    Private _stationsFile As String = ""
    Private _podcastFolder As String = ""

    Private Class Station
        Public Id, Name, Mime, Title As String
        Public Genres, Urls As String()
        Public Bitrate, Listeners As Integer
    End Class

    Public Sub Main(ByVal args As String())
        For i As Integer = 0 To args.Length - 2
            Select Case args(i).ToLower
                Case "--port" : _port = Integer.Parse(args(i + 1))
                Case "--stations" : _stationsFile = Path.GetFullPath(args(i + 1))
                Case "--podcasts" : _podcastFolder = Path.GetFullPath(args(i + 1)).TrimEnd(Path.DirectorySeparatorChar)
            End Select
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, _port)
        listener.Start()
        _port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Console.WriteLine("listening on http://127.0.0.1:" & _port & "/")
        Console.Out.Flush()
        Do
            Dim t As New Thread(AddressOf Serve)
            t.IsBackground = True
            t.Start(listener.AcceptTcpClient())
        Loop
    End Sub

    Private Sub Serve(ByVal o As Object)
        Using client As TcpClient = CType(o, TcpClient)
            Try
                client.NoDelay = True
                Dim s As NetworkStream = client.GetStream()
                ' The request line and headers, up to the empty line; no body is read.
                Dim parts As String() = ReadLine(s).Split(" "c)
                Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Dim line As String = ReadLine(s)
                While line <> ""
                    Dim colon As Integer = line.IndexOf(":"c)
                    If colon > 0 Then headers(line.Substring(0, colon).Trim) = line.Substring(colon + 1).Trim
                    line = ReadLine(s)
                End While
                If parts.Length < 2 Then Return
                Dim target As String = parts(1)
                Dim query As String = ""
                If target.Contains("?") Then
                    query = target.Substring(target.IndexOf("?"c) + 1)
                    target = target.Substring(0, target.IndexOf("?"c))
                End If
                Dim urlPath As String = Uri.UnescapeDataString(target)
                Dim host As String = If(headers.ContainsKey("Host"), headers("Host"), "127.0.0.1:" & _port)

                Select Case urlPath.ToLowerInvariant
                    Case "/legacy/genrelist"
                        SendXml(s, GenreList(False))
                    Case "/genre/primary"
                        SendXml(s, GenreList(True))
                    Case "/legacy/genresearch"
                        Dim genre As String = QueryValue(query, "genre")
                        SendXml(s, StationList(ReadStations().Where(Function(st) st.Genres.Contains(genre, StringComparer.OrdinalIgnoreCase))))
                    Case "/legacy/stationsearch"
                        Dim term As String = QueryValue(query, "search").ToLowerInvariant
                        SendXml(s, StationList(ReadStations().Where(Function(st) (st.Name & "|" & String.Join("|", st.Genres) & "|" & st.Title).ToLowerInvariant.Contains(term))))
                    Case "/legacy/top500"
                        SendXml(s, StationList(ReadStations().OrderByDescending(Function(st) st.Listeners).Take(500)))
                    Case "/sbin/tunein-station.pls"
                        SendPls(s, FindStation(QueryValue(query, "id")), host)
                    Case Else
                        If urlPath.ToLowerInvariant.StartsWith("/stream/") Then
                            SendStream(s, urlPath.Substring(8), headers.ContainsKey("Icy-MetaData") AndAlso headers("Icy-MetaData") = "1")
                        ElseIf urlPath.ToLowerInvariant.StartsWith("/podcasts/") Then
                            SendFile(s, urlPath.Substring(10), QueryValue(query, "slow"))
                        Else
                            NotFound(s)
                        End If
                End Select
            Catch ex As IOException
                ' The client went away.
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString)
            End Try
        End Using
    End Sub

    Private Function ReadLine(ByVal s As Stream) As String
        Dim bytes As New List(Of Byte)
        Dim b As Integer = s.ReadByte()
        While b >= 0 AndAlso b <> 10
            If b <> 13 Then bytes.Add(CByte(b))
            b = s.ReadByte()
        End While
        Return Encoding.UTF8.GetString(bytes.ToArray)
    End Function

    Private Function QueryValue(ByVal query As String, ByVal name As String) As String
        For Each pair As String In query.Split("&"c)
            Dim eq As Integer = pair.IndexOf("="c)
            If eq > 0 AndAlso String.Equals(Decode(pair.Substring(0, eq)), name, StringComparison.OrdinalIgnoreCase) Then
                Return Decode(pair.Substring(eq + 1))
            End If
        Next
        Return ""
    End Function

    Private Function Decode(ByVal value As String) As String
        Return Uri.UnescapeDataString(value.Replace("+", " "))
    End Function

    Private Function ReadStations() As List(Of Station)
        Dim list As New List(Of Station)
        Dim text As String = ""
        Try
            ' Shared, as a test may be rewriting the file meanwhile.
            Using r As New StreamReader(New FileStream(_stationsFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete), Encoding.UTF8)
                text = r.ReadToEnd()
            End Using
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ArgumentException
            Return list
        End Try
        For Each line As String In text.Split({vbCrLf, vbLf}, StringSplitOptions.None)
            Dim f As String() = line.Trim.Split("|"c)
            If line.Trim = "" OrElse line.Trim.StartsWith("#") OrElse f.Length < 7 Then Continue For
            Dim st As New Station
            st.Id = f(0).Trim
            st.Name = f(1).Trim
            st.Genres = SplitList(f(2))
            Integer.TryParse(f(3).Trim, st.Bitrate)
            st.Mime = f(4).Trim
            Integer.TryParse(f(5).Trim, st.Listeners)
            st.Title = f(6).Trim
            st.Urls = If(f.Length > 7, SplitList(f(7)), New String() {})
            If st.Urls.Length = 0 Then st.Urls = {"/stream/" & st.Id}
            list.Add(st)
        Next
        Return list
    End Function

    Private Function SplitList(ByVal value As String) As String()
        Return value.Split(","c).Select(Function(v) v.Trim).Where(Function(v) v <> "").ToArray
    End Function

    Private Function FindStation(ByVal id As String) As Station
        Return ReadStations().FirstOrDefault(Function(st) st.Id = id)
    End Function

    Private Function GenreList(ByVal primary As Boolean) As Byte()
        Dim names As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each st As Station In ReadStations()
            For Each g As String In If(primary, st.Genres.Take(1), st.Genres)
                names.Add(g)
            Next
        Next
        Return MakeXml(Sub(w)
                           If primary Then
                               w.WriteStartElement("response")
                               w.WriteElementString("statusCode", "200")
                               w.WriteElementString("statusText", "Ok")
                               w.WriteStartElement("data")
                           End If
                           w.WriteStartElement("genrelist")
                           Dim id As Integer = 0
                           For Each n As String In names
                               id += 1
                               w.WriteStartElement("genre")
                               w.WriteAttributeString("name", n)
                               If primary Then w.WriteAttributeString("id", id.ToString)
                               w.WriteEndElement()
                           Next
                       End Sub)
    End Function

    Private Function StationList(ByVal stations As IEnumerable(Of Station)) As Byte()
        Return MakeXml(Sub(w)
                           w.WriteStartElement("stationlist")
                           w.WriteStartElement("tunein")
                           w.WriteAttributeString("base", "/sbin/tunein-station.pls")
                           w.WriteEndElement()
                           For Each st As Station In stations
                               w.WriteStartElement("station")
                               w.WriteAttributeString("name", st.Name)
                               w.WriteAttributeString("mt", st.Mime)
                               w.WriteAttributeString("id", st.Id)
                               w.WriteAttributeString("br", st.Bitrate.ToString)
                               w.WriteAttributeString("genre", String.Join(" ", st.Genres))
                               w.WriteAttributeString("ct", st.Title)
                               w.WriteAttributeString("lc", st.Listeners.ToString)
                               w.WriteEndElement()
                           Next
                       End Sub)
    End Function

    Private Function MakeXml(ByVal body As Action(Of XmlWriter)) As Byte()
        Using ms As New MemoryStream
            Using w As XmlWriter = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False), .Indent = True})
                w.WriteStartDocument()
                body(w)
                ' Closes whatever elements body left open.
                w.WriteEndDocument()
            End Using
            Return ms.ToArray
        End Using
    End Function

    Private Sub WriteHead(ByVal s As Stream, ByVal status As String, ByVal headers As IEnumerable(Of String))
        Dim head As String = "HTTP/1.0 " & status & vbCrLf & String.Join("", headers.Select(Function(h) h & vbCrLf)) & "Connection: close" & vbCrLf & vbCrLf
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(head)
        s.Write(bytes, 0, bytes.Length)
    End Sub

    Private Sub Send(ByVal s As Stream, ByVal contentType As String, ByVal body As Byte())
        WriteHead(s, "200 OK", {"Content-Type: " & contentType, "Content-Length: " & body.Length})
        s.Write(body, 0, body.Length)
    End Sub

    Private Sub SendXml(ByVal s As Stream, ByVal body As Byte())
        Send(s, "text/xml; charset=utf-8", body)
    End Sub

    Private Sub NotFound(ByVal s As Stream)
        Dim body As Byte() = Encoding.UTF8.GetBytes("Not found" & vbCrLf)
        WriteHead(s, "404 Not Found", {"Content-Type: text/plain", "Content-Length: " & body.Length})
        s.Write(body, 0, body.Length)
    End Sub

    Private Sub SendPls(ByVal s As Stream, ByVal st As Station, ByVal host As String)
        If st Is Nothing Then NotFound(s) : Return
        Dim pls As New StringBuilder("[playlist]" & vbCrLf & "NumberOfEntries=" & st.Urls.Length & vbCrLf)
        For i As Integer = 1 To st.Urls.Length
            Dim url As String = st.Urls(i - 1)
            If url.StartsWith("/") Then url = "http://" & host & url
            pls.Append("File" & i & "=" & url & vbCrLf & "Title" & i & "=" & st.Name & vbCrLf & "Length" & i & "=-1" & vbCrLf)
        Next
        pls.Append("Version=2" & vbCrLf)
        Send(s, "audio/x-scpls", Encoding.UTF8.GetBytes(pls.ToString))
    End Sub

    Private Sub SendStream(ByVal s As Stream, ByVal id As String, ByVal icy As Boolean)
        Dim st As Station = FindStation(id)
        If st Is Nothing Then NotFound(s) : Return
        Dim index As Integer = 1
        For i As Integer = 1 To Rates.Length - 1
            If Math.Abs(Rates(i) - st.Bitrate) < Math.Abs(Rates(index) - st.Bitrate) Then index = i
        Next
        ' At 48 kHz a frame of 1152 samples is 144 * rate / 48000 bytes: 3 a kbit/s, never padded.
        ' The header (MPEG-1, Layer III, no CRC, 48 kHz, mono) and all-zero side information and
        ' data decode to silence.
        Dim frame(3 * Rates(index) - 1) As Byte
        frame(0) = &HFF : frame(1) = &HFB : frame(2) = CByte((index << 4) Or &H4) : frame(3) = &HC4
        Dim head As New List(Of String) From {"Content-Type: audio/mpeg", "icy-name: " & st.Name, "icy-genre: " & String.Join(" ", st.Genres), "icy-br: " & st.Bitrate}
        If icy Then head.Add("icy-metaint: " & MetaInt)
        WriteHead(s, "200 OK", head)

        Dim title As String = st.Title
        Dim sent As Long = 0
        Dim pos As Integer = 0
        Dim untilMeta As Integer = MetaInt
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do
            ' The first metadata interval goes at once, so a title comes on connecting; then the
            ' station's own rate.
            Dim due As Long = MetaInt + CLng(clock.ElapsedMilliseconds * Rates(index) / 8)
            While sent < due
                Dim n As Integer = CInt(Math.Min(Math.Min(frame.Length - pos, due - sent), If(icy, untilMeta, Integer.MaxValue)))
                s.Write(frame, pos, n)
                pos = (pos + n) Mod frame.Length
                sent += n
                untilMeta -= n
                If icy AndAlso untilMeta = 0 Then
                    ' Read again, so a title changed in the file goes out with the next block.
                    Dim now As Station = FindStation(id)
                    If now IsNot Nothing Then title = now.Title
                    Dim text As Byte() = Encoding.UTF8.GetBytes("StreamTitle='" & title & "';")
                    Dim blocks As Integer = Math.Min(255, (text.Length + 15) \ 16)
                    Dim meta(blocks * 16) As Byte
                    meta(0) = CByte(blocks)
                    Array.Copy(text, 0, meta, 1, Math.Min(text.Length, blocks * 16))
                    s.Write(meta, 0, meta.Length)
                    untilMeta = MetaInt
                End If
            End While
            Thread.Sleep(100)
        Loop
    End Sub

    Private Sub SendFile(ByVal s As Stream, ByVal relative As String, ByVal slow As String)
        Dim file As String = Path.GetFullPath(Path.Combine(_podcastFolder, relative.Replace("/"c, Path.DirectorySeparatorChar)))
        If _podcastFolder = "" OrElse Not file.StartsWith(_podcastFolder & Path.DirectorySeparatorChar) OrElse Not IO.File.Exists(file) Then NotFound(s) : Return
        Dim body As Byte() = IO.File.ReadAllBytes(file)
        Dim kbPerSecond As Integer = 0
        Integer.TryParse(slow, kbPerSecond)
        WriteHead(s, "200 OK", {"Content-Type: " & ContentType(file), "Content-Length: " & body.Length})
        If kbPerSecond <= 0 Then
            s.Write(body, 0, body.Length)
        Else
            For offset As Integer = 0 To body.Length - 1 Step 1024
                s.Write(body, offset, Math.Min(1024, body.Length - offset))
                Thread.Sleep(1000 \ kbPerSecond)
            Next
        End If
    End Sub

    Private Function ContentType(ByVal file As String) As String
        Select Case Path.GetExtension(file).ToLowerInvariant
            Case ".xml" : Return "text/xml"
            Case ".rss" : Return "application/rss+xml"
            Case ".atom" : Return "application/atom+xml"
            Case ".mp3" : Return "audio/mpeg"
            Case ".m4a", ".m4b", ".mp4" : Return "audio/mp4"
            Case ".aac" : Return "audio/aac"
            Case ".ogg", ".oga" : Return "audio/ogg"
            Case ".wav" : Return "audio/wav"
            Case ".wma" : Return "audio/x-ms-wma"
            Case ".txt" : Return "text/plain"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

End Module
