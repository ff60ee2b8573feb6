Partial Public Class DalraLinMain
    Inherits System.Windows.Forms.Form

#Region " Component Designer generated code "


    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TimerAfterLoad = New System.Windows.Forms.Timer()
        Me.MainMenuMain = New System.Windows.Forms.MainMenu()
        Me.MenuItemLeft = New System.Windows.Forms.MenuItem()
        Me.MenuItemRight = New System.Windows.Forms.MenuItem()
        Me.InputPanelMain = New Microsoft.WindowsCE.Forms.InputPanel(Me.components)
        Me.TimerOverlay = New System.Windows.Forms.Timer()
        Me.TimerTrackCounter = New System.Windows.Forms.Timer()
        Me.TimerStatusMessageFlip = New System.Windows.Forms.Timer()
        Me.TimerPlayAfterBriefDelay = New System.Windows.Forms.Timer()
        Me.TimerStreamRetry = New System.Windows.Forms.Timer()
        Me.TimerUpdateTrackPositionInDB = New System.Windows.Forms.Timer()
        Me.TimerClosing = New System.Windows.Forms.Timer()
        Me.TimerControlsButtonLongPress = New System.Windows.Forms.Timer()
        Me.TimerFwdRewind = New System.Windows.Forms.Timer()
        Me.SlidingButtonStripMain = New MobilePrettyGui.SlidingButtonStrip()
        Me.PrettyListMiddle = New MobilePrettyGui.PrettyList()
        Me.ControlContainerMain = New NorveTec.DalraLin.ControlManager.ControlContainer()
        Me.BreadcrumbLabelMain = New NorveTec.DalraLin.BreadcrumbLabel()
        Me.PlaybackLabelTop = New NorveTec.DalraLin.PlaybackLabel()
        Me.TimerStartFullScan = New System.Windows.Forms.Timer()
        Me.ContextMenuNowPlayingItem = New System.Windows.Forms.ContextMenu()
        Me.ContextMenuItemNowPlayingRemoveItem = New System.Windows.Forms.MenuItem()
        Me.ContextMenuItemNowPlayingRefreshStreamURLs = New System.Windows.Forms.MenuItem()
        Me.MenuItem1 = New System.Windows.Forms.MenuItem()
        Me.ContextMenuItemNowPlayingMoveUp = New System.Windows.Forms.MenuItem()
        Me.ContextMenuItemNowPlayingMoveDown = New System.Windows.Forms.MenuItem()
        Me.TimerStreamTitleFlip = New System.Windows.Forms.Timer()
        Me.TimerSeekSet = New System.Windows.Forms.Timer()
        Me.ContextMenuItemMoveUp = New System.Windows.Forms.MenuItem()
        Me.ContextMenuLibraryAVPLItem = New System.Windows.Forms.ContextMenu()
        Me.ContextMenuItemLibrarySendToMusic = New System.Windows.Forms.MenuItem()
        Me.ContextMenuItemLibrarySendToPodcast = New System.Windows.Forms.MenuItem()
        Me.ContextMenuItemLibrarySendToRadio = New System.Windows.Forms.MenuItem()
        Me.ContextMenuItemLibrarySendToEditor = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.ContextMenuItemLibraryIsFavorite = New System.Windows.Forms.MenuItem()
        Me.ContextMenuEditorItem = New System.Windows.Forms.ContextMenu()
        Me.ContextMenuItemEditorRemoveItem = New System.Windows.Forms.MenuItem()
        Me.MenuItem4 = New System.Windows.Forms.MenuItem()
        Me.ContextMenuItemEditorMoveUp = New System.Windows.Forms.MenuItem()
        Me.ContextMenuItemEditorMoveDown = New System.Windows.Forms.MenuItem()
        Me.TimerLongPressAnimation = New System.Windows.Forms.Timer()
        Me.ContextMenuLibraryPlaylistItem = New System.Windows.Forms.ContextMenu()
        Me.ContextMenuLibraryPlaylistItemIsFavorite = New System.Windows.Forms.MenuItem()
        Me.ContextMenuItemNowPlayingEditItem = New System.Windows.Forms.MenuItem()
        Me.SuspendLayout()
        '
        'TimerAfterLoad
        '
        Me.TimerAfterLoad.Interval = 10
        '
        'MainMenuMain
        '
        Me.MainMenuMain.MenuItems.Add(Me.MenuItemLeft)
        Me.MainMenuMain.MenuItems.Add(Me.MenuItemRight)
        '
        'MenuItemLeft
        '
        Me.MenuItemLeft.Text = ""
        '
        'MenuItemRight
        '
        Me.MenuItemRight.Text = ""
        '
        'TimerOverlay
        '
        Me.TimerOverlay.Interval = 5000
        '
        'TimerTrackCounter
        '
        Me.TimerTrackCounter.Interval = 1000
        '
        'TimerStatusMessageFlip
        '
        Me.TimerStatusMessageFlip.Interval = 5000
        '
        'TimerPlayAfterBriefDelay
        '
        Me.TimerPlayAfterBriefDelay.Interval = 250
        '
        'TimerStreamRetry
        '
        Me.TimerStreamRetry.Interval = 1000
        '
        'TimerUpdateTrackPositionInDB
        '
        Me.TimerUpdateTrackPositionInDB.Interval = 5000
        '
        'TimerClosing
        '
        Me.TimerClosing.Interval = 250
        '
        'TimerControlsButtonLongPress
        '
        Me.TimerControlsButtonLongPress.Interval = 1000
        '
        'SlidingButtonStripMain
        '
        Me.SlidingButtonStripMain.BackColor = System.Drawing.Color.Black
        Me.SlidingButtonStripMain.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.SlidingButtonStripMain.ForeColor = System.Drawing.Color.White
        Me.SlidingButtonStripMain.Location = New System.Drawing.Point(0, 218)
        Me.SlidingButtonStripMain.Name = "SlidingButtonStripMain"
        Me.SlidingButtonStripMain.Size = New System.Drawing.Size(240, 50)
        Me.SlidingButtonStripMain.TabIndex = 8
        '
        'PrettyListMiddle
        '
        Me.PrettyListMiddle.BackColor = System.Drawing.Color.Black
        Me.PrettyListMiddle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrettyListMiddle.Enabled = False
        Me.PrettyListMiddle.ForeColor = System.Drawing.Color.White
        Me.PrettyListMiddle.Location = New System.Drawing.Point(0, 110)
        Me.PrettyListMiddle.Name = "PrettyListMiddle"
        Me.PrettyListMiddle.Size = New System.Drawing.Size(240, 158)
        Me.PrettyListMiddle.TabIndex = 5
        Me.PrettyListMiddle.Visible = False
        '
        'ControlContainerMain
        '
        Me.ControlContainerMain.BackColor = System.Drawing.Color.Black
        Me.ControlContainerMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ControlContainerMain.Enabled = False
        Me.ControlContainerMain.ForeColor = System.Drawing.Color.White
        Me.ControlContainerMain.Location = New System.Drawing.Point(0, 110)
        Me.ControlContainerMain.Name = "ControlContainerMain"
        Me.ControlContainerMain.Size = New System.Drawing.Size(240, 158)
        Me.ControlContainerMain.TabIndex = 13
        Me.ControlContainerMain.Visible = False
        '
        'BreadcrumbLabelMain
        '
        Me.BreadcrumbLabelMain.BackColor = System.Drawing.Color.Navy
        Me.BreadcrumbLabelMain.Dock = System.Windows.Forms.DockStyle.Top
        Me.BreadcrumbLabelMain.Enabled = False
        Me.BreadcrumbLabelMain.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.BreadcrumbLabelMain.ForeColor = System.Drawing.Color.Yellow
        Me.BreadcrumbLabelMain.Location = New System.Drawing.Point(0, 98)
        Me.BreadcrumbLabelMain.Name = "BreadcrumbLabelMain"
        Me.BreadcrumbLabelMain.Size = New System.Drawing.Size(240, 12)
        Me.BreadcrumbLabelMain.TabIndex = 15
        Me.BreadcrumbLabelMain.Visible = False
        '
        'PlaybackLabelTop
        '
        Me.PlaybackLabelTop.BackColor = System.Drawing.Color.Black
        Me.PlaybackLabelTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.PlaybackLabelTop.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.PlaybackLabelTop.ForeColor = System.Drawing.Color.White
        Me.PlaybackLabelTop.Location = New System.Drawing.Point(0, 0)
        Me.PlaybackLabelTop.Name = "PlaybackLabelTop"
        Me.PlaybackLabelTop.Size = New System.Drawing.Size(240, 98)
        Me.PlaybackLabelTop.TabIndex = 14
        '
        'TimerStartFullScan
        '
        Me.TimerStartFullScan.Interval = 5000
        '
        'ContextMenuNowPlayingItem
        '
        Me.ContextMenuNowPlayingItem.MenuItems.Add(Me.ContextMenuItemNowPlayingEditItem)
        Me.ContextMenuNowPlayingItem.MenuItems.Add(Me.ContextMenuItemNowPlayingRemoveItem)
        Me.ContextMenuNowPlayingItem.MenuItems.Add(Me.ContextMenuItemNowPlayingRefreshStreamURLs)
        Me.ContextMenuNowPlayingItem.MenuItems.Add(Me.MenuItem1)
        Me.ContextMenuNowPlayingItem.MenuItems.Add(Me.ContextMenuItemNowPlayingMoveUp)
        Me.ContextMenuNowPlayingItem.MenuItems.Add(Me.ContextMenuItemNowPlayingMoveDown)
        '
        'ContextMenuItemNowPlayingRemoveItem
        '
        Me.ContextMenuItemNowPlayingRemoveItem.Text = ""
        '
        'ContextMenuItemNowPlayingRefreshStreamURLs
        '
        Me.ContextMenuItemNowPlayingRefreshStreamURLs.Text = ""
        '
        'MenuItem1
        '
        Me.MenuItem1.Text = "-"
        '
        'ContextMenuItemNowPlayingMoveUp
        '
        Me.ContextMenuItemNowPlayingMoveUp.Text = ""
        '
        'ContextMenuItemNowPlayingMoveDown
        '
        Me.ContextMenuItemNowPlayingMoveDown.Text = ""
        '
        'TimerStreamTitleFlip
        '
        Me.TimerStreamTitleFlip.Interval = 5000
        '
        'TimerSeekSet
        '
        Me.TimerSeekSet.Interval = 333
        '
        'ContextMenuItemMoveUp
        '
        Me.ContextMenuItemMoveUp.Text = ""
        '
        'ContextMenuLibraryAVPLItem
        '
        Me.ContextMenuLibraryAVPLItem.MenuItems.Add(Me.ContextMenuItemLibrarySendToMusic)
        Me.ContextMenuLibraryAVPLItem.MenuItems.Add(Me.ContextMenuItemLibrarySendToPodcast)
        Me.ContextMenuLibraryAVPLItem.MenuItems.Add(Me.ContextMenuItemLibrarySendToRadio)
        Me.ContextMenuLibraryAVPLItem.MenuItems.Add(Me.ContextMenuItemLibrarySendToEditor)
        Me.ContextMenuLibraryAVPLItem.MenuItems.Add(Me.MenuItem2)
        Me.ContextMenuLibraryAVPLItem.MenuItems.Add(Me.ContextMenuItemLibraryIsFavorite)
        '
        'ContextMenuItemLibrarySendToMusic
        '
        Me.ContextMenuItemLibrarySendToMusic.Text = " "
        '
        'ContextMenuItemLibrarySendToPodcast
        '
        Me.ContextMenuItemLibrarySendToPodcast.Text = " "
        '
        'ContextMenuItemLibrarySendToRadio
        '
        Me.ContextMenuItemLibrarySendToRadio.Text = " "
        '
        'ContextMenuItemLibrarySendToEditor
        '
        Me.ContextMenuItemLibrarySendToEditor.Text = " "
        '
        'MenuItem2
        '
        Me.MenuItem2.Text = "-"
        '
        'ContextMenuItemLibraryIsFavorite
        '
        Me.ContextMenuItemLibraryIsFavorite.Text = ""
        '
        'ContextMenuEditorItem
        '
        Me.ContextMenuEditorItem.MenuItems.Add(Me.ContextMenuItemEditorRemoveItem)
        Me.ContextMenuEditorItem.MenuItems.Add(Me.MenuItem4)
        Me.ContextMenuEditorItem.MenuItems.Add(Me.ContextMenuItemEditorMoveUp)
        Me.ContextMenuEditorItem.MenuItems.Add(Me.ContextMenuItemEditorMoveDown)
        '
        'ContextMenuItemEditorRemoveItem
        '
        Me.ContextMenuItemEditorRemoveItem.Text = ""
        '
        'MenuItem4
        '
        Me.MenuItem4.Text = "-"
        '
        'ContextMenuItemEditorMoveUp
        '
        Me.ContextMenuItemEditorMoveUp.Text = ""
        '
        'ContextMenuItemEditorMoveDown
        '
        Me.ContextMenuItemEditorMoveDown.Text = ""
        '
        'TimerLongPressAnimation
        '
        Me.TimerLongPressAnimation.Interval = 20
        '
        'ContextMenuLibraryPlaylistItem
        '
        Me.ContextMenuLibraryPlaylistItem.MenuItems.Add(Me.ContextMenuLibraryPlaylistItemIsFavorite)
        '
        'ContextMenuLibraryPlaylistItemIsFavorite
        '
        Me.ContextMenuLibraryPlaylistItemIsFavorite.Text = " "
        '
        'ContextMenuItemNowPlayingEditItem
        '
        Me.ContextMenuItemNowPlayingEditItem.Text = ""
        '
        'DalraLinMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.SlidingButtonStripMain)
        Me.Controls.Add(Me.ControlContainerMain)
        Me.Controls.Add(Me.PrettyListMiddle)
        Me.Controls.Add(Me.BreadcrumbLabelMain)
        Me.Controls.Add(Me.PlaybackLabelTop)
        Me.ForeColor = System.Drawing.Color.White
        Me.Menu = Me.MainMenuMain
        Me.Name = "DalraLinMain"
        Me.Text = "DalraLin"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
