Imports System.IO
Imports System.Reflection
Imports NorveTec.Ini
Imports NorveTec.DalraLin.Playlists

''' <summary>
''' Every property reads one shared in-memory copy of Settings.ini, loaded on first use by
''' whichever getter runs first. Values held in Static locals are read once per process and are
''' not refreshed by a later ReloadSettingsIni; the other getters re-read the in-memory file on
''' every call.
''' </summary>
Public Module Settings
    Public Enum AudioFileType
        WAV
        MP3
        OGG
        WMA
        FLAC
    End Enum

    Public Enum PlaylistFileType
        AVPL
        M3U
        PLS
    End Enum

    ''' <summary>
    ''' This stays Nothing until the first getter or ReloadSettingsIni loads it. SaveSettings
    ''' writes it only once it is loaded.
    ''' </summary>
    Private iniSettingsFile As Ini.File = Nothing
    ''' <summary>
    ''' These start True so the first read of each list builds it.
    ''' </summary>
    Private reloadScanPath As Boolean = True
    Private reloadExcludePath As Boolean = True

#Region "Default Paths"

    ''' <summary>
    ''' This is the directory of the executing assembly's CodeBase, recomputed on every call.
    ''' Every other path in this module is built from it.
    ''' </summary>
    Public ReadOnly Property ApplicationPath() As String
        Get
            Return Path.GetDirectoryName(New Uri([Assembly].GetExecutingAssembly().GetName().CodeBase).LocalPath)
        End Get
    End Property

    Public ReadOnly Property SQLCECab() As String
        Get
            Return String.Concat(ApplicationPath, "\sqlce.ppc.wce5.armv4i.CAB")
        End Get
    End Property

    ''' <summary>
    ''' Each INI path has a twin under INI\Original. ReloadSettingsIni uses the Settings pair to
    ''' add keys missing from the user file.
    ''' </summary>
    Public ReadOnly Property INIRegExPath() As String
        Get
            Return String.Concat(ApplicationPath, "\INI\RegEx.ini")
        End Get
    End Property

    Public ReadOnly Property INIRegExOriginalPath() As String
        Get
            Return String.Concat(ApplicationPath, "\INI\Original\RegEx.ini")
        End Get
    End Property

    Public ReadOnly Property INILibraryPath() As String
        Get
            Return String.Concat(ApplicationPath, "\INI\Library.ini")
        End Get
    End Property

    Public ReadOnly Property INILibraryOriginalPath() As String
        Get
            Return String.Concat(ApplicationPath, "\INI\Original\Library.ini")
        End Get
    End Property

    Public ReadOnly Property INISettingsPath() As String
        Get
            Return String.Concat(ApplicationPath, "\INI\Settings.ini")
        End Get
    End Property

    Public ReadOnly Property INISettingsOriginalPath() As String
        Get
            Return String.Concat(ApplicationPath, "\INI\Original\Settings.ini")
        End Get
    End Property

    Public ReadOnly Property INISchemaPath() As String
        Get
            Return String.Concat(ApplicationPath, "\INI\Schema.ini")
        End Get
    End Property

    Public ReadOnly Property INISchemaOriginalPath() As String
        Get
            Return String.Concat(ApplicationPath, "\INI\Original\Schema.ini")
        End Get
    End Property

    Public ReadOnly Property INIEventsPath() As String
        Get
            Return String.Concat(ApplicationPath, "\INI\Events.ini")
        End Get
    End Property

    Public ReadOnly Property INIEventsOriginalPath() As String
        Get
            Return String.Concat(ApplicationPath, "\INI\Original\Events.ini")
        End Get
    End Property

    Public ReadOnly Property INIPodcastsPath() As String
        Get
            Return String.Concat(ApplicationPath, "\INI\Podcasts.ini")
        End Get
    End Property

    Public ReadOnly Property INIPodcastsOriginalPath() As String
        Get
            Return String.Concat(ApplicationPath, "\INI\Original\Podcasts.ini")
        End Get
    End Property

    Public ReadOnly Property INIControlsPath() As String
        Get
            Return String.Concat(ApplicationPath, "\INI\Controls.ini")
        End Get
    End Property

    Public ReadOnly Property INIControlsOriginalPath() As String
        Get
            Return String.Concat(ApplicationPath, "\INI\Original\Controls.ini")
        End Get
    End Property

    Public ReadOnly Property INIStatePath() As String
        Get
            Return String.Concat(ApplicationPath, "\INI\State.ini")
        End Get
    End Property

    Public ReadOnly Property INIStateOriginalPath() As String
        Get
            Return String.Concat(ApplicationPath, "\INI\Original\State.ini")
        End Get
    End Property

    Public ReadOnly Property NowPlayingMusicPath() As String
        Get
            Return String.Concat(ApplicationPath, "\NPMusic.apcache")
        End Get
    End Property

    Public ReadOnly Property NowPlayingPodcastPath() As String
        Get
            Return String.Concat(ApplicationPath, "\NPPodcast.apcache")
        End Get
    End Property

    Public ReadOnly Property NowPlayingRadioPath() As String
        Get
            Return String.Concat(ApplicationPath, "\NPRadio.apcache")
        End Get
    End Property

    Public ReadOnly Property EditorPath() As String
        Get
            Return String.Concat(ApplicationPath, "\Editor.apcache")
        End Get
    End Property

    Public ReadOnly Property PodcastDownloadTemporaryPath() As String
        Get
            Return String.Concat(ApplicationPath, "\Download.temp")
        End Get
    End Property

    Public ReadOnly Property SkinDefaultPath() As String
        Get
            Return String.Concat(ApplicationPath, "\Skins\Default")
        End Get
    End Property

    ''' <summary>
    ''' The skin folder is resolved once and cached for the process, so later changes to
    ''' SkinFolder are not seen by this property.
    ''' </summary>
    Public ReadOnly Property SkinPath() As String
        Get
            Static _skinPath As String = Nothing
            If _skinPath Is Nothing Then

                'already loaded, or during load sequence to enabled re-entrancy calling into SkinPath while we are loading
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()

                Dim sect As Section = iniSettingsFile.SectionNoNull("Skin")
                Dim SkinFolder As String = sect.StringValueNoNull("SkinFolder", String.Empty)
                ' An empty SkinFolder, or one naming a folder that does not exist under Skins,
                ' falls back to SkinDefaultPath.
                If SkinFolder <> String.Empty Then
                    Dim testSkinFolder As String = String.Concat(ApplicationPath, "\Skins\", SkinFolder)
                    If Directory.Exists(testSkinFolder) Then _skinPath = testSkinFolder
                End If

                If _skinPath Is Nothing Then _skinPath = SkinDefaultPath
            End If
            Return _skinPath
        End Get
    End Property

    Public ReadOnly Property AllSkins() As List(Of String)
        Get
            Dim ret As New List(Of String)
            Try
                ' This returns folder names only, not full paths. If enumeration fails, the
                ' error is logged and the list stays empty.
                For Each s In Directory.GetDirectories(String.Concat(ApplicationPath, "\Skins"))
                    ret.Add(New DirectoryInfo(s).Name)
                Next
            Catch ex As Exception
                ErrorLog.WriteToErrorLog("Settings.AllSkins() :: Exception when enumerating all skin folders :: " + ex.ToString)
            End Try
            Return ret
        End Get
    End Property

    Public ReadOnly Property AllLanguages() As List(Of String)
        Get
            Dim ret As New List(Of String)
            Try
                ' This returns folder names only. If enumeration fails, the error is logged
                ' and the list stays empty.
                For Each s In Directory.GetDirectories(String.Concat(ApplicationPath, "\Languages"))
                    ret.Add(New DirectoryInfo(s).Name)
                Next
            Catch ex As Exception
                ErrorLog.WriteToErrorLog("Settings.AllLanguages() :: Exception when enumerating all langauge folders :: " + ex.ToString)
            End Try
            Return ret
        End Get
    End Property

#End Region

#Region "Reload INI"

    Public Sub ReloadSettingsIni()
        ' This replaces the in-memory file, but values already cached in Static locals
        ' (SkinPath, LanguageFolder, DatabasePath, ErrorLogPath, ErrorLogLengthRows,
        ' PrebufferFill, BufferLength, AlbumArtListCache, RefreshStreamURLsFromPLSAfter and
        ' the extension and MIME maps) keep their old values. The scan and exclude lists are
        ' not flagged for rebuild here either.
        iniSettingsFile = New Ini.File(INISettingsPath)

        'Correct the current settings.ini with updated settings from the original settings.ini 
        Dim iniOriginalSettingsFile As New Ini.File(INISettingsOriginalPath)


        Dim changedFile As Boolean = False

        For Each sectionOriginal As Section In iniOriginalSettingsFile.Sections

            ' A section missing from the user file is added empty, and the loop below then
            ' fills its keys from the default.
            If iniSettingsFile.Section(sectionOriginal.Name) Is Nothing Then
                iniSettingsFile.AddSection(sectionOriginal.Name)
                changedFile = True
            End If

            For Each key As String In sectionOriginal.Keys
                ' Keys whose first 8 characters are SCANPATH or EXCLUDEP, in any case, are
                ' never copied from the default file. This means a user who deleted default
                ' scan or exclude paths does not get them back. A key shorter than 8
                ' characters is compared whole.
                Select Case Left(key, 8).ToUpper
                    Case "SCANPATH", "EXCLUDEP"

                    Case Else
                        ' Only keys missing from the user file are copied in. Existing user
                        ' values are never overwritten, and keys that appear only in the user
                        ' file are left alone.
                        If iniSettingsFile.Section(sectionOriginal.Name).StringValue(key) Is Nothing Then
                            iniSettingsFile.Section(sectionOriginal.Name).StringValue(key) = sectionOriginal.StringValue(key)
                            changedFile = True
                        End If
                End Select
            Next

        Next

        ' The file is rewritten only when a section or key was added, so an up-to-date file is
        ' not saved on every load.
        If changedFile = True Then
            SaveSettings()
        End If
    End Sub


#End Region

#Region "Library"

    Public ReadOnly Property FillMissingArtistOrAlbumArtistTags() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into FillMissingArtistOrAlbumArtistTags while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Library")
            Return sectionLibrary.BooleanValueNoNull("FillMissingArtistOrAlbumArtistTags", False)
        End Get
    End Property

    Public ReadOnly Property FillMissingTagsFromPath() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into FillMissingTagsFromPath while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Library")
            Return sectionLibrary.BooleanValueNoNull("FillMissingTagsFromPath", False)
        End Get
    End Property

    Public ReadOnly Property OverrideTagsWithTagsFromPath() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into OverrideTagsWithTagsFromPath while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Library")
            Return sectionLibrary.BooleanValueNoNull("OverrideTagsWithTagsFromPath", False)
        End Get
    End Property

    Public ReadOnly Property TagsFromPathRegEx() As String
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into TagsFromPathRegEx while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Library")
            Return sectionLibrary.StringValueNoNull("TagsFromPathRegEx", "")
        End Get
    End Property

#End Region

#Region "General"

    Public ReadOnly Property LanguageFolder() As String
        Get
            Static _languageFolder As String = Nothing

            'already loaded, or during load sequence to enabled re-entrancy calling into LanguageFolder while we are loading
            If _languageFolder Is Nothing Then

                If iniSettingsFile Is Nothing Then ReloadSettingsIni()

                Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("General")
                Dim languageFolderName As String = sectionLibrary.StringValueNoNull("LanguageFolder", String.Empty)
                If languageFolderName <> String.Empty Then
                    Dim _LanguageFolderPath As String = String.Concat(ApplicationPath, "\Languages\", languageFolderName)
                    If Directory.Exists(_LanguageFolderPath) Then _languageFolder = _LanguageFolderPath
                End If

                If _languageFolder Is Nothing Then _languageFolder = String.Concat(ApplicationPath, "\Languages\English")

                ' Trim applies to the whole built path, so spaces inside the folder name are
                ' kept.
                _languageFolder = _languageFolder.Trim
            End If
            Return _languageFolder
        End Get
    End Property

    Public ReadOnly Property LanguageFolderDefault() As String
        Get
            Return String.Concat(ApplicationPath, "\Languages\English")
        End Get
    End Property

    Public ReadOnly Property DatabasePath() As String
        Get
            Static _databasePath As String = Nothing

            'already loaded, or during load sequence to enabled re-entrancy calling into DatabasePath while we are loading
            If _databasePath Is Nothing Then

                'load and deserialize information, we want this information cached so create a static variable
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()

                Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("General")
                _databasePath = sectionLibrary.StringValueNoNull("DatabasePath", "")
                ' "<INSTALL>" is replaced by the application folder. For example,
                ' "<INSTALL>\Data\lib.sdf" becomes ApplicationPath & "\Data\lib.sdf".
                _databasePath = _databasePath.Trim.Replace("<INSTALL>", ApplicationPath)
                ' A value that is empty after trimming uses the default database file in the
                ' application folder.
                If _databasePath.Length <= 0 Then _databasePath = String.Concat(ApplicationPath, "\DalraLin.sdf")
            End If
            Return _databasePath
        End Get
    End Property

    Public ReadOnly Property ErrorLogPath() As String
        Get
            Static _errorLogPath As String = Nothing

            'already loaded, or during load sequence to enabled re-entrancy calling into ErrorLogPath while we are loading
            If _errorLogPath Is Nothing Then

                'load and deserialize information, we want this information cached so create a static variable
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()

                Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("General")
                _errorLogPath = sectionLibrary.StringValueNoNull("ErrorLogPath", "")
                ' This uses the same "<INSTALL>" substitution as DatabasePath, and an empty
                ' value falls back to Error.log in the application folder.
                _errorLogPath = _errorLogPath.Trim.Replace("<INSTALL>", ApplicationPath)
                If _errorLogPath.Length <= 0 Then _errorLogPath = String.Concat(ApplicationPath, "\Error.log")
            End If
            Return _errorLogPath
        End Get
    End Property

    Public ReadOnly Property ErrorLogLengthRows() As Integer
        Get
            ' The value is Nullable so that a configured 0 can be cached and still be told
            ' apart from "not loaded yet".
            Static _errorLogLengthRows As Integer? = Nothing


            'already loaded, or during load sequence to enabled re-entrancy calling into ErrorLogLengthRows while we are loading
            If _errorLogLengthRows Is Nothing Then

                'load and deserialize information, we want this information cached so create a static variable
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()

                Dim sectionGeneral As Section = iniSettingsFile.SectionNoNull("General")
                _errorLogLengthRows = sectionGeneral.IntegerValueNoNull("ErrorLogLengthRows", 100)
            End If

            Return _errorLogLengthRows
        End Get
    End Property


    Public ReadOnly Property SystemIdleTimerResetWhilePlaying() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into SystemIdleTimerResetWhilePlaying while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("General")
            Return sectionLibrary.BooleanValueNoNull("SystemIdleTimerResetWhilePlaying", False)
        End Get
    End Property

    Public ReadOnly Property VolumeLogScaling() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into VolumeLogScaling while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("General")
            Return sectionLibrary.BooleanValueNoNull("VolumeLogScaling", False)
        End Get
    End Property

    Public ReadOnly Property UnloadOnStop() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into UnloadOnStop while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("General")
            Return sectionLibrary.BooleanValueNoNull("UnloadOnStop", False)
        End Get
    End Property

    Public ReadOnly Property PrebufferFill() As Integer
        Get
            Static _PrebufferFill As Integer? = Nothing


            'already loaded, or during load sequence to enabled re-entrancy calling into PrebufferFill while we are loading
            If _PrebufferFill Is Nothing Then

                'load and deserialize information, we want this information cached so create a static variable
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()

                Dim sectionGeneral As Section = iniSettingsFile.SectionNoNull("General")
                _PrebufferFill = sectionGeneral.IntegerValueNoNull("PrebufferFill", 50)
            End If

            Return _PrebufferFill
        End Get
    End Property

    Public ReadOnly Property BufferLength() As Integer
        Get
            Static _bufferLength As Integer? = Nothing


            'already loaded, or during load sequence to enabled re-entrancy calling into BufferLength while we are loading
            If _bufferLength Is Nothing Then

                'load and deserialize information, we want this information cached so create a static variable
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()

                Dim sectionGeneral As Section = iniSettingsFile.SectionNoNull("General")
                ' The INI key is "BufferLen", not the property name.
                _bufferLength = sectionGeneral.IntegerValueNoNull("BufferLen", 500)
            End If

            Return _bufferLength
        End Get
    End Property

    Public ReadOnly Property SaveNPCache() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into SaveNPCache while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("General")
            Return sectionLibrary.BooleanValueNoNull("SaveNPCache", True)
        End Get
    End Property

    Public ReadOnly Property UpdateNPCacheAsListUpdated() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into UpdateNPCacheAsListUpdated while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("General")
            Return sectionLibrary.BooleanValueNoNull("UpdateNPCacheAsListUpdated", True)
        End Get
    End Property

    Public ReadOnly Property PowerManagementDebugLogging() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into PowerManagementDebugLogging while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("General")
            Return sectionLibrary.BooleanValueNoNull("PowerManagementDebugLogging", False)
        End Get
    End Property

#End Region

#Region "Playback"

    Public ReadOnly Property ShowStreamLargeTitleOnLoad() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into ShowStreamLargeTitleOnLoad while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Playback")
            Return sectionLibrary.BooleanValueNoNull("ShowStreamLargeTitleOnLoad", False)
        End Get
    End Property

    Public ReadOnly Property TrackMusicPosition() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into TrackMusicPosition while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Playback")
            Return sectionLibrary.BooleanValueNoNull("TrackMusicPosition", False)
        End Get
    End Property

    Public ReadOnly Property TrackPodcastPosition() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into TrackPodcastPosition while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Playback")
            Return sectionLibrary.BooleanValueNoNull("TrackPodcastPosition", False)
        End Get
    End Property

    Public ReadOnly Property FailSafePositionTracking() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into FailSafePositionTracking while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Playback")
            Return sectionLibrary.BooleanValueNoNull("FailSafePositionTracking", False)
        End Get
    End Property

    Public ReadOnly Property ShowControlsAfterNowPlayingSelect() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into ShowControlsAfterNowPlayingSelect while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Playback")
            Return sectionLibrary.BooleanValueNoNull("ShowControlsAfterNowPlayingSelect", False)
        End Get
    End Property

    Public ReadOnly Property SeekPreviewWindow() As Integer
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into SeekPreviewWindow while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Playback")
            Dim ret As Integer = sectionLibrary.IntegerValueNoNull("SeekPreviewWindow", 500)
            ' The value is raised to a minimum of 100 (for example, 50 becomes 100). There is
            ' no upper limit.
            If ret < 100 Then ret = 100

            Return ret
        End Get
    End Property

    Public ReadOnly Property PreviousButtonResetsTrackTimerAfter() As Integer
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into PreviousButtonResetsTrackTimerAfter while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Playback")
            Return sectionLibrary.IntegerValueNoNull("PreviousButtonResetsTrackTimerAfter", 2)
        End Get
    End Property

#End Region

#Region "Streams"

    Public ReadOnly Property ParseStreamTitlesUsingRegEx() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into ParseStreamTitlesUsingRegEx while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Streams")
            Return sectionLibrary.BooleanValueNoNull("ParseStreamTitlesUsingRegEx", True)
        End Get
    End Property

    Public ReadOnly Property UseDefaultRegExPatternOnMatchFailure() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into UseDefaultRegExPatternOnMatchFailure while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Streams")
            Return sectionLibrary.BooleanValueNoNull("UseDefaultRegExPatternOnMatchFailure", True)
        End Get
    End Property

#End Region

#Region "Display"

    Public ReadOnly Property AlbumArtListDisplayMode() As AVPLPlaylistEntry.AlbumArtListDisplayModeEnum
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into AlbumArtListDisplayMode while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionDisplay As Section = iniSettingsFile.SectionNoNull("Display")
            ' The stored integer is returned as the enum without a range check, so an
            ' undefined number passes through unchanged.
            Return sectionDisplay.IntegerValueNoNull("AlbumArtListDisplayMode", 0)
        End Get
    End Property

    Public ReadOnly Property AlbumArtListCache() As Integer
        Get
            Static _albumArtListCache As Integer? = Nothing

            'already loaded, or during load sequence to enabled re-entrancy calling into AlbumArtListCache while we are loading
            If _albumArtListCache Is Nothing Then

                'load and deserialize information, we want this information cached so create a static variable
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()

                Dim sectionDisplay As Section = iniSettingsFile.SectionNoNull("Display")
                _albumArtListCache = sectionDisplay.IntegerValueNoNull("AlbumArtListCache", 0)
            End If
            Return _albumArtListCache
        End Get
    End Property

    Public ReadOnly Property HowToShowButtonTimeArguments() As Integer
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into HowToShowButtonTimeArguments while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionDisplay As Section = iniSettingsFile.SectionNoNull("Display")
            Return sectionDisplay.IntegerValueNoNull("HowToShowButtonTimeArguments", 2)
        End Get
    End Property

#Region "Tab Visibility"

    Public ReadOnly Property TabMusicVisible() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into TabMusicVisible while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            ' If both podcasts and radio are hidden, music is shown whatever its own key says,
            ' so at least one tab is always visible. Those two properties do not read this
            ' one, so there is no recursion.
            If (Not TabPodcastsVisible AndAlso Not TabRadioVisible) Then Return True

            Dim sectionDisplay As Section = iniSettingsFile.SectionNoNull("Display")
            Return sectionDisplay.BooleanValueNoNull("TabMusicVisible", True)
        End Get
    End Property

    Public ReadOnly Property TabPodcastsVisible() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into TabPodcastsVisible while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionDisplay As Section = iniSettingsFile.SectionNoNull("Display")
            Return sectionDisplay.BooleanValueNoNull("TabPodcastsVisible", True)
        End Get
    End Property

    Public ReadOnly Property TabRadioVisible() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into TabRadioVisible while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionDisplay As Section = iniSettingsFile.SectionNoNull("Display")
            Return sectionDisplay.BooleanValueNoNull("TabRadioVisible", True)
        End Get
    End Property

#End Region

#End Region

#Region "Library"

    Public ReadOnly Property LibraryScanPaths() As List(Of String)
        Get
            Static _LibraryScanPaths As List(Of String) = Nothing

            'already loaded, or during load sequence to enabled re-entrancy calling into LibraryScanPath while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            ' The list is rebuilt only on first use or after
            ' RefreshScanAndExcludePathsOnNextPropertyGet. The rebuild reads the in-memory
            ' file, not the disk.
            If _LibraryScanPaths Is Nothing OrElse reloadScanPath Then
                'load and deserialize information, we want this information cached so create a static variable
                ' Built aside and then put in place, so that another thread never reads it half built.
                Dim paths As New List(Of String)

                Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Library")
                For Each str As String In sectionLibrary.Keys
                    ' This is a prefix match, so ScanPath1, ScanPathMusic and scanpath all
                    ' count. The paths come out in the section's key order.
                    If Left(str, 8).ToUpper = "SCANPATH" Then
                        Dim value As String = sectionLibrary.StringValue(str)
                        If value IsNot Nothing Then
                            ' One trailing backslash is removed, but a lone "\" is kept
                            ' because of the Length > 1 test. For example, "\Storage
                            ' Card\Music\" becomes "\Storage Card\Music".
                            If value.Length > 1 AndAlso value.EndsWith("\") Then
                                value = value.Substring(0, value.Length - 1)
                            End If
                            If value.Length > 0 Then paths.Add(value)
                        End If
                    End If
                Next
                _LibraryScanPaths = paths
                reloadScanPath = False
            End If
            ' The cached list instance itself is returned. Changes made to it by a caller are
            ' seen by every later caller until the next rebuild.
            Return _LibraryScanPaths
        End Get
    End Property

    Public ReadOnly Property LibraryExcludePaths() As List(Of String)
        Get
            Static _LibraryExcludePaths As List(Of String) = Nothing

            'already loaded, or during load sequence to enabled re-entrancy calling into LibraryExcludePaths while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            If _LibraryExcludePaths Is Nothing OrElse reloadExcludePath Then
                'load and deserialize information, we want this information cached so create a static variable
                ' Built aside and then put in place, so that another thread never reads it half built.
                Dim paths As New List(Of String)

                Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Library")
                For Each str As String In sectionLibrary.Keys
                    ' This matches keys starting with the 11 characters EXCLUDEPATH, in any
                    ' case.
                    If Left(str, 11).ToUpper = "EXCLUDEPATH" Then

                        Dim value As String = sectionLibrary.StringValue(str)
                        If value IsNot Nothing Then
                            If value.Length > 1 AndAlso value.EndsWith("\") Then
                                value = value.Substring(0, value.Length - 1)
                            End If
                            If value.Length > 0 Then paths.Add(value)
                        End If
                    End If
                Next
                _LibraryExcludePaths = paths
                reloadExcludePath = False
            End If
            Return _LibraryExcludePaths
        End Get
    End Property

    ''' <summary>
    ''' This only sets flags. To pick up edits made to the file on disk, call ReloadSettingsIni
    ''' before the next property read.
    ''' </summary>
    Public Sub RefreshScanAndExcludePathsOnNextPropertyGet()
        reloadScanPath = True
        reloadExcludePath = True
    End Sub

    Public ReadOnly Property ShowDetailedLibraryMonitorMessages() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into ShowDetailedLibraryMonitorMessages while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Library")
            Return sectionLibrary.BooleanValueNoNull("ShowDetailedLibraryMonitorMessages", False)
        End Get
    End Property

    Public ReadOnly Property CalculateMD5Hashes() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into CalculateMD5Hashes while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Library")
            Return sectionLibrary.BooleanValueNoNull("CalculateMD5Hashes", True)
        End Get
    End Property

    Public ReadOnly Property PerformFullScanOnStartup() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into PerformFullScanOnStartup while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionDisplay As Section = iniSettingsFile.SectionNoNull("Library")
            Return sectionDisplay.BooleanValueNoNull("PerformFullScanOnStartup", True)
        End Get
    End Property

    Public ReadOnly Property MonitorScannedPathsRealtime() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into MonitorScannedPathsRealtime while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionDisplay As Section = iniSettingsFile.SectionNoNull("Library")
            Return sectionDisplay.BooleanValueNoNull("MonitorScannedPathsRealtime", True)
        End Get
    End Property

    Public ReadOnly Property RefreshItemListAfter() As Integer
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into RefreshItemListAfter while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionGeneral As Section = iniSettingsFile.SectionNoNull("Library")
            Return sectionGeneral.IntegerValueNoNull("RefreshItemListAfter", 15)
        End Get
    End Property

    Public ReadOnly Property RefreshStreamURLsFromPLSAfter() As Integer
        Get
            Static _RefreshStreamURLsFromPLSAfter As Integer? = Nothing

            'already loaded, or during load sequence to enabled re-entrancy calling into RefreshStreamURLsFromPLSAfter while we are loading
            If _RefreshStreamURLsFromPLSAfter Is Nothing Then
                'load and deserialize information, we want this information cached so create a static variable
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()

                Dim sectionLibrary As Section = iniSettingsFile.SectionNoNull("Streams")
                ' This reads the Streams section, although it sits among the library settings,
                ' and is cached after the first read.
                _RefreshStreamURLsFromPLSAfter = sectionLibrary.IntegerValueNoNull("RefreshStreamURLsFromPLSAfter", 14)


            End If
            Return _RefreshStreamURLsFromPLSAfter
        End Get
    End Property

#End Region

#Region "Memorized Songs"

    Public ReadOnly Property MemorizedSongsPath() As String
        Get
            'MemorizedSongsPath calls into ReloadSettingsIni when iniSettingsFile is nothing.
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim ret As String
            Dim sectionGeneral As Section = iniSettingsFile.SectionNoNull("General")
            ret = sectionGeneral.StringValueNoNull("MemorizedSongsPath", "")
            ' This is not cached, and it uses the same "<INSTALL>" substitution.
            ret = ret.Trim.Replace("<INSTALL>", ApplicationPath)
            If ret.Length > 0 Then
                Return ret
            Else
                ' The fallback is a fixed path outside the application folder.
                Return "\My Documents\DalraLin Memorized Songs.txt"
            End If
        End Get
    End Property

#End Region

#Region "Control"

    Public ReadOnly Property LongPressTime() As Integer
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into LongPressTime while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionControl As Section = iniSettingsFile.SectionNoNull("Control")
            Return sectionControl.IntegerValueNoNull("LongPressTime", 750)
        End Get
    End Property


    Public ReadOnly Property RewTimerInterval() As Integer
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into RewTimerInterval while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionControl As Section = iniSettingsFile.SectionNoNull("Control")
            Return sectionControl.IntegerValueNoNull("RewTimerInterval", 100)
        End Get
    End Property

    Public ReadOnly Property FwdTimerInterval() As Integer
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into FwdTimerInterval while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionControl As Section = iniSettingsFile.SectionNoNull("Control")
            Return sectionControl.IntegerValueNoNull("FwdTimerInterval", 100)
        End Get
    End Property

    Public ReadOnly Property RewSecondsPerTick() As Integer
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into RewSecondsPerTick while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionControl As Section = iniSettingsFile.SectionNoNull("Control")
            Return sectionControl.IntegerValueNoNull("RewSecondsPerTick", 2)
        End Get
    End Property

    Public ReadOnly Property FwdSecondsPerTick() As Integer
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into FwdSecondsPerTick while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionControl As Section = iniSettingsFile.SectionNoNull("Control")
            Return sectionControl.IntegerValueNoNull("FwdSecondsPerTick", 2)
        End Get
    End Property

#End Region

#Region "Podcasts"

    Public ReadOnly Property PodcastSubscriptionInterval() As Integer
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into PodcastSubscriptionInterval while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionPodcasts As Section = iniSettingsFile.SectionNoNull("Podcasts")
            Return sectionPodcasts.IntegerValueNoNull("PodcastSubscriptionInterval", 0)
        End Get
    End Property

#Region "Search In"

    Public ReadOnly Property PodcastSearchInFilePath() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into PodcastSearchInFilePath while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionPodcasts As Section = iniSettingsFile.SectionNoNull("Podcasts")
            Return sectionPodcasts.BooleanValueNoNull("SearchInFilePath", False)
        End Get
    End Property

    Public ReadOnly Property PodcastSearchInArtist() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into PodcastSearchInArtist while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionPodcasts As Section = iniSettingsFile.SectionNoNull("Podcasts")
            Return sectionPodcasts.BooleanValueNoNull("SearchInArtist", False)
        End Get
    End Property

    Public ReadOnly Property PodcastSearchInAlbumArtist() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into PodcastSearchInAlbumArtist while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionPodcasts As Section = iniSettingsFile.SectionNoNull("Podcasts")
            Return sectionPodcasts.BooleanValueNoNull("SearchInAlbumArtist", False)
        End Get
    End Property

    Public ReadOnly Property PodcastSearchInTitle() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into PodcastSearchInTitle while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionPodcasts As Section = iniSettingsFile.SectionNoNull("Podcasts")
            Return sectionPodcasts.BooleanValueNoNull("SearchInTitle", False)
        End Get
    End Property

    Public ReadOnly Property PodcastSearchInAlbum() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into PodcastSearchInALbum while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionPodcasts As Section = iniSettingsFile.SectionNoNull("Podcasts")
            Return sectionPodcasts.BooleanValueNoNull("SearchInAlbum", False)
        End Get
    End Property

    Public ReadOnly Property PodcastSearchInGenre() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into PodcastSearchInGenre while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionPodcasts As Section = iniSettingsFile.SectionNoNull("Podcasts")
            Return sectionPodcasts.BooleanValueNoNull("SearchInGenre", False)
        End Get
    End Property

    Public ReadOnly Property PodcastSearchInComments() As Boolean
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into PodcastSearchInComments while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sectionPodcasts As Section = iniSettingsFile.SectionNoNull("Podcasts")
            Return sectionPodcasts.BooleanValueNoNull("SearchInComments", False)
        End Get
    End Property

    Public ReadOnly Property PodcastSearchTerms() As String()
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into PodcastSearchTerms while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim gotStr As String = ValueListString("Podcasts", "SearchTerm", vbCr)
            ' When there are no SearchTerm keys, this returns a one-element array holding "",
            ' not an empty array.
            Return gotStr.Split(vbCr)
        End Get
    End Property

#End Region

#End Region

#Region "Schema"

    ''' <summary>
    ''' The schema file is loaded on the first call and kept for the rest of the process.
    ''' </summary>
    Public ReadOnly Property GetSettingsSchema() As Section
        Get
            Static schemaFile As Ini.File = New Ini.File(INISchemaPath)

            Return schemaFile.SectionNoNull("Settings.ini")
        End Get
    End Property

