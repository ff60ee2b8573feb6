' Keeps the middle list's playlist and library entries in step with data that arrives later, and
' drives the start and cancellation of long presses on those entries. The two update methods can
' be called from any thread; they re-invoke themselves on the form's thread and then change only
' entries of whichever collection the list is currently showing, chosen by reference identity. A
' mouse-down on an entry that qualifies resets and starts the shared long-press stopwatch and the
' animation timer, and mouse-up or scrolling stops them and clears the progress shown in the top
' label.
Imports NorveTec.DalraLin.Library
Imports NorveTec.DalraLin.Playlists
Imports NorveTec.DalraLin.MobilePrettyGui

Partial Public Class DalraLinMain
    Inherits System.Windows.Forms.Form

    Private f As AudioEngine.MAP_STATUS

    Private Sub UpdateThumbnailItem(ByVal td As ThumbnailData)

        ' Invoke is synchronous, so a background caller waits until the UI thread has applied the
        ' bitmap, and the second pass takes the Else branch.
        If Me.InvokeRequired Then
            Dim d As New UpdateThumbnailItemDelegate(AddressOf UpdateThumbnailItem)
            Me.Invoke(d, New Object() {td})
        Else

            If PrettyListMiddle.Items IsNot Nothing Then

                ' Only the collection on screen is searched, so a thumbnail for a file that is not
                ' in that list is dropped without effect.
                If PrettyListMiddle.Items Is _lmb.Items Then
                    ' Library rows carry the bitmap on their linked playlist entry, so rows
                    ' without that link are skipped.
                    For Each pi As LibraryEntry In _lmb.Items
                        If pi.AVPLRef IsNot Nothing AndAlso pi.AVPLRef.FilePath = td.filepath Then
                            pi.AVPLRef.Thumbnail = td.bmp

                            PrettyListMiddle.InvalidateSmart()
                            ' Returning after the first match means that if two entries share a
                            ' path, only the earlier one gets the thumbnail.
                            Return
                        End If
                    Next
                ElseIf PrettyListMiddle.Items Is _musicPlaylist Then
                    For Each pi As AVPLPlaylistEntry In _musicPlaylist
                        If pi.FilePath = td.filepath Then
                            ' The music entry keeps its own copy made by Bitmap.Clone, while the
                            ' other lists below store the same bitmap object that was passed in.
                            pi.Thumbnail = CType(td.bmp.Clone, Drawing.Bitmap)
                            PrettyListMiddle.InvalidateSmart()
                            Return
                        End If
                    Next
                ElseIf PrettyListMiddle.Items Is _podcastPlaylist Then
                    For Each pi As AVPLPlaylistEntry In _podcastPlaylist
                        If pi.FilePath = td.filepath Then
                            pi.Thumbnail = td.bmp
                            PrettyListMiddle.InvalidateSmart()
                            Return
                        End If
                    Next
                ElseIf PrettyListMiddle.Items Is _radioPlaylist Then
                    For Each pi As AVPLPlaylistEntry In _radioPlaylist
                        If pi.FilePath = td.filepath Then
                            pi.Thumbnail = td.bmp
                            PrettyListMiddle.InvalidateSmart()
                            Return
                        End If
                    Next
                ElseIf PrettyListMiddle.Items Is _editorPlaylist Then
                    For Each pi As AVPLPlaylistEntry In _editorPlaylist
                        If pi.FilePath = td.filepath Then
                            pi.Thumbnail = td.bmp
                            PrettyListMiddle.InvalidateSmart()
                            Return
                        End If
                    Next

                End If

            End If
        End If

    End Sub

    'This gets called after the Metadata is read
    Private Sub UpdateMiscDataItem(ByVal filepath As String, ByVal album As String, ByVal albumArtist As String, genre As String)

        If Me.InvokeRequired Then
            Dim d As New UpdateMiscDataItemDelegate(AddressOf UpdateMiscDataItem)
            Me.Invoke(d, New Object() {filepath, album, albumArtist, genre})
        Else

            ' There is no library branch here, so metadata is applied only while a music, podcast,
            ' radio or editor playlist is the one displayed.
            If PrettyListMiddle.Items IsNot Nothing Then

                If PrettyListMiddle.Items Is _musicPlaylist Then
                    For Each pi As AVPLPlaylistEntry In _musicPlaylist
                        If pi.FilePath = filepath Then
                            pi.Album = album
                            pi.AlbumArtist = albumArtist
                            pi.Genre = genre
                            PrettyListMiddle.InvalidateSmart()
                            Return
                        End If
                    Next
                ElseIf PrettyListMiddle.Items Is _podcastPlaylist Then
                    For Each pi As AVPLPlaylistEntry In _podcastPlaylist
                        If pi.FilePath = filepath Then
                            pi.Album = album
                            pi.AlbumArtist = albumArtist
                            pi.Genre = genre
                            PrettyListMiddle.InvalidateSmart()
                            Return
                        End If
                    Next
                ElseIf PrettyListMiddle.Items Is _radioPlaylist Then
                    For Each pi As AVPLPlaylistEntry In _radioPlaylist
                        If pi.FilePath = filepath Then
                            pi.Album = album
                            pi.AlbumArtist = albumArtist
                            pi.Genre = genre
                            PrettyListMiddle.InvalidateSmart()
                            Return
                        End If
                    Next
                ElseIf PrettyListMiddle.Items Is _editorPlaylist Then

                    For Each pi As AVPLPlaylistEntry In _editorPlaylist
                        If pi.FilePath = filepath Then
                            pi.Album = album
                            pi.AlbumArtist = albumArtist
                            pi.Genre = genre
                            PrettyListMiddle.InvalidateSmart()
                            Return
                        End If
                    Next
                End If
            End If
        End If

    End Sub

    Private Sub PrettyListMiddle_ItemMouseDown(ByVal sender As Object, ByVal clickedItem As iPrettyListItem, ByRef allowedToLongClick As Boolean) Handles PrettyListMiddle.ItemMouseDown

        ' The interval is read from settings on every press, so a changed long-press time applies
        ' from the next press without a restart.
        PrettyListMiddle.LongclickInterval = Settings.LongPressTime

        ' The flag is passed by reference back to the list, and it starts false so item types not
        ' handled below never get a long click.
        allowedToLongClick = False

        If clickedItem.GetType Is GetType(AVPLPlaylistEntry) Then
            allowedToLongClick = True
        ElseIf clickedItem.GetType Is GetType(LibraryEntry) Then
            ' IndexOf gives -1 when the clicked row is not in the library list, and the check
            ' below then leaves long click disabled.
            Dim index As Integer = CType(_lmb.Items, List(Of LibraryEntry)).IndexOf(CType(clickedItem, LibraryEntry))
            If index >= 0 Then
                ' Library rows qualify only when they link to a playlist entry or are themselves a
                ' playlist.
                If CType(_lmb.Items, List(Of LibraryEntry))(index).AVPLRef IsNot Nothing OrElse CType(_lmb.Items, List(Of LibraryEntry))(index).IsPlaylist Then
                    allowedToLongClick = True
                End If
            End If
        End If

        If allowedToLongClick Then

            ' Resetting before Start makes the elapsed time count from this press, not from an
            ' earlier one.
            _longPressStopWatch.Reset()

            _longPressStopWatch.Start()
            TimerLongPressAnimation.Enabled = True

            ' Progress restarts at 0 so the animation grows from empty on each new press.
            PlaybackLabelTop.LongPressPercentage = 0.0F
        End If
    End Sub


    Private Sub PrettyListMiddle_ItemMouseUp(ByVal sender As Object, ByVal clickedItem As iPrettyListItem) Handles PrettyListMiddle.ItemMouseUp

        ' Releasing the button cancels every long-press timer and zeroes the stopwatch and
        ' progress, so a later press starts fresh.
        TimerControlsButtonLongPress.Enabled = False
        _longPressStopWatch.Reset()
        TimerLongPressAnimation.Enabled = False
        PlaybackLabelTop.LongPressPercentage = 0.0F
    End Sub

    Private Sub PrettyListMiddle_ItemMouseScroll(ByVal sender As Object, ByVal clickedItem As iPrettyListItem) Handles PrettyListMiddle.ItemMouseScroll
        ' A scroll cancels the press the same way as mouse-up, so dragging the list never
        ' completes a long press.
        TimerControlsButtonLongPress.Enabled = False

        _longPressStopWatch.Reset()

        TimerLongPressAnimation.Enabled = False
        PlaybackLabelTop.LongPressPercentage = 0.0F
    End Sub

End Class
