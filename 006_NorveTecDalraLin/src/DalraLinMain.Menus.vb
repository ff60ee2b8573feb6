Imports System.IO
Imports NorveTec.DalraLin.Playlists
Imports NorveTec.DalraLin.ControlManager

''' <summary>
''' The soft keys and the menus of each tab. The items are made once, so their check marks
''' (shuffle, repeat) last; each SetMenu* fills the right soft key's menu for its tab.
''' </summary>
Partial Public Class DalraLinMain

    ''' <summary>
    ''' Parent item for the playback commands. SetMenuNowPlaying places it in the right soft key's
    ''' menu of the music, podcast and radio tabs.
    ''' </summary>
    Private _menuItemControl As MenuItem
    ''' <summary>
    ''' Parent item for adding a file, opening a playlist file, clearing the list and opening the
    ''' list in the editor. SetMenuNowPlaying switches its first child's text between the file and
    ''' stream wording.
    ''' </summary>
    Private _menuItemAddToPlaylist As MenuItem
    ''' <summary>
    ''' Parent item that holds the podcast update start and cancel pair. SetMenuLibrary enables
    ''' exactly one of the two.
    ''' </summary>
    Private _menuItemLibraryPodcasts As MenuItem
    ''' <summary>
    ''' Parent item for the audio engine reset and the library update status reset.
    ''' </summary>
    Private _menuItemSettingsPower As MenuItem
    ''' <summary>
    ''' Parent item for adding a file or a stream to the editor's list.
    ''' </summary>
    Private _menuItemEditorAdd As MenuItem

    ''' <summary>
    ''' Looks up the item's text by language key and appends the sub-items in the order given, which
    ''' is the order they are shown. With no sub-items it returns a plain leaf item.
    ''' </summary>
    Private Function NewMenuItem(ByVal key As String, ByVal ParamArray subItems As MenuItem()) As MenuItem
        Dim mi As New MenuItem
        mi.Text = GetLanguageString(key)
        For Each s As MenuItem In subItems
            mi.MenuItems.Add(s)
        Next
        Return mi
    End Function

    ''' <summary>
    ''' A MenuItem whose text is "-" is drawn as a separator line. Each call gives a new instance,
    ''' so every position in a menu gets its own separator.
    ''' </summary>
    Private Function NewSeparator() As MenuItem
        Dim mi As New MenuItem
        mi.Text = "-"
        Return mi
    End Function

    ''' <summary>
    ''' Builds every menu item once. Fields named in a Handles clause below have their Click
    ''' handlers attached when they are assigned here, so this must run before any menu is shown or
    ''' clicked.
    ''' </summary>
    Private Sub CreateMenuItems()
        _menuItemControlPlay = NewMenuItem("MenuPlay")
        _menuItemControlPause = NewMenuItem("MenuPause")
        _menuItemControlStop = NewMenuItem("MenuStop")
        _menuItemControlClose = NewMenuItem("MenuClose")
        _menuItemControlPrevious = NewMenuItem("MenuPrevious")
        _menuItemControlNext = NewMenuItem("MenuNext")
        _menuItemControlRepeat = NewMenuItem("MenuRepeat")
        _menuItemControlShuffle = NewMenuItem("MenuShuffle")
        _menuItemControlNextScene = NewMenuItem("MenuNextScene")
        _menuItemControlSetVolume = NewMenuItem("MenuSetVolume")
        _menuItemControlSource = NewMenuItem("MenuSource")
        _menuItemSeparator1 = NewSeparator()
        _menuItemSeparator2 = NewSeparator()
        ' The argument order is the menu order. Separator1 follows Close and Separator2 follows
        ' Next, which gives the groups play/pause/stop/close, previous/next, and
        ' repeat/shuffle/scene/volume/source.
        _menuItemControl = NewMenuItem("MenuControl", _menuItemControlPlay, _menuItemControlPause, _menuItemControlStop, _menuItemControlClose, _menuItemSeparator1, _
                                       _menuItemControlPrevious, _menuItemControlNext, _menuItemSeparator2, _menuItemControlRepeat, _menuItemControlShuffle, _
                                       _menuItemControlNextScene, _menuItemControlSetVolume, _menuItemControlSource)

        ' Items for the now-playing tabs. "OpenPlaylistFile" is used again at 64 for a different
        ' item, so the editor's handler can tell the two apart by sender.
        _menuItemOpenPlaylistFile = NewMenuItem("OpenPlaylistFile")
        _menuItemAddMusicFile = NewMenuItem("MenuAddFile")
        _menuItemClearList = NewMenuItem("MenuClearList")
        _menuItemOpenInPlaylistEditor = NewMenuItem("MenuOpenInPlaylistEditor")
        _menuItemAddToPlaylist = NewMenuItem("MenuAddToPlaylist", _menuItemAddMusicFile, _menuItemOpenPlaylistFile, _menuItemClearList, _menuItemOpenInPlaylistEditor)

        ' Refresh, rescan start and rescan cancel sit at the library menu's top level; only the
        ' podcast pair is nested under _menuItemLibraryPodcasts.
        _menuItemLibraryRefreshList = NewMenuItem("MenuLibraryRefreshList")
        _menuItemLibraryRescanStart = NewMenuItem("MenuLibraryRescanStart")
        _menuItemLibraryRescanCancel = NewMenuItem("MenuLibraryRescanCancel")
        _menuItemLibraryUpdatePodcastsStart = NewMenuItem("MenuLibraryUpdatePodcastsStart")
        _menuItemLibraryUpdatePodcastsCancel = NewMenuItem("MenuLibraryUpdatePodcastsCancel")
        _menuItemLibraryPodcasts = NewMenuItem("MenuLibraryPodcasts", _menuItemLibraryUpdatePodcastsStart, _menuItemLibraryUpdatePodcastsCancel)

        ' The same language keys appear under both Open and Send To, but each is a separate item.
        ' This lets MenuItemEditorOpenNP_Click and MenuItemEditorSendTo_Click pick the target list
        ' by sender identity.
        _menuItemEditorOpenPlaylistFile = NewMenuItem("OpenPlaylistFile")
        _menuItemEditorOpenNPMusic = NewMenuItem("MenuNowPlayingMusic")
        _menuItemEditorOpenNPPodcast = NewMenuItem("MenuNowPlayingPodcast")
        _menuItemEditorOpenNPRadio = NewMenuItem("MenuNowPlayingRadio")
        _menuItemEditorOpen = NewMenuItem("MenuEditorOpen", _menuItemEditorOpenPlaylistFile, _menuItemEditorOpenNPMusic, _menuItemEditorOpenNPPodcast, _menuItemEditorOpenNPRadio)
        _menuItemEditorSaveAs = NewMenuItem("MenuEditorSaveAs")
        _menuItemEditorSendToNPMusic = NewMenuItem("MenuNowPlayingMusic")
        _menuItemEditorSendToNPPodcast = NewMenuItem("MenuNowPlayingPodcast")
        _menuItemEditorSendToNPRadio = NewMenuItem("MenuNowPlayingRadio")
        _menuItemEditorSendTo = NewMenuItem("MenuEditorSendTo", _menuItemEditorSendToNPMusic, _menuItemEditorSendToNPPodcast, _menuItemEditorSendToNPRadio)
        _menuItemEditorSortAlphaL1 = NewMenuItem("MenuEditorSortText")
        _menuItemEditorSortAlphaL2 = NewMenuItem("MenuEditorSortSubtext")
        _menuItemEditorSortType = NewMenuItem("MenuEditorSortType")
        _menuItemEditorReverse = NewMenuItem("MenuEditorReverse")
        _menuItemEditorSort = NewMenuItem("MenuEditorSort", _menuItemEditorSortAlphaL1, _menuItemEditorSortAlphaL2, _menuItemEditorSortType, _menuItemEditorReverse)
        _menuItemEditorAddFile = NewMenuItem("MenuAddFile")
        _menuItemEditorAddStream = NewMenuItem("MenuAddStream")
        _menuItemEditorAdd = NewMenuItem("MenuEditorAdd", _menuItemEditorAddFile, _menuItemEditorAddStream)
        _menuItemEditorClearList = NewMenuItem("MenuClearList")

        ' The settings menu has two parents: _menuItemSettingsPower, and the INI reset parent that
        ' follows.
        _menuItemSettingsResetAudioEngine = NewMenuItem("MenuSettingsResetAudioEngine")
        _menuItemSettingsResetLibraryItemUpdateStatus = NewMenuItem("MenuSettingsResetLibraryItemUpdateStatus")
        _menuItemSettingsPower = NewMenuItem("MenuSettingsPower", _menuItemSettingsResetAudioEngine, _menuItemSettingsResetLibraryItemUpdateStatus)
        _menuItemSettingsResetSettingsFile = NewMenuItem("MenuSettingsResetSettingsFile")
        _menuItemSettingsResetSchemaFile = NewMenuItem("MenuSettingsResetSchemaFile")
        _menuItemSettingsResetLibraryFile = NewMenuItem("MenuSettingsResetLibraryFile")
        _menuItemSettingsResetEventsFile = NewMenuItem("MenuSettingsResetEventsFile")
        _menuItemSettingsResetPodcastsFile = NewMenuItem("MenuSettingsResetPodcastsFile")
        _menuItemSettingsResetRegExFile = NewMenuItem("MenuSettingsResetRegExFile")
        _menuItemSettingsResetControlsFile = NewMenuItem("MenuSettingsResetControlsFile")
        ' Separator3 sets Reset All Files apart from the single-file resets above it.
        _menuItemSeparator3 = NewSeparator()
        _menuItemSettingsResetAllFiles = NewMenuItem("MenuSettingsResetAllFiles")
        _menuItemSettingsResetINIFiles = NewMenuItem("MenuSettingsResetINIFiles", _menuItemSettingsResetSettingsFile, _menuItemSettingsResetSchemaFile, _menuItemSettingsResetLibraryFile, _
                                                     _menuItemSettingsResetEventsFile, _menuItemSettingsResetPodcastsFile, _menuItemSettingsResetRegExFile, _menuItemSettingsResetControlsFile, _
                                                     _menuItemSeparator3, _menuItemSettingsResetAllFiles)

        ' Separator4 and Exit are shared by every tab's menu; FillMenu appends them last each
        ' time.
        _menuItemSeparator4 = NewSeparator()
        _menuItemExit = NewMenuItem("MenuExit")
    End Sub

    ''' <summary>
    ''' Clears the collection first, because the same item objects are moved between tabs. Without
    ''' the clear, one tab's items would pile up on top of another's. The given items come first,
    ''' then the separator and Exit. For example, the settings menu ends up as Power, Reset INI
    ''' Files, separator, Exit.
    ''' </summary>
    Private Sub FillMenu(ByVal items As Menu.MenuItemCollection, ByVal ParamArray menu As MenuItem())
        items.Clear()
        For Each mi As MenuItem In menu
            items.Add(mi)
        Next
        items.Add(_menuItemSeparator4)
        items.Add(_menuItemExit)
    End Sub

