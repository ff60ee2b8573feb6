<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PlaylistEntryEditor
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private mainMenu1 As System.Windows.Forms.MainMenu

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItemOK = New System.Windows.Forms.MenuItem
        Me.MenuItemCancel = New System.Windows.Forms.MenuItem
        Me.PanelFile = New System.Windows.Forms.Panel
        Me.LabelFilePath = New System.Windows.Forms.Label
        Me.TextBoxFilePath = New System.Windows.Forms.TextBox
        Me.WP7ButtonBrowse = New MobilePrettyGui.WP7Button
        Me.LabelTitle = New System.Windows.Forms.Label
        Me.TextBoxTitle = New System.Windows.Forms.TextBox
        Me.LabelArtist = New System.Windows.Forms.Label
        Me.TextBoxArtist = New System.Windows.Forms.TextBox
        Me.LabelAlbumArtist = New System.Windows.Forms.Label
        Me.TextBoxAlbumArtist = New System.Windows.Forms.TextBox
        Me.LabelAlbum = New System.Windows.Forms.Label
        Me.TextBoxAlbum = New System.Windows.Forms.TextBox
        Me.LabelGenre = New System.Windows.Forms.Label
        Me.TextBoxGenre = New System.Windows.Forms.TextBox
        Me.PanelStream = New System.Windows.Forms.Panel
        Me.LabelStreamTitle = New System.Windows.Forms.Label
        Me.TextBoxStreamTitle = New System.Windows.Forms.TextBox
        Me.LabelStreamSubtitle = New System.Windows.Forms.Label
        Me.TextBoxStreamSubtitle = New System.Windows.Forms.TextBox
        Me.LabelStreamPlaylistURL = New System.Windows.Forms.Label
        Me.TextBoxStreamPlaylistURL = New System.Windows.Forms.TextBox
        Me.LabelStreamURLs = New System.Windows.Forms.Label
        Me.TextBoxStreamURLs = New System.Windows.Forms.TextBox
        Me.PanelPushUp = New System.Windows.Forms.Panel
        Me.InputPanelMain = New Microsoft.WindowsCE.Forms.InputPanel(Me.components)
        Me.PanelFile.SuspendLayout()
        Me.PanelStream.SuspendLayout()
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.MenuItemOK)
        Me.mainMenu1.MenuItems.Add(Me.MenuItemCancel)
        '
        'MenuItemOK
        '
        Me.MenuItemOK.Text = "OK"
        '
        'MenuItemCancel
        '
        Me.MenuItemCancel.Text = "Cancel"
        '
        'PanelFile
        '
        Me.PanelFile.Controls.Add(Me.LabelFilePath)
        Me.PanelFile.Controls.Add(Me.TextBoxFilePath)
        Me.PanelFile.Controls.Add(Me.WP7ButtonBrowse)
        Me.PanelFile.Controls.Add(Me.LabelTitle)
        Me.PanelFile.Controls.Add(Me.TextBoxTitle)
        Me.PanelFile.Controls.Add(Me.LabelArtist)
        Me.PanelFile.Controls.Add(Me.TextBoxArtist)
        Me.PanelFile.Controls.Add(Me.LabelAlbumArtist)
        Me.PanelFile.Controls.Add(Me.TextBoxAlbumArtist)
        Me.PanelFile.Controls.Add(Me.LabelAlbum)
        Me.PanelFile.Controls.Add(Me.TextBoxAlbum)
        Me.PanelFile.Controls.Add(Me.LabelGenre)
        Me.PanelFile.Controls.Add(Me.TextBoxGenre)
        Me.PanelFile.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelFile.Location = New System.Drawing.Point(0, 0)
        Me.PanelFile.Name = "PanelFile"
        Me.PanelFile.Size = New System.Drawing.Size(240, 242)
        '
        'LabelFilePath
        '
        Me.LabelFilePath.Location = New System.Drawing.Point(3, 2)
        Me.LabelFilePath.Name = "LabelFilePath"
        Me.LabelFilePath.Size = New System.Drawing.Size(234, 16)
        Me.LabelFilePath.Text = "File"
        '
        'TextBoxFilePath
        '
        Me.TextBoxFilePath.Location = New System.Drawing.Point(3, 18)
        Me.TextBoxFilePath.Name = "TextBoxFilePath"
        Me.TextBoxFilePath.Size = New System.Drawing.Size(164, 21)
        Me.TextBoxFilePath.TabIndex = 0
        '
        'WP7ButtonBrowse
        '
        Me.WP7ButtonBrowse.Location = New System.Drawing.Point(170, 14)
        Me.WP7ButtonBrowse.Name = "WP7ButtonBrowse"
        Me.WP7ButtonBrowse.Size = New System.Drawing.Size(67, 28)
        Me.WP7ButtonBrowse.TabIndex = 1
        Me.WP7ButtonBrowse.Text = "..."
        '
        'LabelTitle
        '
        Me.LabelTitle.Location = New System.Drawing.Point(3, 42)
        Me.LabelTitle.Name = "LabelTitle"
        Me.LabelTitle.Size = New System.Drawing.Size(234, 16)
        Me.LabelTitle.Text = "Title"
        '
        'TextBoxTitle
        '
        Me.TextBoxTitle.Location = New System.Drawing.Point(3, 58)
        Me.TextBoxTitle.Name = "TextBoxTitle"
        Me.TextBoxTitle.Size = New System.Drawing.Size(234, 21)
        Me.TextBoxTitle.TabIndex = 2
        '
        'LabelArtist
        '
        Me.LabelArtist.Location = New System.Drawing.Point(3, 82)
        Me.LabelArtist.Name = "LabelArtist"
        Me.LabelArtist.Size = New System.Drawing.Size(234, 16)
        Me.LabelArtist.Text = "Artist"
        '
        'TextBoxArtist
        '
        Me.TextBoxArtist.Location = New System.Drawing.Point(3, 98)
        Me.TextBoxArtist.Name = "TextBoxArtist"
        Me.TextBoxArtist.Size = New System.Drawing.Size(234, 21)
        Me.TextBoxArtist.TabIndex = 3
        '
        'LabelAlbumArtist
        '
        Me.LabelAlbumArtist.Location = New System.Drawing.Point(3, 122)
        Me.LabelAlbumArtist.Name = "LabelAlbumArtist"
        Me.LabelAlbumArtist.Size = New System.Drawing.Size(234, 16)
        Me.LabelAlbumArtist.Text = "Album artist"
        '
        'TextBoxAlbumArtist
        '
        Me.TextBoxAlbumArtist.Location = New System.Drawing.Point(3, 138)
        Me.TextBoxAlbumArtist.Name = "TextBoxAlbumArtist"
        Me.TextBoxAlbumArtist.Size = New System.Drawing.Size(234, 21)
        Me.TextBoxAlbumArtist.TabIndex = 4
        '
        'LabelAlbum
        '
        Me.LabelAlbum.Location = New System.Drawing.Point(3, 162)
        Me.LabelAlbum.Name = "LabelAlbum"
        Me.LabelAlbum.Size = New System.Drawing.Size(234, 16)
        Me.LabelAlbum.Text = "Album"
        '
        'TextBoxAlbum
        '
        Me.TextBoxAlbum.Location = New System.Drawing.Point(3, 178)
        Me.TextBoxAlbum.Name = "TextBoxAlbum"
        Me.TextBoxAlbum.Size = New System.Drawing.Size(234, 21)
        Me.TextBoxAlbum.TabIndex = 5
        '
        'LabelGenre
        '
        Me.LabelGenre.Location = New System.Drawing.Point(3, 202)
        Me.LabelGenre.Name = "LabelGenre"
        Me.LabelGenre.Size = New System.Drawing.Size(234, 16)
        Me.LabelGenre.Text = "Genre"
        '
        'TextBoxGenre
        '
        Me.TextBoxGenre.Location = New System.Drawing.Point(3, 218)
        Me.TextBoxGenre.Name = "TextBoxGenre"
        Me.TextBoxGenre.Size = New System.Drawing.Size(234, 21)
        Me.TextBoxGenre.TabIndex = 6
        '
        'PanelStream
        '
        Me.PanelStream.Controls.Add(Me.LabelStreamTitle)
        Me.PanelStream.Controls.Add(Me.TextBoxStreamTitle)
        Me.PanelStream.Controls.Add(Me.LabelStreamSubtitle)
        Me.PanelStream.Controls.Add(Me.TextBoxStreamSubtitle)
        Me.PanelStream.Controls.Add(Me.LabelStreamPlaylistURL)
        Me.PanelStream.Controls.Add(Me.TextBoxStreamPlaylistURL)
        Me.PanelStream.Controls.Add(Me.LabelStreamURLs)
        Me.PanelStream.Controls.Add(Me.TextBoxStreamURLs)
        Me.PanelStream.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelStream.Location = New System.Drawing.Point(0, 242)
        Me.PanelStream.Name = "PanelStream"
        Me.PanelStream.Size = New System.Drawing.Size(240, 222)
        '
        'LabelStreamTitle
        '
        Me.LabelStreamTitle.Location = New System.Drawing.Point(3, 2)
        Me.LabelStreamTitle.Name = "LabelStreamTitle"
        Me.LabelStreamTitle.Size = New System.Drawing.Size(234, 16)
        Me.LabelStreamTitle.Text = "Title"
        '
        'TextBoxStreamTitle
        '
        Me.TextBoxStreamTitle.Location = New System.Drawing.Point(3, 18)
        Me.TextBoxStreamTitle.Name = "TextBoxStreamTitle"
        Me.TextBoxStreamTitle.Size = New System.Drawing.Size(234, 21)
        Me.TextBoxStreamTitle.TabIndex = 0
        '
        'LabelStreamSubtitle
        '
        Me.LabelStreamSubtitle.Location = New System.Drawing.Point(3, 42)
        Me.LabelStreamSubtitle.Name = "LabelStreamSubtitle"
        Me.LabelStreamSubtitle.Size = New System.Drawing.Size(234, 16)
        Me.LabelStreamSubtitle.Text = "Subtitle"
        '
        'TextBoxStreamSubtitle
        '
        Me.TextBoxStreamSubtitle.Location = New System.Drawing.Point(3, 58)
        Me.TextBoxStreamSubtitle.Name = "TextBoxStreamSubtitle"
        Me.TextBoxStreamSubtitle.Size = New System.Drawing.Size(234, 21)
        Me.TextBoxStreamSubtitle.TabIndex = 1
        '
        'LabelStreamPlaylistURL
        '
        Me.LabelStreamPlaylistURL.Location = New System.Drawing.Point(3, 82)
        Me.LabelStreamPlaylistURL.Name = "LabelStreamPlaylistURL"
        Me.LabelStreamPlaylistURL.Size = New System.Drawing.Size(234, 16)
        Me.LabelStreamPlaylistURL.Text = "Playlist (PLS) URL"
        '
        'TextBoxStreamPlaylistURL
        '
        Me.TextBoxStreamPlaylistURL.Location = New System.Drawing.Point(3, 98)
        Me.TextBoxStreamPlaylistURL.Name = "TextBoxStreamPlaylistURL"
        Me.TextBoxStreamPlaylistURL.Size = New System.Drawing.Size(234, 21)
        Me.TextBoxStreamPlaylistURL.TabIndex = 2
        '
        'LabelStreamURLs
        '
        Me.LabelStreamURLs.Location = New System.Drawing.Point(3, 122)
        Me.LabelStreamURLs.Name = "LabelStreamURLs"
        Me.LabelStreamURLs.Size = New System.Drawing.Size(234, 16)
        Me.LabelStreamURLs.Text = "Stream URLs"
        '
        'TextBoxStreamURLs
        '
        Me.TextBoxStreamURLs.AcceptsReturn = True
        Me.TextBoxStreamURLs.Location = New System.Drawing.Point(3, 138)
        Me.TextBoxStreamURLs.Multiline = True
        Me.TextBoxStreamURLs.Name = "TextBoxStreamURLs"
        Me.TextBoxStreamURLs.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxStreamURLs.Size = New System.Drawing.Size(234, 80)
        Me.TextBoxStreamURLs.TabIndex = 3
        Me.TextBoxStreamURLs.WordWrap = False
        '
        'PanelPushUp
        '
        Me.PanelPushUp.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelPushUp.Location = New System.Drawing.Point(0, 268)
        Me.PanelPushUp.Name = "PanelPushUp"
        Me.PanelPushUp.Size = New System.Drawing.Size(240, 0)
        '
        'PlaylistEntryEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.ControlBox = False
        Me.Controls.Add(Me.PanelStream)
        Me.Controls.Add(Me.PanelFile)
        Me.Controls.Add(Me.PanelPushUp)
        Me.Menu = Me.mainMenu1
        Me.Name = "PlaylistEntryEditor"
        Me.Text = "DalraLin"
        Me.PanelFile.ResumeLayout(False)
        Me.PanelStream.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MenuItemOK As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemCancel As System.Windows.Forms.MenuItem
    Friend WithEvents PanelFile As System.Windows.Forms.Panel
    Friend WithEvents LabelFilePath As System.Windows.Forms.Label
    Friend WithEvents TextBoxFilePath As System.Windows.Forms.TextBox
    Friend WithEvents WP7ButtonBrowse As MobilePrettyGui.WP7Button
    Friend WithEvents LabelTitle As System.Windows.Forms.Label
    Friend WithEvents TextBoxTitle As System.Windows.Forms.TextBox
    Friend WithEvents LabelArtist As System.Windows.Forms.Label
    Friend WithEvents TextBoxArtist As System.Windows.Forms.TextBox
    Friend WithEvents LabelAlbumArtist As System.Windows.Forms.Label
    Friend WithEvents TextBoxAlbumArtist As System.Windows.Forms.TextBox
    Friend WithEvents LabelAlbum As System.Windows.Forms.Label
    Friend WithEvents TextBoxAlbum As System.Windows.Forms.TextBox
    Friend WithEvents LabelGenre As System.Windows.Forms.Label
    Friend WithEvents TextBoxGenre As System.Windows.Forms.TextBox
    Friend WithEvents PanelStream As System.Windows.Forms.Panel
    Friend WithEvents LabelStreamTitle As System.Windows.Forms.Label
    Friend WithEvents TextBoxStreamTitle As System.Windows.Forms.TextBox
    Friend WithEvents LabelStreamSubtitle As System.Windows.Forms.Label
    Friend WithEvents TextBoxStreamSubtitle As System.Windows.Forms.TextBox
    Friend WithEvents LabelStreamPlaylistURL As System.Windows.Forms.Label
    Friend WithEvents TextBoxStreamPlaylistURL As System.Windows.Forms.TextBox
    Friend WithEvents LabelStreamURLs As System.Windows.Forms.Label
    Friend WithEvents TextBoxStreamURLs As System.Windows.Forms.TextBox
    Friend WithEvents PanelPushUp As System.Windows.Forms.Panel
    Friend WithEvents InputPanelMain As Microsoft.WindowsCE.Forms.InputPanel
End Class
