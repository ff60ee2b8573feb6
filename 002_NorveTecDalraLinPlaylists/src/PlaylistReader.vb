' Turns PLS and M3U playlist text, streams or files into StandardPlaylist objects, and loads AVPL
' files through AVPLPlaylist. Each format has a chain: the path overload opens a read-only
' FileStream and passes it to the stream overload, which hands the content to one worker that
' builds the entries. PLS content goes through an INI parser and is read by numbered keys. M3U
' text is scanned line by line, and #EXTINF metadata is carried to the line that follows it.
Imports System.IO
Imports System.Xml.XPath

Public Class PlaylistReader

    ''' <summary>
    ''' Any exception during construction or loading yields Nothing rather than an empty playlist,
    ''' so callers must check for it.
    ''' </summary>
    Public Shared Function ParseAVPLFile(ByVal avpl As String) As AVPLPlaylist
        Try
            Dim r As New AVPLPlaylist()
            r.LoadFromFile(avpl, False)
            Return r
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Parses a String with PLS-code
    ''' </summary>
    Public Shared Function ParsePLSString(ByVal pls As String) As StandardPlaylist

        Dim p As New NorveTec.Ini.File()
        p.LoadData(pls)

        Return ParsePLS_Worker(p)

    End Function
    ''' <summary>
    ''' Parses a Stream contain a PLS-file
    ''' </summary>
    Public Shared Function ParsePLSFile(ByVal pls As Stream) As StandardPlaylist

        Dim p As New NorveTec.Ini.File()
        p.LoadData(pls)
        Return ParsePLS_Worker(p)

    End Function
    ''' <summary>
    ''' Loads a PLS-file from the harddisk 
    ''' </summary>
    Public Shared Function ParsePLSFile(ByVal file As String) As StandardPlaylist

        Dim fs As FileStream = Nothing

        Try
            ' FileShare.Read lets other readers keep the file open meanwhile; the Finally block
            ' closes the stream after the stream overload has returned.
            fs = New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read)
            Return ParsePLSFile(fs)
        Catch ex As Exception
            ' An open or parse failure gives an empty playlist whose ErrorsOnLoad stays False, so
            ' it looks the same as an empty file.
            Return New StandardPlaylist()
        Finally
            If fs IsNot Nothing Then
                Try
                    fs.Close()
                Catch
                End Try
            End If
        End Try

    End Function
    ''' <summary>
    ''' Parses an Ini-File as PLS
    ''' </summary>
    Private Shared Function ParsePLS_Worker(ByVal ini As NorveTec.Ini.File) As StandardPlaylist

        Dim r As New StandardPlaylist()

        Try
            ' NumberOfEntries defaults to 0, which gives no entries; keys are 1-based, so
            ' NumberOfEntries=2 reads File1, Title1, Length1, then File2, Title2, Length2.
            Dim Number As Integer = Integer.Parse(CStr(ini.SectionNoNull("playlist").IntegerValueNoNull("NumberOfEntries", 0)))
            Dim i As Integer
            For i = 1 To Number
                Dim e As New StandardPlaylistEntry()
                e.Location = ini.SectionNoNull("playlist").StringValueNoNull("File" & CStr(i), "")
                e.Title = ini.SectionNoNull("playlist").StringValueNoNull("Title" & CStr(i), "")
                ' A bad length only marks that entry with -1, and the loop goes on.
                Try
                    e.Length = Integer.Parse(CStr(ini.SectionNoNull("playlist").IntegerValueNoNull("Length" & CStr(i), 0)))
                Catch
                    e.Length = -1
                End Try
                r.Entries.Add(e)
            Next
        Catch ex As Exception
            r.ErrorsOnLoad = True
        End Try

        Return r

    End Function


    ''' <summary>
    ''' Parses a M3U-String
    ''' </summary>
    Public Shared Function ParseM3UString(ByVal m3u As String) As StandardPlaylist

        Dim NextIsLen As Boolean = False
        Dim NextLen As Integer = -1
        Dim NextTitle As String = ""

        ' CRLF is folded first so that a Windows break becomes one CR, not two; blank pieces are
        ' skipped below anyway.
        m3u = m3u.Replace(vbCrLf, vbCr)
        m3u = m3u.Replace(vbLf, vbCr)

        Dim r As New StandardPlaylist()

        For Each Line As String In m3u.Split(New Char() {ControlChars.Cr})

            Line = Line.Trim() 'unnötige Leerzeichen entfernen

            If Line.Trim().Length > 0 Then

                ' Comment lines other than #EXTINF, such as a header line, are ignored.
                If Line(0) = "#"c Then 'Metadata

                    'EXTINF
                    If (Line.Length > 8) AndAlso (Left(Line, 8).ToUpper() = "#EXTINF:") Then
                        Line = Mid(Line, 9)
                        NextIsLen = True

                        ' Example: "#EXTINF:123, Song" leaves "123, Song", kd is 3, the length is
                        ' 123 and Mid from kd+2 = 5 gives "Song"; a non-numeric length becomes -1.
                        Dim kd As Integer = Line.IndexOf(","c)

                        If kd >= 0 Then
                            Try
                                NextLen = Integer.Parse(Left(Line, kd).Trim())
                            Catch
                                NextLen = -1
                            End Try
                            NextTitle = Mid(Line, kd + 2).Trim()
                        Else
                            NextTitle = Line.Trim()
                            NextLen = -1
                        End If
                    End If

                Else 'Datei oder Ordner

                    ' A line after #EXTINF is taken verbatim, so URLs are never checked on disk;
                    ' the pending metadata is used once and cleared.
                    If NextIsLen = True Then 'WebStream oder normale Datei(von WinAmp)
                        Dim e As New StandardPlaylistEntry()
                        NextIsLen = False
                        e.Title = NextTitle
                        e.Length = NextLen
                        e.Location = Line.Trim()
                        r.Entries.Add(e)
                    Else

                        ' Without pending metadata, an existing directory adds one entry per file
                        ' directly inside it, with subfolders not walked.
                        Dim d As New DirectoryInfo(Line.Trim())
                        If d.Exists Then 'Ordner-Inhalt hinzufügen

                            For Each FI As FileInfo In d.GetFiles()
                                r.Entries.Add(ParseM3U_GetInfoFromString(FI.FullName))
                            Next


                        Else

                            r.Entries.Add(ParseM3U_GetInfoFromString(Line.Trim()))

                        End If

                    End If

                End If

            End If
        Next

        Return r

    End Function
    ''' <summary>
    ''' Parses a Path- or Filename- or URL-String
    ''' </summary>
    Private Shared Function ParseM3U_GetInfoFromString(ByVal Str As String) As StandardPlaylistEntry

        Dim e As New StandardPlaylistEntry()
        e.Location = Str
        ' Example: C:\Music\a.mp3 gets the title a.mp3, while a URL with forward slashes only
        ' keeps the whole string.
        If Str.Contains("\") Then
            ' The title is everything after the last backslash, or the whole string if nothing
            ' follows it.
            e.Title = Mid(Str, Str.LastIndexOf("\") + 2).Trim()
            If e.Title = "" Then
                e.Title = Str
            End If
        Else
            e.Title = Str
        End If
        Return e

    End Function
    ''' <summary>
    ''' Parses a M3U-stream
    ''' </summary>
    Public Shared Function ParseM3UFile(ByVal m3u As Stream) As StandardPlaylist
        ' True lets the reader detect the encoding from a byte order mark; closing the reader also
        ' closes the given stream.
        Dim sw As New StreamReader(m3u, True)
        Try
            Return ParseM3UString(sw.ReadToEnd())
        Finally
            Try
                sw.Close()
            Finally
            End Try

        End Try
    End Function
    ''' <summary>
    ''' Loads a M3U-file from the harddisk 
    ''' </summary>
    Public Shared Function ParseM3UFile(ByVal file As String) As StandardPlaylist

        Dim fs As FileStream = Nothing
        Try
            fs = New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read)
            Return ParseM3UFile(fs)
        Catch ex As Exception
            ' As with PLS, a failure gives an empty playlist and sets no error flag.
            Return New StandardPlaylist()
        Finally
            If fs IsNot Nothing Then
                Try
                    fs.Close()
                Catch
                End Try
            End If
        End Try

    End Function

End Class
