Imports NorveTec.DalraLin.Playlists

''' <summary>
''' Edits what a playlist entry holds for its type: a file's path and tags, or a stream's title,
''' subtitle, playlist (PLS) URL and stream URLs, one a line. The form works on a copy: read
''' PlaylistEntry after it closes with DialogResult.OK; Cancel leaves the given entry as it was.
''' </summary>
Public Class PlaylistEntryEditor
    Private _entry As New AVPLPlaylistEntry

    Public Sub New()
        InitializeComponent()
        ' Sizes the spacer for a keyboard already open, since EnabledChanged only fires on later
        ' changes.
        InputPanelMain_EnabledChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The library the Browse button looks a chosen file up in, for its tags.
    ''' </summary>
    Public Property Database() As DalraLinDB

    Public Property PlaylistEntry() As AVPLPlaylistEntry
        Get
            Return _entry
        End Get
        Set(ByVal value As AVPLPlaylistEntry)
            _entry = New AVPLPlaylistEntry(value)
            PanelFile.Visible = _entry.IsFile
            PanelStream.Visible = _entry.IsStream
            ShowFileTags(_entry)
            TextBoxStreamTitle.Text = _entry.StreamTitle
            TextBoxStreamSubtitle.Text = _entry.StreamSubtitle
            TextBoxStreamPlaylistURL.Text = _entry.StreamPlaylistUrlString
            Dim urls As New List(Of String)
            For Each url As Uri In _entry.StreamURLs
                urls.Add(url.ToString)
            Next
            TextBoxStreamURLs.Text = String.Join(ControlChars.CrLf, urls.ToArray)
        End Set
    End Property

    ''' <summary>
    ''' The labels and the form take back and fore; the text boxes take backTextBox behind fore.
    ''' </summary>
    Public Sub SetColors(ByVal fore As Color, ByVal back As Color, ByVal backTextBox As Color)
        Me.ForeColor = fore
        Me.BackColor = back
        For Each p As Panel In New Panel() {PanelFile, PanelStream, PanelPushUp}
            p.BackColor = back
            For Each c As Control In p.Controls
                c.ForeColor = fore
                c.BackColor = If(TypeOf c Is TextBox, backTextBox, back)
            Next
        Next
    End Sub

    Private Sub PlaylistEntryEditor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        MenuItemOK.Text = GetLanguageString("OK")
        MenuItemCancel.Text = GetLanguageString("Cancel")
        WP7ButtonBrowse.Text = GetLanguageString("PlaylistEntryBrowse")
        LabelFilePath.Text = GetLanguageString("PlaylistEntryFilePath")
        LabelTitle.Text = GetLanguageString("PlaylistEntryTitle")
        LabelArtist.Text = GetLanguageString("PlaylistEntryArtist")
        LabelAlbumArtist.Text = GetLanguageString("PlaylistEntryAlbumArtist")
        LabelAlbum.Text = GetLanguageString("PlaylistEntryAlbum")
        LabelGenre.Text = GetLanguageString("PlaylistEntryGenre")
        LabelStreamTitle.Text = GetLanguageString("PlaylistEntryStreamTitle")
        LabelStreamSubtitle.Text = GetLanguageString("PlaylistEntryStreamSubtitle")
        LabelStreamPlaylistURL.Text = GetLanguageString("PlaylistEntryStreamPlaylistURL")
        LabelStreamURLs.Text = GetLanguageString("PlaylistEntryStreamURLs")
    End Sub

    Private Sub ShowFileTags(ByVal entry As AVPLPlaylistEntry)
        TextBoxFilePath.Text = entry.FilePath
        TextBoxTitle.Text = entry.Title
        TextBoxArtist.Text = entry.Artist
        TextBoxAlbumArtist.Text = entry.AlbumArtist
        TextBoxAlbum.Text = entry.Album
        TextBoxGenre.Text = entry.Genre
    End Sub

    ''' <summary>
    ''' Picks another file; its path and the tags the library holds for it replace the fields.
    ''' </summary>
    Private Sub WP7ButtonBrowse_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WP7ButtonBrowse.MouseUp
        Dim chosen As AVPLPlaylistEntry = FileSelectionDialogs.GetAudioFile(Database, "")
        If chosen IsNot Nothing Then ShowFileTags(chosen)
    End Sub

    ''' <summary>
    ''' A URL that is not absolute keeps the form open with a message.
    ''' </summary>
    Private Sub MenuItemOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItemOK.Click
        If _entry.IsFile Then
            _entry.FilePath = TextBoxFilePath.Text.Trim
            _entry.Title = TextBoxTitle.Text.Trim
            _entry.Artist = TextBoxArtist.Text.Trim
            _entry.AlbumArtist = TextBoxAlbumArtist.Text.Trim
            _entry.Album = TextBoxAlbum.Text.Trim
            _entry.Genre = TextBoxGenre.Text.Trim
        ElseIf _entry.IsStream Then
            Try
                Dim urls As New List(Of Uri)
                For Each line As String In TextBoxStreamURLs.Text.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                    If line.Trim.Length > 0 Then urls.Add(New Uri(line.Trim))
                Next
                _entry.StreamPlaylistUrlString = TextBoxStreamPlaylistURL.Text.Trim
                _entry.StreamURLs = urls
            Catch ex As UriFormatException
                MessageBox.Show(GetLanguageString("PlaylistEntryInvalidURL") & " " & ex.Message, "DalraLin", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
                Return
            End Try
            _entry.StreamTitle = TextBoxStreamTitle.Text.Trim
            _entry.StreamSubtitle = TextBoxStreamSubtitle.Text.Trim
        End If
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub MenuItemCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItemCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub InputPanelMain_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InputPanelMain.EnabledChanged
        If InputPanelMain.Enabled Then
            ' The spacer docked at the bottom takes the keyboard's height, so the fields can be
            ' scrolled above it.
            PanelPushUp.Height = InputPanelMain.Bounds.Height
        Else
            PanelPushUp.Height = 0
        End If
    End Sub

End Class
