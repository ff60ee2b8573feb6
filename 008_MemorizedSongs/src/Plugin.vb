Imports NorveTec.DalraLin.Library.Plugin
Imports NorveTec.DalraLin.Language

''' <summary>
''' Lists the songs in the memorized songs file, one level only. A tapped song opens in
''' MemorizedDetails over the list.
''' </summary>
Public Class Plugin
   Implements NorveTec.DalraLin.Library.Plugin.iLibraryPlugin

   Private _songs As New List(Of MemorizedItem)
   Private _noMenuProgression As Boolean = False

   Private _lang As LanguageReader = Nothing
   Private _col As New Colors

   ''' <summary>
   ''' There is no level above the list, so Back always leaves the plugin.
   ''' </summary>
   Public Function PreviousMenu() As Boolean Implements iLibraryPlugin.PreviousMenu
      Return False
   End Function

   ''' <summary>
   ''' A song's key opens its details; Items is then Nothing so the list shown stays. Any other key
   ''' (the first call passes "") rebuilds the list from the file. Always synchronous.
   ''' </summary>
   Public Function NextMenu(ByVal key As String) As Boolean Implements iLibraryPlugin.NextMenu
      _noMenuProgression = False
      For Each song As MemorizedItem In _songs
         If song.Key = key Then
            ShowDetails(song)
            _noMenuProgression = True
            Return True
         End If
      Next

      LoadSongs()
      Return True
   End Function

   Public ReadOnly Property Items() As iLibraryItem() Implements iLibraryPlugin.Items
      Get
         If _noMenuProgression = True Then
            Return Nothing
         End If
         Return _songs.ToArray
      End Get
   End Property

   Public Function GetRefreshListString() As String Implements iLibraryPlugin.GetRefreshListString
      Return String.Empty
   End Function

   Public Function RefreshListFromString(ByVal RefreshString As String) As iLibraryItem() Implements iLibraryPlugin.RefreshListFromString
      Return Nothing
   End Function

   Public Sub SetLanguageStrings(ByVal lang As NorveTec.DalraLin.Language.LanguageReader) Implements iLibraryPlugin.SetLanguageStrings
      _lang = lang
   End Sub

   Public Sub SetColors(ByVal col As Colors) Implements iLibraryPlugin.SetColors
      _col = col
   End Sub

   ''' <summary>
   ''' Returns an empty string until a language reader is set.
   ''' </summary>
   Private Function GetLanguageString(ByVal key As String) As String
      If _lang IsNot Nothing Then
         Return _lang.GetString(key)
      End If
      Return String.Empty
   End Function

   ''' <summary>
   ''' Nothing runs in the background, so there is nothing to cancel.
   ''' </summary>
   Public Sub CancelAsync() Implements iLibraryPlugin.CancelAsync
   End Sub

   ''' <summary>
   ''' The file's path as the program's Settings.MemorizedSongsPath gives it: "&lt;INSTALL&gt;"
   ''' stands for the program's folder, and a blank or missing value falls back to the default file.
   ''' </summary>
   Private Function MemorizedSongsPath() As String
      Dim ret As String = String.Empty
      Dim keyFound As Boolean = False
      RaiseEvent GetApplicationSetting("General", "MemorizedSongsPath", ret, keyFound)
      ret = ret.Trim.Replace("<INSTALL>", NorveTec.DalraLin.Settings.ApplicationPath)
      If ret.Length > 0 Then
         Return ret
      Else
         Return "\My Documents\DalraLin Memorized Songs.txt"
      End If
   End Function

   ''' <summary>
   ''' Reads the file MemorizedSongsList writes: Artist, Title, Station and Time lines, then a blank
   ''' line. Time is kept as written. A missing file gives an empty list.
   ''' </summary>
   Private Sub LoadSongs()
      _songs = New List(Of MemorizedItem)
      Dim filePath As String = MemorizedSongsPath()
      If System.IO.File.Exists(filePath) Then
         Dim sr As New System.IO.StreamReader(filePath)
         Try
            Dim song As New MemorizedItem
            Dim sTmp As String
            While sr.EndOfStream = False
               sTmp = sr.ReadLine.Trim
               If sTmp.Length > 0 Then
                  If String.Compare(Left(sTmp, 7), "Artist:", True) = 0 Then
                     song.Artist = Mid(sTmp, 8).Trim
                  ElseIf String.Compare(Left(sTmp, 6), "Title:", True) = 0 Then
                     song.Title = Mid(sTmp, 7).Trim
                  ElseIf String.Compare(Left(sTmp, 8), "Station:", True) = 0 Then
                     song.Station = Mid(sTmp, 9).Trim
                  ElseIf String.Compare(Left(sTmp, 5), "Time:", True) = 0 Then
                     song.Date = Mid(sTmp, 6).Trim
                  End If
               Else
                  ' A blank line ends a song.
                  If song.HasData Then _songs.Add(song)
                  song = New MemorizedItem
               End If
            End While
            If song.HasData Then _songs.Add(song)
         Finally
            sr.Close()
         End Try
      End If
   End Sub

   Private Sub ShowDetails(ByVal song As MemorizedItem)
      Dim details As New MemorizedDetails
      details.TextBoxArtist.Text = song.Artist
      details.TextBoxTitle.Text = song.Title
      details.TextBoxDate.Text = song.Date
      details.TextBoxStation.Text = song.Station
      details.LabelArtist.Text = GetLanguageString("MemorizedSongs_Artist")
      details.LabelTitle.Text = GetLanguageString("MemorizedSongs_Title")
      details.LabelDate.Text = GetLanguageString("MemorizedSongs_Date")
      details.LabelStation.Text = GetLanguageString("MemorizedSongs_Station")
      details.MenuItemSearch.Text = GetLanguageString("MemorizedSongs_SearchOnline")
      details.MenuItemClose.Text = GetLanguageString("Close")
      details.BackColor = _col.BackgroundColor
      details.Panel1.BackColor = _col.BackgroundColor
      details.ForeColor = _col.ForegroundColor
      For Each c As System.Windows.Forms.Control In details.Panel1.Controls
         c.ForeColor = _col.ForegroundColor
         If TypeOf c Is System.Windows.Forms.TextBox Then c.BackColor = _col.BackgroundTextboxColor
      Next
      ' Close returns here, to the list.
      details.ShowDialog()
   End Sub

   Public Event NextMenuAsyncCompleted As iLibraryPlugin.NextMenuAsyncCompletedEventHandler Implements iLibraryPlugin.NextMenuAsyncCompleted
   Public Event GetApplicationSetting As iLibraryPlugin.GetApplicationSettingEventHandler Implements iLibraryPlugin.GetApplicationSetting
End Class