#End Region

#Region "Value Types"

    ''' <summary>
    ''' Get returns Nothing for a missing key, which ValueListString relies on to find the end
    ''' of a list. The setters of all Value* properties change only the in-memory file; call
    ''' SaveSettings to write it.
    ''' </summary>
    Public Property ValueString(ByVal section As String, ByVal iniKey As String) As String
        Get

            'already loaded, or during load sequence to enabled re-entrancy calling into GetSetting while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Return iniSettingsFile.SectionNoNull(section).StringValue(iniKey)
        End Get
        Set(ByVal value As String)

            'already loaded, or during load sequence to enabled re-entrancy calling into GetSetting while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            iniSettingsFile.SectionNoNull(section).StringValue(iniKey) = value
        End Set
    End Property

    ''' <summary>
    ''' The list is stored as numbered keys starting at 1. For example, SearchTerm1=a,
    ''' SearchTerm2=b and SearchTerm4=d read back as "a" &amp; delimiter &amp; "b". Reading
    ''' stops at the first missing number, and a missing section gives "".
    ''' </summary>
    Public Property ValueListString(ByVal section As String, ByVal iniKey As String, ByVal delimiter As Char) As String
        Get

            Dim totalValue As String = ""
            'already loaded, or during load sequence to enabled re-entrancy calling into GetSetting while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim sect As Section = iniSettingsFile.SectionNoNull(section)
            Dim i As Integer = 1
            Dim iValue As String = ValueString(section, iniKey & i.ToString)
            ' ValueString returns Nothing only for a missing key, so a key present with an
            ' empty value is still joined and does not end the list.
            While iValue IsNot Nothing
                If i > 1 Then
                    totalValue += delimiter
                End If
                totalValue += iValue
                i += 1
                iValue = ValueString(section, iniKey & i.ToString)
            End While
            sect = Nothing

            Return totalValue
        End Get
        Set(ByVal value As String)
            'already loaded, or during load sequence to enabled re-entrancy calling into GetSetting while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Dim i As Integer = 1
            Dim keys As New List(Of String)
            Dim iKey As String = iniKey & i.ToString
            Dim iValue As String = ValueString(section, iKey)

            ' Only the contiguous run Key1..KeyN is collected and removed. Keys after a gap in
            ' the numbering are not touched.
            While iValue IsNot Nothing
                keys.Add(iKey)
                i += 1
                iKey = iniKey & i.ToString
                iValue = ValueString(section, iKey)
            End While

            For Each Key As String In keys
                iniSettingsFile.Section(section).Remove(Key)
            Next

            ' New values are renumbered from 1, with each part trimmed and blank parts
            ' dropped. For example, "rock, jazz, ,blues" split on "," becomes Key1=rock,
            ' Key2=jazz, Key3=blues, which Get reads back in full. An empty value removes the
            ' list entirely. Changes stay in memory until SaveSettings is called.
            i = 1
            For Each s As String In value.Split(delimiter)
                s = s.Trim
                If s.Length > 0 Then
                    iniSettingsFile.Section(section).Add(iniKey & i.ToString, s)
                    i += 1
                End If
            Next
        End Set
    End Property

    Public Property ValueInteger(ByVal section As String, ByVal iniKey As String) As Integer?
        Get

            'already loaded, or during load sequence to enabled re-entrancy calling into GetSetting while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Return iniSettingsFile.SectionNoNull(section).IntegerValue(iniKey)
        End Get
        Set(ByVal value As Integer?)

            'already loaded, or during load sequence to enabled re-entrancy calling into GetSetting while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            iniSettingsFile.SectionNoNull(section).IntegerValue(iniKey) = value
        End Set
    End Property

    Public Property ValueLong(ByVal section As String, ByVal iniKey As String) As Long?
        Get

            'already loaded, or during load sequence to enabled re-entrancy calling into GetSetting while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Return iniSettingsFile.SectionNoNull(section).LongValue(iniKey)
        End Get
        Set(ByVal value As Long?)

            'already loaded, or during load sequence to enabled re-entrancy calling into GetSetting while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            iniSettingsFile.SectionNoNull(section).LongValue(iniKey) = value
        End Set
    End Property

    Public Property ValueBoolean(ByVal section As String, ByVal iniKey As String) As Boolean?
        Get

            'already loaded, or during load sequence to enabled re-entrancy calling into GetSetting while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            Return iniSettingsFile.SectionNoNull(section).BooleanValue(iniKey)
        End Get
        Set(ByVal value As Boolean?)
            'already loaded, or during load sequence to enabled re-entrancy calling into GetSetting while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            iniSettingsFile.SectionNoNull(section).BooleanValue(iniKey) = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' This does nothing when the settings were never loaded.
    ''' </summary>
    Public Sub SaveSettings()
        If iniSettingsFile IsNot Nothing Then
            iniSettingsFile.Save(INISettingsPath, True)
        End If
    End Sub

#Region "Audio/Playlist Extension/File Type Mapping"

    Private Function ParseExtensionMapValue(ByVal str As String) As List(Of String)
        Dim ret As New List(Of String)

        ' The value is a comma-separated list, trimmed, with blanks dropped. For example, "
        ' mp3, mp2 ,," gives mp3 and mp2.
        Dim extList() As String = str.Split(",")
        For Each e As String In extList
            e = e.Trim
            If e.Length > 0 Then ret.Add(e)
        Next

        Return ret
    End Function

    Private Function ParseMimeMapValue(ByVal str As String) As List(Of String)
        Dim ret As New List(Of String)

        ' MIME lists are separated by semicolons. For example, "audio/mpeg; audio/x-mpeg;"
        ' gives two entries.
        Dim extList() As String = str.Split(";")
        For Each e As String In extList
            e = e.Trim
            If e.Length > 0 Then ret.Add(e)
        Next

        Return ret
    End Function


    ''' <summary>
    ''' The list is filled once and then shared. If the section yields no extensions, it stays
    ''' empty and the load is retried on every call. Types are added in the order MP3, OGG, WMA,
    ''' FLAC, WAV, so for an extension listed under two types, the lookup by file name returns
    ''' the earlier one.
    ''' </summary>
    Public ReadOnly Property GetAudioExtensionMaps() As List(Of AudioExtensionMap)
        Get
            Static _GetAudioExtensionMaps As New List(Of AudioExtensionMap)

            If _GetAudioExtensionMaps.Count <= 0 Then
                'begin actual load of GetAudioExtensionMap
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()

                Dim sectExtensionMap As Section = iniSettingsFile.SectionNoNull("ExtensionMap")


                For Each ext As String In ParseExtensionMapValue(sectExtensionMap.StringValueNoNull("MP3_Extensions", ""))
                    _GetAudioExtensionMaps.Add(New AudioExtensionMap(ext, AudioFileType.MP3))
                Next

                For Each ext As String In ParseExtensionMapValue(sectExtensionMap.StringValueNoNull("OGG_Extensions", ""))
                    _GetAudioExtensionMaps.Add(New AudioExtensionMap(ext, AudioFileType.OGG))
                Next

                For Each ext As String In ParseExtensionMapValue(sectExtensionMap.StringValueNoNull("WMA_Extensions", ""))
                    _GetAudioExtensionMaps.Add(New AudioExtensionMap(ext, AudioFileType.WMA))
                Next

                For Each ext As String In ParseExtensionMapValue(sectExtensionMap.StringValueNoNull("FLAC_Extensions", ""))
                    _GetAudioExtensionMaps.Add(New AudioExtensionMap(ext, AudioFileType.FLAC))
                Next

                For Each ext As String In ParseExtensionMapValue(sectExtensionMap.StringValueNoNull("WAV_Extensions", ""))
                    _GetAudioExtensionMaps.Add(New AudioExtensionMap(ext, AudioFileType.WAV))
                Next
            End If
            Return _GetAudioExtensionMaps
        End Get
    End Property

    ''' <summary>
    ''' All dots are stripped and the comparison ignores case. For example, "Song.MP3" gives
    ''' "MP3", which matches an entry "mp3". An extension written in the INI with a leading dot
    ''' therefore never matches. This returns Nothing when there is no extension or no match.
    ''' </summary>
    Public ReadOnly Property GetAudioExtensionMapForFile(ByVal filename As String) As AudioExtensionMap
        Get
            Dim extension As String = Path.GetExtension(filename)
            If extension IsNot Nothing Then
                extension = extension.Replace(".", "").Trim
                If extension.Length > 0 Then
                    For Each aeMap As AudioExtensionMap In Settings.GetAudioExtensionMaps
                        If String.Compare(aeMap.Extension, extension, True) = 0 Then
                            ' A new instance is returned, so the caller cannot change the
                            ' cached map entry through the result.
                            Return New AudioExtensionMap(aeMap.Extension, aeMap.Type)
                        End If
                    Next
                End If
            End If
            Return Nothing

        End Get
    End Property

    Public ReadOnly Property GetPlaylistExtensionMaps() As List(Of PlaylistExtensionMap)
        Get
            Static _GetPlaylistExtensionMaps As New List(Of PlaylistExtensionMap)

            If _GetPlaylistExtensionMaps.Count <= 0 Then
                'begin actual load of GetPlaylistExtensionMap
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()

                Dim sectExtensionMap As Section = iniSettingsFile.SectionNoNull("ExtensionMap")


                For Each ext As String In ParseExtensionMapValue(sectExtensionMap.StringValueNoNull("AVPL_Extensions", ""))
                    _GetPlaylistExtensionMaps.Add(New PlaylistExtensionMap(ext, PlaylistFileType.AVPL))
                Next

                For Each ext As String In ParseExtensionMapValue(sectExtensionMap.StringValueNoNull("M3U_Extensions", ""))
                    _GetPlaylistExtensionMaps.Add(New PlaylistExtensionMap(ext, PlaylistFileType.M3U))
                Next

                For Each ext As String In ParseExtensionMapValue(sectExtensionMap.StringValueNoNull("PLS_Extensions", ""))
                    _GetPlaylistExtensionMaps.Add(New PlaylistExtensionMap(ext, PlaylistFileType.PLS))
                Next
            End If
            Return _GetPlaylistExtensionMaps
        End Get
    End Property

    Public ReadOnly Property GetPlaylistExtensionMapForFile(ByVal filename As String) As PlaylistExtensionMap
        Get
            Dim extension As String = Path.GetExtension(filename)
            If extension IsNot Nothing Then
                extension = extension.Replace(".", "").Trim
                If extension.Length > 0 Then
                    For Each aeMap As PlaylistExtensionMap In Settings.GetPlaylistExtensionMaps
                        If String.Compare(aeMap.Extension, extension, True) = 0 Then
                            ' A copy is returned so the cached playlist map entry stays
                            ' unchanged.
                            Return New PlaylistExtensionMap(aeMap.Extension, aeMap.Type)
                        End If
                    Next
                End If
            End If
            Return Nothing
        End Get
    End Property

    Public Class AudioExtensionMap
        Public Extension As String
        Public Type As AudioFileType
        ''' <summary>
        ''' The Static local belongs to this instance and is fixed on first read. For example,
        ''' Extension "ogg" gives "*.ogg", and setting Extension afterwards does not change
        ''' FileSpec.
        ''' </summary>
        Public ReadOnly Property FileSpec() As String
            Get
                Static ret As String = "*." & Extension

                Return ret
            End Get
        End Property

        Public Sub New()

        End Sub

        Public Sub New(ByVal ext As String, ByVal tp As AudioFileType)
            Me.Extension = ext
            Me.Type = tp
        End Sub
    End Class

    Public Class PlaylistExtensionMap
        Public Extension As String
        Public Type As PlaylistFileType
        ''' <summary>
        ''' This is fixed per instance on first read, just like the audio FileSpec.
        ''' </summary>
        Public ReadOnly Property FileSpec() As String
            Get
                Static ret As String = "*." & Extension

                Return ret
            End Get
        End Property

        Public Sub New()

        End Sub

        Public Sub New(ByVal ext As String, ByVal tp As PlaylistFileType)
            Me.Extension = ext
            Me.Type = tp
        End Sub
    End Class

    ''' <summary>
    ''' This is cached just like the extension maps and retried while empty. Its keys in the
    ''' MimeMap section are the lowercase format names.
    ''' </summary>
    Public ReadOnly Property GetAudioMimeMaps() As List(Of AudioMimeMap)
        Get
            Static _GetAudioMimeMaps As New List(Of AudioMimeMap)

            If _GetAudioMimeMaps.Count <= 0 Then
                'begin actual load of GetaudioMimeMap
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()

                Dim sectExtensionMap As Section = iniSettingsFile.SectionNoNull("MimeMap")


                For Each ext As String In ParseMimeMapValue(sectExtensionMap.StringValueNoNull("mp3", ""))
                    _GetAudioMimeMaps.Add(New AudioMimeMap(ext, AudioFileType.MP3))
                Next

                For Each ext As String In ParseMimeMapValue(sectExtensionMap.StringValueNoNull("ogg", ""))
                    _GetAudioMimeMaps.Add(New AudioMimeMap(ext, AudioFileType.OGG))
                Next

                For Each ext As String In ParseMimeMapValue(sectExtensionMap.StringValueNoNull("wma", ""))
                    _GetAudioMimeMaps.Add(New AudioMimeMap(ext, AudioFileType.WMA))
                Next

                For Each ext As String In ParseMimeMapValue(sectExtensionMap.StringValueNoNull("flac", ""))
                    _GetAudioMimeMaps.Add(New AudioMimeMap(ext, AudioFileType.FLAC))
                Next

                For Each ext As String In ParseMimeMapValue(sectExtensionMap.StringValueNoNull("wav", ""))
                    _GetAudioMimeMaps.Add(New AudioMimeMap(ext, AudioFileType.WAV))
                Next
            End If
            Return _GetAudioMimeMaps
        End Get
    End Property

    ''' <summary>
    ''' The whole trimmed string must equal an entry, ignoring case, so a type carrying extra
    ''' parameters does not match. The result includes the leading dot (".mp3"), unlike the
    ''' stored extensions, and is Nothing when nothing matches.
    ''' </summary>
    Public ReadOnly Property GetAudioExtensionForMimeType(ByVal mime As String) As String
        Get
            Dim m As String = mime.Trim
            If m.Length > 0 Then
                For Each aeMap As AudioMimeMap In Settings.GetAudioMimeMaps
                    If String.Compare(aeMap.Mime, m, True) = 0 Then
                        Select Case aeMap.Type
                            Case AudioFileType.FLAC
                                Return ".flac"
                            Case AudioFileType.MP3
                                Return ".mp3"
                            Case AudioFileType.OGG
                                Return ".ogg"
                            Case AudioFileType.WAV
                                Return ".wav"
                            Case AudioFileType.WMA
                                Return ".wma"
                        End Select
                    End If
                Next
            End If
            Return Nothing

        End Get
    End Property
    Public Class AudioMimeMap
        Public Mime As String
        Public Type As AudioFileType


        Public Sub New()

        End Sub

        Public Sub New(ByVal mm As String, ByVal tp As AudioFileType)
            Me.Mime = mm
            Me.Type = tp
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Unlike ValueString, this checks the section with Section and returns Nothing when the
    ''' section is missing.
    ''' </summary>
    Public ReadOnly Property GetSetting(ByVal section As String, ByVal key As String) As String
        Get
            'already loaded, or during load sequence to enabled re-entrancy calling into GetSetting while we are loading
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()

            If iniSettingsFile.Section(section) IsNot Nothing Then
                Return iniSettingsFile.Section(section).StringValue(key)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' A new file object is read from disk on every call. Nothing is cached, and changes made
    ''' through one instance are not seen by another.
    ''' </summary>
    Public ReadOnly Property GetStateINI() As Ini.File
        Get
            Return New Ini.File(INIStatePath)
        End Get
    End Property


End Module
