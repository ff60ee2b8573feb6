' Lets the user pick an audio or playlist file with the SelectFile dialog and turns it into
' playlist objects. GetAudioFile looks the file up in the DalraLinDB, imports it through
' Library.Monitor when it is missing and its extension maps to an audio type, then fills a new
' AVPLPlaylistEntry from the table row. GetPlaylistFile picks a parser from the playlist extension
' map's type and converts M3U and PLS results into an AVPLPlaylist. Both return Nothing on cancel,
' a missing file, an unknown extension or an error, and show a message in all of these cases
' except cancel.
Imports NorveTec.DalraLin.Playlists
Public Class FileSelectionDialogs

    ''' <summary>
    ''' A non-empty filePath skips the dialog entirely, and a db of Nothing returns Nothing without
    ''' any message.
    ''' </summary>
    Public Shared Function GetAudioFile(ByVal db As DalraLinDB, Optional ByVal filePath As String = "") As AVPLPlaylistEntry
        Dim cancel As Boolean = False
        If db IsNot Nothing Then
            If filePath = "" Then
                Dim sf As New SelectFile(SelectFile.Mode.FilesAndFolders, GetLanguageString("OpenAudioFile"))
                If sf.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
                    filePath = sf.Path
                Else
                    cancel = True
                End If
            End If
            If Not cancel Then
                If IO.File.Exists(filePath) Then
                    Dim newplaylistFileEntry As New AVPLPlaylistEntry
                    Try
                        Cursor.Current = Cursors.WaitCursor
                        ' A Nothing result means the file has no row yet, which sends it down the
                        ' import path below.
                        Dim file As DalraLinDB.AudioFileTable = db(filePath, True, False)
                        If file Is Nothing Then
                            Cursor.Current = Cursors.WaitCursor
                            Dim aem As Settings.AudioExtensionMap = Settings.GetAudioExtensionMapForFile(filePath)
                            If aem IsNot Nothing Then
                                Library.Monitor.UpdateAudioFileInDatabase(filePath, aem, db)
                                ' The lookup is repeated after the import, and a second miss is
                                ' thrown so the Catch logs and reports it.
                                file = db(filePath, True, False)
                                If file Is Nothing Then
                                    Throw New Exception("Invalid FileTable Data")
                                End If
                            Else
                                MessageBox.Show(GetLanguageString("UnknownExtension"), "DalraLin", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
                                ' Returning inside the Try still runs the Finally, so the wait
                                ' cursor is reset here too.
                                Return Nothing
                            End If
                        End If
                        DalraLinDB.FillPlayListEntryFromFileTable(file, newplaylistFileEntry)
                        Return newplaylistFileEntry

                    Catch ex As Exception
                        WriteToErrorLog("SelectMusicFileIntoPLE :: Unable to open file :: " & filePath & " :: " & ex.ToString)
                        MessageBox.Show(GetLanguageString("UnableToOpenFile") & " " & ex.Message, "DalraLin", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
                        ' Leaving the Try falls through to the final Return Nothing after the
                        ' cursor is reset.
                        Exit Try
                    Finally
                        Cursor.Current = Cursors.Default
                    End Try
                Else
                    MessageBox.Show(GetLanguageString("FileNotFound"), "DalraLin", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
                End If
            End If
        End If
        ' Reached on cancel, a missing file, a null db or a caught error.
        Return Nothing
    End Function

    Public Shared Function GetPlaylistFile() As AVPLPlaylist
        Dim sf As New SelectFile(SelectFile.Mode.FilesAndFolders, GetLanguageString("OpenPlaylistFile"))
        If sf.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
            If IO.File.Exists(sf.Path) Then
                Dim newplaylistFileEntries As New AVPLPlaylist
                Try
                    Cursor.Current = Cursors.WaitCursor
                    Dim pem As Settings.PlaylistExtensionMap = Settings.GetPlaylistExtensionMapForFile(sf.Path)
                    If pem IsNot Nothing Then
                        ' AVPL files are returned as parsed, while M3U and PLS results are wrapped
                        ' through FromStandardPlaylist.
                        Select Case pem.Type
                            Case Settings.PlaylistFileType.AVPL
                                Return Playlists.PlaylistReader.ParseAVPLFile(sf.Path)
                            Case Settings.PlaylistFileType.M3U
                                Return AVPLPlaylist.FromStandardPlaylist(Playlists.PlaylistReader.ParseM3UFile(sf.Path))
                            Case Settings.PlaylistFileType.PLS
                                Return AVPLPlaylist.FromStandardPlaylist(Playlists.PlaylistReader.ParsePLSFile(sf.Path))
                            Case Else
                                ' A mapped type with no case here leaves the Try without the
                                ' UnknownExtension message and returns Nothing.
                                Exit Try
                        End Select
                    End If
                    ' Reached only when no playlist extension map matches the chosen file.
                    MessageBox.Show(GetLanguageString("UnknownExtension"), "DalraLin", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
                    Return Nothing

                Catch ex As Exception
                    WriteToErrorLog("SelectPlaylistFileIntoAVPL :: Unable to open file :: " & sf.Path & " :: " & ex.ToString)
                    MessageBox.Show(GetLanguageString("UnableToOpenFile") & " " & ex.Message, "DalraLin", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
                    Exit Try
                Finally
                    ' Runs on every exit from the Try, including the Return statements inside the
                    ' Select Case.
                    Cursor.Current = Cursors.Default
                End Try
            Else
                MessageBox.Show(GetLanguageString("FileNotFound"), "DalraLin", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
            End If
        End If
        Return Nothing
    End Function

End Class
