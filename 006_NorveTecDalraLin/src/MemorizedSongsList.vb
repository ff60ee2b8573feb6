''' <summary>
''' Keeps a text file of memorized songs. AppendMemorizedSong adds one block per song, and
''' CheckForDupe scans the file for a block with the same artist and title. Each block holds Artist,
''' Title, Station and Time lines followed by a blank line, and the reader treats the blank line as
''' the end of an entry. Both methods log any error and return False instead of throwing.
''' </summary>
Public Class MemorizedSongsList

    Private _memorizedItems As New List(Of MemorizedItem)
    Private _filePath As String

    Public Sub New(ByVal memFilePath As String)
        _filePath = memFilePath
    End Sub

    Public Function AppendMemorizedSong(ByVal song As MemorizedItem) As Boolean
        Try
            If song IsNot Nothing Then

                ' Append mode creates the file if it is missing and writes at its end.
                ' FileShare.Read lets readers open the file while it is being written.
                Dim fs As New System.IO.FileStream(_filePath, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read)
                Try
                    Dim sw As New System.IO.StreamWriter(fs)
                    sw.WriteLine("Artist: " + song.Artist)
                    sw.WriteLine("Title: " + song.Title)
                    sw.WriteLine("Station: " + song.Station)
                    sw.WriteLine("Time: " + song.Time)
                    sw.WriteLine()
                    sw.Flush()
                    ' Closing the writer also closes the stream, and any error from the second
                    ' close in Finally is ignored.
                    sw.Close()

                    Return True
                Catch Ex As Exception
                    Throw
                Finally
                    Try
                        fs.Close()
                    Catch
                    End Try
                End Try

            Else
                ' A null song reaches the handler below, is logged, and gives False.
                Throw New Exception("Song data is NULL.")
            End If
        Catch ex As Exception
            ErrorLog.WriteToErrorLog("MemorizedSongsList :: AppendMemorizedSong :: " + ex.ToString)
        End Try

        Return False
    End Function

    Public Function CheckForDupe(ByVal song As MemorizedItem) As Boolean
        Try
            ' A missing file means nothing is stored yet, so the result is False without the song
            ' being checked.
            If System.IO.File.Exists(_filePath) Then
                If song IsNot Nothing Then

                    Dim fs As New System.IO.FileStream(_filePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    Try
                        Dim sr As New System.IO.StreamReader(fs)

                        ' A null Artist or Title throws here, is logged, and gives False.
                        Dim artist As String = song.Artist.Trim
                        Dim title As String = song.Title.Trim
                        Dim sTmp As String = String.Empty
                        Dim artTmp As String = String.Empty
                        Dim titleTmp As String = String.Empty
                        Dim artFound As Boolean = False
                        Dim titleFound As Boolean = False

                        While sr.EndOfStream = False
                            sTmp = sr.ReadLine.Trim
                            If sTmp.Length > 0 Then
                                ' Labels match without regard to case, and the value after the
                                ' colon is trimmed, so "ARTIST:  Foo " yields Foo. Station and
                                ' Time lines are read but ignored.
                                If String.Compare(Left(sTmp, 7), "Artist:", True) = 0 Then
                                    artTmp = Mid(sTmp, 8).Trim
                                    artFound = True
                                ElseIf String.Compare(Left(sTmp, 6), "Title:", True) = 0 Then
                                    titleTmp = Mid(sTmp, 7).Trim
                                    titleFound = True
                                End If

                                If artFound = True And titleFound = True Then
                                    'If title is empty then the artist field holds just a song name
                                    If artTmp.Length > 0 AndAlso titleTmp.Length <= 0 Then
                                        titleTmp = artTmp : artTmp = String.Empty
                                    End If

                                    If String.Compare(artTmp, artist, True) = 0 AndAlso String.Compare(titleTmp, title, True) = 0 Then
                                        ' Returning inside Try still runs Finally, so the file is
                                        ' closed.
                                        Return True
                                    Else
                                        ' A mismatch resets the pair, so the next block starts
                                        ' fresh even if its blank separator line is missing.
                                        artTmp = String.Empty : titleTmp = String.Empty : artFound = False : titleFound = False
                                    End If
                                End If
                            Else
                                ' A blank line ends a block and discards any half-read pair.
                                artTmp = String.Empty : titleTmp = String.Empty : artFound = False : titleFound = False
                            End If
                        End While

                    Catch Ex As Exception
                        Throw
                    Finally
                        Try
                            fs.Close()
                        Catch
                        End Try
                    End Try

                Else
                    Throw New Exception("Song data is NULL.")
                End If
            End If
        Catch ex As Exception
            ErrorLog.WriteToErrorLog("MemorizedSongsList :: CheckForDupe :: " + ex.ToString)
        End Try

        Return False
    End Function

    Public Class MemorizedItem

        Private _artist As String = String.Empty
        Private _title As String = String.Empty
        Private _station As String = String.Empty
        Private _time As DateTime = DateTime.MinValue

        Public Property Artist() As String
            Get
                Return _artist
            End Get
            Set(ByVal value As String)
                _artist = value
            End Set
        End Property

        Public Property Title() As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                _title = value
            End Set
        End Property

        Public Property Station() As String
            Get
                Return _station
            End Get
            Set(ByVal value As String)
                _station = value
            End Set
        End Property

        Public Property Time() As DateTime
            Get
                Return _time
            End Get
            Set(ByVal value As DateTime)
                _time = value
            End Set
        End Property
    End Class
End Class
