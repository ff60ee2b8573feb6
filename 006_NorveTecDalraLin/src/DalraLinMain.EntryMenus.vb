Imports NorveTec.DalraLin.Playlists

''' <summary>
''' The long-press menus of a now-playing entry and of an editor entry. Each item acts on
''' _contextMenuAVPLE, the entry PrettyListMiddle_ItemClicked found pressed.
''' </summary>
Partial Public Class DalraLinMain

    Private Sub ContextMenuNowPlayingItem_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenuNowPlayingItem.Popup
        ' Only a stream with a playlist URL has URLs to refresh.
        ContextMenuItemNowPlayingRefreshStreamURLs.Enabled = _contextMenuAVPLE IsNot Nothing AndAlso _contextMenuAVPLE.IsStream AndAlso _contextMenuAVPLE.StreamPlaylistUrl IsNot Nothing
    End Sub

#Region "Now playing entry"
    Private Sub ContextMenuItemNowPlayingEditItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenuItemNowPlayingEditItem.Click
        Dim avpl As AVPLPlaylist = ActiveNowPlayingList()
        If avpl IsNot Nothing AndAlso _contextMenuAVPLE IsNot Nothing Then
            Dim frm As New PlaylistEntryEditor With {.Database = _db, .PlaylistEntry = _contextMenuAVPLE}
            frm.SetColors(Skin.FormForegroundColor, Skin.FormBackgroundColor, Skin.FormBackgroundColorTextBox)
            If frm.ShowDialog() = DialogResult.OK Then
                _contextMenuAVPLE.CopyInto(frm.PlaylistEntry, False)
                PrettyListMiddle.Items = avpl
                SaveNPCacheFiles(avpl)
            End If
        End If
    End Sub

    Private Sub ContextMenuItemNowPlayingRemoveItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenuItemNowPlayingRemoveItem.Click
        RemoveItemFromNowPlayingList(_contextMenuAVPLE)
    End Sub

    ''' <summary>
    ''' Fetches the stream's playlist (PLS) URL now, whatever the age of its last refresh.
    ''' </summary>
    Private Sub ContextMenuItemNowPlayingRefreshStreamURLs_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenuItemNowPlayingRefreshStreamURLs.Click
        If _contextMenuAVPLE IsNot Nothing AndAlso _contextMenuAVPLE.IsStream Then
            Try
                Cursor.Current = Cursors.WaitCursor
                _contextMenuAVPLE.RefreshStreamURLsFromPlaylistURL()
                SaveNPCacheFiles(ActiveNowPlayingList())
            Catch ex As Exception
                ' The entry has logged the failure and kept its URLs.
                ShowOverlayTimedMessage(GetLanguageString("UnableToRefreshStreamURLs"))
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End If
    End Sub

    Private Sub ContextMenuItemNowPlayingMove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenuItemNowPlayingMoveUp.Click, ContextMenuItemNowPlayingMoveDown.Click
        MoveContextMenuEntry(ActiveNowPlayingList(), If(sender Is ContextMenuItemNowPlayingMoveUp, -1, 1))
    End Sub
#End Region

#Region "Editor entry"
    Private Sub ContextMenuItemEditorRemoveItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenuItemEditorRemoveItem.Click
        ' Found by reference: an equal entry elsewhere in the list stays.
        Dim index As Integer = _editorPlaylist.Entries.FindIndex(Function(entry) entry Is _contextMenuAVPLE)
        If index >= 0 Then
            _editorPlaylist.Entries.RemoveAt(index)
            PrettyListMiddle.Items = _editorPlaylist
            SaveNPCacheFiles(CacheSaveItems.Editor)
        End If
    End Sub

    Private Sub ContextMenuItemEditorMove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenuItemEditorMoveUp.Click, ContextMenuItemEditorMoveDown.Click
        MoveContextMenuEntry(_editorPlaylist, If(sender Is ContextMenuItemEditorMoveUp, -1, 1))
    End Sub
#End Region

    ''' <summary>
    ''' Moves the pressed entry one place up (-1) or down (1); at either end it stays.
    ''' </summary>
    Private Sub MoveContextMenuEntry(ByVal avpl As AVPLPlaylist, ByVal offset As Integer)
        If avpl IsNot Nothing Then
            Dim index As Integer = avpl.Entries.FindIndex(Function(entry) entry Is _contextMenuAVPLE)
            If index >= 0 AndAlso index + offset >= 0 AndAlso index + offset < avpl.Count Then
                avpl.Entries.RemoveAt(index)
                avpl.Entries.Insert(index + offset, _contextMenuAVPLE)
                PrettyListMiddle.Items = avpl
                SaveNPCacheFiles(avpl)
            End If
        End If
    End Sub

End Class