#Region "SetMenu*"
    ''' <summary>
    ''' Enables the playback commands from the last status snapshot, then rebuilds the Source
    ''' submenu. Example: ready, an item loaded, a stream playing gives Play off (it is playing),
    ''' Pause off (streams can't pause), and Stop and Close on.
    ''' </summary>
    Private Sub SetMenuControl()
        Dim isPlaying As Boolean = (_lastStatus = AudioEngine.MAP_STATUS.PLAY)
        _menuItemControlPlay.Enabled = _lastIsReady AndAlso Not _noItemLoaded AndAlso Not isPlaying
        _menuItemControlPause.Enabled = _lastIsReady AndAlso isPlaying AndAlso Not _AudioEngine.IsStream
        ' Stop and Close need an item loaded, whether it is playing or not.
        _menuItemControlStop.Enabled = _lastIsReady AndAlso Not _noItemLoaded
        _menuItemControlClose.Enabled = _lastIsReady AndAlso Not _noItemLoaded
        ' Next Scene needs a current surface (an index of 0 or more) and CanPreviousOrNextScene to
        ' agree.
        _menuItemControlNextScene.Enabled = ControlContainerMain.CurrentSurface >= 0 AndAlso CanPreviousOrNextScene()

        ' The dynamic Source items are made fresh on each call. Their handlers are detached before
        ' the list is cleared, so only the items of this rebuild are wired.
        For Each mi As MenuItem In _controlSourceSubMenuList
            RemoveHandler mi.Click, AddressOf MenuItemControlSourceItem_Click
        Next
        _controlSourceSubMenuList.Clear()
        _menuItemControlSource.MenuItems.Clear()
        ' Only visible buttons whose view index is at most _radioIndex become Source entries. The
        ' same limit is checked again in MenuItemControlSourceItem_Click.
        For Each b As BottomStripButton In _buttonStripItems
            If b.ViewIndexIndex <= _radioIndex AndAlso b.Visible Then
                Dim mi As New MenuItem
                ' The button's Name is both the shown text and the key that
                ' MenuItemControlSourceItem_Click matches on.
                mi.Text = b.Name
                ' Checks the entry for the tab now shown.
                mi.Checked = (b.ViewIndexIndex = _currentIndex)
                AddHandler mi.Click, AddressOf MenuItemControlSourceItem_Click
                _controlSourceSubMenuList.Add(mi)
                _menuItemControlSource.MenuItems.Add(mi)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shared by the three now-playing tabs. It fills the menu, refreshes the control states, and
    ''' for radio renames the add item to the stream wording. MenuItemAddMusicFile_Click makes the
    ''' same radio test to pick the action.
    ''' </summary>
    Private Sub SetMenuNowPlaying(ByVal items As Menu.MenuItemCollection, ByVal isRadio As Boolean)
        FillMenu(items, _menuItemControl, _menuItemAddToPlaylist)
        SetMenuControl()
        _menuItemAddMusicFile.Text = GetLanguageString(If(isRadio, "MenuAddStream", "MenuAddFile"))
    End Sub

    Private Sub SetMenuMusic(ByVal items As Menu.MenuItemCollection)
        SetMenuNowPlaying(items, False)
    End Sub

    ''' <summary>
    ''' Podcasts get the same menu as music, with the file wording.
    ''' </summary>
    Private Sub SetMenuPodcast(ByVal items As Menu.MenuItemCollection)
        SetMenuNowPlaying(items, False)
    End Sub

    Private Sub SetMenuRadio(ByVal items As Menu.MenuItemCollection)
        SetMenuNowPlaying(items, True)
    End Sub

    ''' <summary>
    ''' Rescan start and cancel are mutually exclusive, as are podcast update start and cancel.
    ''' </summary>
    Private Sub SetMenuLibrary(ByVal items As Menu.MenuItemCollection)
        FillMenu(items, _menuItemLibraryRefreshList, _menuItemLibraryRescanStart, _menuItemLibraryRescanCancel, _menuItemLibraryPodcasts)
        ' With no library monitor, scanning counts as false, so Rescan Start stays enabled.
        Dim scanning As Boolean = _libraryMonitor IsNot Nothing AndAlso _libraryMonitor.IsMonitorOrRelatimeScanActive
        _menuItemLibraryRescanStart.Enabled = Not scanning
        _menuItemLibraryRescanCancel.Enabled = scanning
        _menuItemLibraryUpdatePodcastsStart.Enabled = Not _lastPodcastIsUpdating
        _menuItemLibraryUpdatePodcastsCancel.Enabled = _lastPodcastIsUpdating
    End Sub

    ''' <summary>
    ''' Save As, Send To, Sort and Clear need at least one entry. Open and Add stay enabled on an
    ''' empty list.
    ''' </summary>
    Private Sub SetMenuEditor(ByVal items As Menu.MenuItemCollection)
        FillMenu(items, _menuItemEditorOpen, _menuItemEditorSaveAs, _menuItemEditorSendTo, _menuItemEditorSort, _menuItemEditorAdd, _menuItemEditorClearList)
        Dim hasEntries As Boolean = _editorPlaylist.Count > 0
        _menuItemEditorSaveAs.Enabled = hasEntries
        _menuItemEditorSendTo.Enabled = hasEntries
        _menuItemEditorSort.Enabled = hasEntries
        _menuItemEditorClearList.Enabled = hasEntries
    End Sub

    ''' <summary>
    ''' Nothing in the settings menu depends on state, so no item is enabled or disabled here.
    ''' </summary>
    Private Sub SetMenuSettings(ByVal items As Menu.MenuItemCollection)
        FillMenu(items, _menuItemSettingsPower, _menuItemSettingsResetINIFiles)
    End Sub
#End Region

#Region "Soft keys"
    ''' <summary>
    ''' The left soft key: now-playing list and controls in turn, Back in the library and the
    ''' settings, Organize in the editor.
    ''' </summary>
    Private Sub MenuItemLeft_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItemLeft.Click
        ' The left soft key's action depends on the tab shown.
        Select Case _currentIndex
            Case _musicIndex, _podcastIndex, _radioIndex
                ' Toggles the now-playing list between shown and hidden.
                If PrettyListMiddle.Visible Then NowPlayingListHide() Else NowPlayingListShow()
            Case _libraryIndex
                ' PreviousMenu is true only when the library builder actually went back a level.
                ' Only then do the breadcrumb, list and scroll position follow. The root crumb is
                ' never popped: a stack of 3 crumbs goes to 2, and a stack of 1 stays 1.
                If _lmb.PreviousMenu() Then
                    If _libraryBreadcrumb.Count > 1 Then _libraryBreadcrumb.Pop()
                    BreadcrumbLabelMain.SetBreadcrumbTextFromStack(_libraryBreadcrumb)
                    PrettyListMiddle.Items = _lmb.Items
                    ' Restores the scroll position saved when this level was left, or the top (0)
                    ' when none is stored.
                    PrettyListMiddle.ScrollPosition = If(_libraryScrollPosition.Count > 0, _libraryScrollPosition.Pop(), 0)
                End If
                ' Checked after every press, so the key greys out once the top level is reached.
                MenuItemLeft.Enabled = _lmb.CanGoPreviousMenu
            Case _settingsIndex
                ' Settings have two levels here: going back always lands on the section list and
                ' restores the single saved scroll position.
                If _smb.CanGoPreviousMenu Then
                    _smb.Location = SettingsMenuBuilder.SettingsLocation.Sections
                    If _settingsBreadcrumb.Count > 1 Then _settingsBreadcrumb.Pop()
                    BreadcrumbLabelMain.SetBreadcrumbTextFromStack(_settingsBreadcrumb)
                    PrettyListMiddle.Items = _smb.Items
                    PrettyListMiddle.ScrollPosition = _settingScrollPosition
                End If
                MenuItemLeft.Enabled = _smb.CanGoPreviousMenu
            Case _editorIndex
                ' In the editor the left key opens the organize form instead of going back.
                EditorOrganize()
        End Select
    End Sub

    ''' <summary>
    ''' The right soft key's menu is rebuilt as it opens, so enabled states are current.
    ''' </summary>
    Private Sub MenuItemRight_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItemRight.Popup
        UpdateBottomMenu()
    End Sub
#End Region

#Region "Control menu"
    Private Sub MenuItemControlPlay_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemControlPlay.Click
        ProcessButtonPress(ControlFunctions.Functions.Play)
    End Sub

    Private Sub MenuItemControlPause_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemControlPause.Click
        ProcessButtonPress(ControlFunctions.Functions.Pause)
    End Sub

    Private Sub MenuItemControlStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemControlStop.Click
        ProcessButtonPress(ControlFunctions.Functions.Stop)
    End Sub

    Private Sub MenuItemControlClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemControlClose.Click
        ' Close is sent as Unload.
        ProcessButtonPress(ControlFunctions.Functions.Unload)
    End Sub

    Private Sub MenuItemControlPrevious_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemControlPrevious.Click
        ProcessButtonPress(ControlFunctions.Functions.Previous)
    End Sub

    Private Sub MenuItemControlNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemControlNext.Click
        ProcessButtonPress(ControlFunctions.Functions.Next)
    End Sub

    Private Sub MenuItemControlRepeat_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemControlRepeat.Click
        ' Only the check mark changes here; nothing else is called.
        _menuItemControlRepeat.Checked = Not _menuItemControlRepeat.Checked
    End Sub

    Private Sub MenuItemControlShuffle_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemControlShuffle.Click
        ' The mark is flipped first, then ReshuffleCurrentPlaylist runs.
        _menuItemControlShuffle.Checked = Not _menuItemControlShuffle.Checked
        ReshuffleCurrentPlaylist()
    End Sub

    Private Sub MenuItemControlNextScene_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemControlNextScene.Click
        NextScene()
    End Sub

    Private Sub MenuItemControlSetVolume_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemControlSetVolume.Click
        ShowVolumeForm()
    End Sub

    ''' <summary>
    ''' Handles the dynamic Source items built in SetMenuControl. It finds the button by the item's
    ''' text under the same view-index limit, and stops at the first match, so of two buttons with
    ''' the same name only the first is reachable.
    ''' </summary>
    Private Sub MenuItemControlSourceItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        For Each b As BottomStripButton In _buttonStripItems
            If b.Name = CType(sender, MenuItem).Text AndAlso b.ViewIndexIndex <= _radioIndex Then
                ' Switches to the chosen tab, as a button press on the strip would.
                SetSlidingButtonStripIndex(b.ViewIndexIndex, True)
                Exit For
            End If
        Next
    End Sub
#End Region

#Region "Add to playlist menu"
    Private Sub MenuItemAddMusicFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemAddMusicFile.Click
        ' On the radio tab the item asks for a stream URL, elsewhere for a file, which matches the
        ' text SetMenuNowPlaying gave it.
        If _currentIndex = _radioIndex Then OpenURLIntoNowPlaying() Else OpenFileIntoNowPlaying()
    End Sub

    Private Sub MenuItemOpenPlaylistFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemOpenPlaylistFile.Click
        OpenPlaylistIntoNowPlaying()
    End Sub

    Private Sub MenuItemClearList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemClearList.Click
        ClearItemsInCurrentNowPlayingList()
    End Sub

    Private Sub MenuItemOpenInPlaylistEditor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemOpenInPlaylistEditor.Click
        ' Switches to the editor only when there is an active list and LoadIntoEditorPlaylist
        ' reports success. The editor cache is saved before the switch.
        Dim avpl As AVPLPlaylist = ActiveNowPlayingList()
        If avpl IsNot Nothing AndAlso LoadIntoEditorPlaylist(avpl) Then
            SaveNPCacheFiles(CacheSaveItems.Editor)
            SetSlidingButtonStripIndex(_editorIndex, True)
        End If
    End Sub
#End Region

#Region "Library menu"
    Private Sub MenuItemLibraryRefreshList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemLibraryRefreshList.Click
        LibraryRefreshList()
    End Sub

    Private Sub MenuItemLibraryRescanStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemLibraryRescanStart.Click
        LibraryRescanStart()
    End Sub

    Private Sub MenuItemLibraryRescanCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemLibraryRescanCancel.Click
        LibraryRescanCancel()
    End Sub

    Private Sub MenuItemLibraryUpdatePodcastsStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemLibraryUpdatePodcastsStart.Click
        _pcm.StartDownloadThread(True)
    End Sub

    Private Sub MenuItemLibraryUpdatePodcastsCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemLibraryUpdatePodcastsCancel.Click
        _pcm.CancelDownloadThread()
    End Sub
#End Region

#Region "Editor menu"
    Private Sub MenuItemEditorOpenPlaylistFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemEditorOpenPlaylistFile.Click
        ' A Nothing result leaves the editor's list as it is.
        Dim avpl As AVPLPlaylist = FileSelectionDialogs.GetPlaylistFile()
        If avpl IsNot Nothing Then LoadIntoEditorPlaylist(avpl)
    End Sub

    Private Sub MenuItemEditorOpenNP_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemEditorOpenNPMusic.Click, _menuItemEditorOpenNPPodcast.Click, _menuItemEditorOpenNPRadio.Click
        ' One handler for three items: the sender picks the source list, and any sender other than
        ' music or podcast loads radio.
        If sender Is _menuItemEditorOpenNPMusic Then
            LoadIntoEditorPlaylist(_musicPlaylist)
        ElseIf sender Is _menuItemEditorOpenNPPodcast Then
            LoadIntoEditorPlaylist(_podcastPlaylist)
        Else
            LoadIntoEditorPlaylist(_radioPlaylist)
        End If
    End Sub

    Private Sub MenuItemEditorSendTo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemEditorSendToNPMusic.Click, _menuItemEditorSendToNPPodcast.Click, _menuItemEditorSendToNPRadio.Click
        ' The reverse of the Open handler: the editor's list goes into the now-playing list picked
        ' by sender.
        If sender Is _menuItemEditorSendToNPMusic Then
            LoadFromEditorPlaylist(_musicPlaylist)
        ElseIf sender Is _menuItemEditorSendToNPPodcast Then
            LoadFromEditorPlaylist(_podcastPlaylist)
        Else
            LoadFromEditorPlaylist(_radioPlaylist)
        End If
    End Sub

    Private Sub MenuItemEditorSaveAs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemEditorSaveAs.Click
        EditorSaveAs()
    End Sub

    Private Sub MenuItemEditorSort_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemEditorSortAlphaL1.Click, _menuItemEditorSortAlphaL2.Click, _menuItemEditorSortType.Click, _menuItemEditorReverse.Click
        ' The else branch is the Reverse item, which reverses the entries in place.
        If sender Is _menuItemEditorSortAlphaL1 Then
            _editorPlaylist.SortByText()
        ElseIf sender Is _menuItemEditorSortAlphaL2 Then
            _editorPlaylist.SortBySubtext()
        ElseIf sender Is _menuItemEditorSortType Then
            _editorPlaylist.SortByType()
        Else
            _editorPlaylist.Entries.Reverse()
        End If
        ' The list is bound again so the view shows the new order, and the editor cache is saved,
        ' as after every change to the editor's list in this file.
        PrettyListMiddle.Items = _editorPlaylist
        SaveNPCacheFiles(CacheSaveItems.Editor)
    End Sub

    Private Sub MenuItemEditorAddFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemEditorAddFile.Click
        ' Nothing means no file was chosen; the list and the cache are then left alone.
        Dim entry As AVPLPlaylistEntry = FileSelectionDialogs.GetAudioFile(_db, "")
        If entry IsNot Nothing Then
            _editorPlaylist.Entries.Add(entry)
            PrettyListMiddle.Items = _editorPlaylist
            SaveNPCacheFiles(CacheSaveItems.Editor)
        End If
    End Sub

    Private Sub MenuItemEditorAddStream_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemEditorAddStream.Click
        Dim frm As New PlaylistEntryEditor
        frm.Database = _db
        ' The entry starts as a Stream, so the editor form opens for a stream address. On OK the
        ' entry as edited in the form is added.
        frm.PlaylistEntry = New AVPLPlaylistEntry With {.Type = AVPLPlaylistEntry.EntryType.Stream}
        frm.SetColors(Skin.FormForegroundColor, Skin.FormBackgroundColor, Skin.FormBackgroundColorTextBox)
        If frm.ShowDialog() = DialogResult.OK Then
            _editorPlaylist.Entries.Add(frm.PlaylistEntry)
            PrettyListMiddle.Items = _editorPlaylist
            SaveNPCacheFiles(CacheSaveItems.Editor)
        End If
    End Sub

    Private Sub MenuItemEditorClearList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemEditorClearList.Click
        ' The second button (No) is the default, so an accidental confirm keeps the list.
        If MessageBox.Show(GetLanguageString("EditorClearCurrentList"), "DalraLin", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            _editorPlaylist.Entries.Clear()
            PrettyListMiddle.Items = _editorPlaylist
            SaveNPCacheFiles(CacheSaveItems.Editor)
        End If
    End Sub

    ''' <summary>
    ''' Saves the editor's list as an AVPL file, under a name asked for, in the music folder.
    ''' </summary>
    Private Sub EditorSaveAs()
        Dim dlg As New GetStringDialog
        dlg.BackColor = Skin.FormBackgroundColor
        dlg.ForeColor = Skin.FormForegroundColor
        dlg.BackColorTextBox = Skin.FormBackgroundColorTextBox
        dlg.Label = GetLanguageString("EditorSaveAsName")
        ' A name that is empty after trimming is treated like Cancel.
        If dlg.ShowDialog() = DialogResult.OK AndAlso dlg.String.Trim.Length > 0 Then
            Dim name As String = dlg.String.Trim
            ' Example: "Road trip" becomes "Road trip.avpl", while "mix.AVPL" is kept as typed
            ' because the test ignores case.
            If Not name.EndsWith(".avpl", StringComparison.OrdinalIgnoreCase) Then name &= ".avpl"
            ' Saves to the first library scan path, or to the application's folder when no scan
            ' path is set.
            Dim folder As String = If(Settings.LibraryScanPaths.Count > 0, Settings.LibraryScanPaths(0), Settings.ApplicationPath)
            Try
                _editorPlaylist.SaveToFile(Path.Combine(folder, name))
            Catch ex As Exception
                ErrorLog.WriteToErrorLog("DalraLinMain.EditorSaveAs :: " & ex.ToString)
                MessageBox.Show(GetLanguageString("EditorSaveAsFailed") & " " & ex.Message, "DalraLin")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The editor's soft key: the list in PlaylistOrganize, and on OK in the order left there.
    ''' </summary>
    Private Sub EditorOrganize()
        ' The form gets the entries and gives back their hash codes in the new order.
        Dim frm As New PlaylistOrganize
        frm.SetColors(Skin.FormBackgroundColor, Skin.FormForegroundColor, Skin.FormForegroundInactiveColor)
        frm.SetListItemFromAVPL(_editorPlaylist)
        If frm.ShowDialog() = DialogResult.OK Then
            Dim ordered As New List(Of AVPLPlaylistEntry)
            ' For each hash, in the form's order, every entry with that hash code is collected.
            ' Only entries whose hash the form returns end up in the rebuilt list.
            For Each hash As Integer In frm.ListItemHashes
                For Each entry As AVPLPlaylistEntry In _editorPlaylist.Entries
                    If entry.GetHashCode = hash Then ordered.Add(entry)
                Next
            Next
            ' The new order replaces the old one inside the same playlist object.
            _editorPlaylist.Entries.Clear()
            _editorPlaylist.Entries.AddRange(ordered)
            PrettyListMiddle.Items = _editorPlaylist
            SaveNPCacheFiles(CacheSaveItems.Editor)
        End If
    End Sub
#End Region

#Region "Settings menu"
    ''' <summary>
    ''' Playback is unloaded first, then the engine is ended and started again, in that order.
    ''' </summary>
    Private Sub MenuItemSettingsResetAudioEngine_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemSettingsResetAudioEngine.Click
        ProcessButtonPress(ControlFunctions.Functions.Unload)
        _AudioEngine.EndAudioEngine()
        _AudioEngine.StartAudioEngine()
    End Sub

    Private Sub MenuItemSettingsResetLibraryItemUpdateStatus_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemSettingsResetLibraryItemUpdateStatus.Click
        ' Once the stored modify date of a file no longer matches the file's own (compared to the
        ' second), Monitor.ScanFile reads the file again on the next scan. This is done for audio
        ' files and playlists alike.
        _db.SetAllAudioFilesToMinimumModifyDate()
        _db.SetAllPlaylistFilesToMinimumModifyDate()
    End Sub

    ''' <summary>
    ''' Copies an INI file's Original twin back over it and reloads what reads it.
    ''' </summary>
    Private Sub MenuItemSettingsReset_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemSettingsResetSettingsFile.Click, _menuItemSettingsResetSchemaFile.Click, _
            _menuItemSettingsResetLibraryFile.Click, _menuItemSettingsResetEventsFile.Click, _menuItemSettingsResetPodcastsFile.Click, _menuItemSettingsResetRegExFile.Click, _
            _menuItemSettingsResetControlsFile.Click, _menuItemSettingsResetAllFiles.Click
        ' Reset All runs every branch below in turn, starting with the settings file.
        Dim all As Boolean = sender Is _menuItemSettingsResetAllFiles
        If all OrElse sender Is _menuItemSettingsResetSettingsFile Then
            ' The Original copy overwrites the live file (overwrite is True). The settings are
            ' then reloaded and the tabs shown are set from them.
            File.Copy(Settings.INISettingsOriginalPath, Settings.INISettingsPath, True)
            Settings.ReloadSettingsIni()
            SetVisibleTabs()
        End If
        If all OrElse sender Is _menuItemSettingsResetSchemaFile Then File.Copy(Settings.INISchemaOriginalPath, Settings.INISchemaPath, True)
        ' Either INI change makes the settings screen start again at its section list, with the
        ' breadcrumb cut back to its root.
        If all OrElse sender Is _menuItemSettingsResetSettingsFile OrElse sender Is _menuItemSettingsResetSchemaFile Then
            ' The settings screen shows the values again from its sections.
            _smb.ReloadSettingSchema()
            _smb.Location = SettingsMenuBuilder.SettingsLocation.Sections
            While _settingsBreadcrumb.Count > 1
                _settingsBreadcrumb.Pop()
            End While
            ' The screen is redrawn only when the settings tab is shown. Otherwise the reset state
            ' waits for the next visit. At the root the left key is disabled.
            If _currentIndex = _settingsIndex Then
                BreadcrumbLabelMain.SetBreadcrumbTextFromStack(_settingsBreadcrumb)
                PrettyListMiddle.Items = _smb.Items
                MenuItemLeft.Enabled = False
            End If
        End If
        If all OrElse sender Is _menuItemSettingsResetLibraryFile Then
            ' The library file is reset through the current builder, and then a new builder is
            ' made.
            _lmb.ResetLibraryINIFile()
            NewLibraryMenuBuilder()
        End If
        If all OrElse sender Is _menuItemSettingsResetEventsFile Then
            File.Copy(Settings.INIEventsOriginalPath, Settings.INIEventsPath, True)
            _em.ReloadEventsINI()
        End If
        ' The podcasts and regex files are only copied back; nothing that reads them is reloaded
        ' here.
        If all OrElse sender Is _menuItemSettingsResetPodcastsFile Then File.Copy(Settings.INIPodcastsOriginalPath, Settings.INIPodcastsPath, True)
        If all OrElse sender Is _menuItemSettingsResetRegExFile Then File.Copy(Settings.INIRegExOriginalPath, Settings.INIRegExPath, True)
        If all OrElse sender Is _menuItemSettingsResetControlsFile Then
            File.Copy(Settings.INIControlsOriginalPath, Settings.INIControlsPath, True)
            ' The controls are read from the restored file, then the playback states are refreshed
            ' on them.
            ControlContainerMain.LoadControlsFromINI()
            RefreshPlaybackStates()
        End If
    End Sub
#End Region

    Private Sub MenuItemExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _menuItemExit.Click
        ' The Exit item that FillMenu appends to every tab's menu.
        ExitApplication()
    End Sub

End Class
