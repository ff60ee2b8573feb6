' Holds the program's fixed file locations and its user settings. Every path is the running
' assembly's folder plus a fixed relative name. Each setting getter reads one key from the
' in-memory Settings.ini kept in the module field, which ReloadSettingsIni loads on first use and
' tops up with keys missing from the copy under INI\Original. Some getters keep their first result
' in a Static local, so later edits or reloads no longer change them, while the rest re-read the
' in-memory file on every call. The generic Value* properties read and write any key, but changes
' reach disk only through SaveSettings, and the extension and mime-type maps are parsed once from
' their sections for case-insensitive lookups.
Imports System.IO
Imports NorveTec.DalraLin.Playlists


Module Settings


    ''' <summary> Name and path to the installation folder </summary>
    Public ReadOnly Property ApplicationPath() As String
        Get
            ' Recomputed on every call from the CodeBase of the executing assembly, keeping only
            ' its directory part. Every other path here appends a backslash and a fixed relative
            ' name to this result, which is why it is used with no trailing separator.
            Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)
        End Get
    End Property


    ' ----- INI File Paths -----

    ''' <summary> Gets path to CAB file for SQL Server CE installation. </summary>
    Public ReadOnly Property SQLCECab() As String
        Get
            ' Like the other fixed-path properties, this only builds a string; nothing here checks
            ' that the file exists.
            Return ApplicationPath & "\sqlce.ppc.wce5.armv4i.CAB"
        End Get
    End Property

    ''' <summary> Gets path to Regex INI file. </summary>
    Public ReadOnly Property INIRegExPath() As String
        Get
            ' Each working INI path has a twin under INI\Original. ReloadSettingsIni uses the
            ' Settings pair together, treating the Original copy as the source of default keys;
            ' the other pairs are only exposed as paths here.
            Return ApplicationPath & "\INI\RegEx.ini"
        End Get
    End Property

    ''' <summary> Gets path to original Regex INI file. </summary>
    Public ReadOnly Property INIRegExOriginalPath() As String
        Get
            Return ApplicationPath & "\INI\Original\RegEx.ini"
        End Get
    End Property

    ''' <summary> Gets path to Library INI file. </summary>
    Public ReadOnly Property INILibraryPath() As String
        Get
            Return ApplicationPath & "\INI\Library.ini"
        End Get
    End Property

    ''' <summary> Gets path to original Library INI file. </summary>
    Public ReadOnly Property INILibraryOriginalPath() As String
        Get
            Return ApplicationPath & "\INI\Original\Library.ini"
        End Get
    End Property

    ''' <summary> Gets path to Settings INI file. </summary>
    Public ReadOnly Property INISettingsPath() As String
        Get
            Return ApplicationPath & "\INI\Settings.ini"
        End Get
    End Property

    ''' <summary> Gets path to original Settings INI file. </summary>
    Public ReadOnly Property INISettingsOriginalPath() As String
        Get
            Return ApplicationPath & "\INI\Original\Settings.ini"
        End Get
    End Property

    ''' <summary> Gets path to Schema INI file. </summary>
    Public ReadOnly Property INISchemaPath() As String
        Get
            Return ApplicationPath & "\INI\Schema.ini"
        End Get
    End Property

    ''' <summary> Gets path to original Schema INI file. </summary>
    Public ReadOnly Property INISchemaOriginalPath() As String
        Get
            Return ApplicationPath & "\INI\Original\Schema.ini"
        End Get
    End Property

    ''' <summary> Gets path to Events INI file. </summary>
    Public ReadOnly Property INIEventsPath() As String
        Get
            Return ApplicationPath & "\INI\Events.ini"
        End Get
    End Property

    ''' <summary> Gets path to original Events INI file. </summary>
    Public ReadOnly Property INIEventsOriginalPath() As String
        Get
            Return ApplicationPath & "\INI\Original\Events.ini"
        End Get
    End Property

    ''' <summary> Gets path to Podcasts INI file. </summary>
    Public ReadOnly Property INIPodcastsPath() As String
        Get
            Return ApplicationPath & "\INI\Podcasts.ini"
        End Get
    End Property

    ''' <summary> Gets path to original Podcasts INI file. </summary>
    Public ReadOnly Property INIPodcastsOriginalPath() As String
        Get
            Return ApplicationPath & "\INI\Original\Podcasts.ini"
        End Get
    End Property

    ''' <summary> Gets path to Controls INI file. </summary>
    Public ReadOnly Property INIControlsPath() As String
        Get
            Return ApplicationPath & "\INI\Controls.ini"
        End Get
    End Property

    ''' <summary> Gets path to original Controls INI file. </summary>
    Public ReadOnly Property INIControlsOriginalPath() As String
        Get
            Return ApplicationPath & "\INI\Original\Controls.ini"
        End Get
    End Property

    ''' <summary> Gets path to State INI file. </summary>
    Public ReadOnly Property INIStatePath() As String
        Get
            Return ApplicationPath & "\INI\State.ini"
        End Get
    End Property

    ''' <summary> Gets path to original State INI file. </summary>
    Public ReadOnly Property INIStateOriginalPath() As String
        Get
            Return ApplicationPath & "\INI\Original\State.ini"
        End Get
    End Property


    ' ----- NowPlaying Cache File Paths -----

    ''' <summary> Gets path to now playing music cache file </summary>
    Public ReadOnly Property NowPlayingMusicPath() As String
        Get
            ' The now-playing cache has one file per source (music, podcast, radio), all in the
            ' install folder root, so each source can be saved and restored apart from the others.
            Return ApplicationPath & "\NPMusic.apcache"
        End Get
    End Property

    ''' <summary> Gets path to now playing podcast cache file </summary>
    Public ReadOnly Property NowPlayingPodcastPath() As String
        Get
            Return ApplicationPath & "\NPPodcast.apcache"
        End Get
    End Property

    ''' <summary> Gets path to now playing radio cache file </summary>
    Public ReadOnly Property NowPlayingRadioPath() As String
        Get
            Return ApplicationPath & "\NPRadio.apcache"
        End Get
    End Property


    ' ----- Editor File Path -----

    ''' <summary> Gets path to editor cache file </summary>
    Public ReadOnly Property EditorPath() As String
        Get
            ' Editor.apcache uses the same folder and extension as the now-playing caches, but it
            ' is a separate file.
            Return ApplicationPath & "\Editor.apcache"
        End Get
    End Property


    ' ----- File Paths for Temporary Files That Get Deleted on Startup -----

    ''' <summary> Gets path to the temporary file used when downloading podcasts.</summary>
    Public ReadOnly Property PodcastDownloadTemporaryPath() As String
        Get
            ' Only the path is defined here; nothing in this module deletes the file.
            Return ApplicationPath & "\Download.temp"
        End Get
    End Property


    ' ----- Skin Paths and File Constants -----

    ''' <summary> Gets path to Default skin folder (used when custom skin folder missing or broken).</summary>
    Public ReadOnly Property SkinDefaultPath() As String
        Get
            ' This is the fallback that SkinPath returns whenever the configured skin cannot be
            ' used.
            Return ApplicationPath & "\Skins\Default"
        End Get
    End Property

    ''' <summary> Gets path to current custom skin folder, inside skins folder.</summary>
    Public ReadOnly Property SkinPath() As String
        Get
            ' A Static local in a module property lives for the whole process, so the skin folder
            ' is resolved once; later changes to Skin/SkinFolder, or a ReloadSettingsIni call, do
            ' not change what this returns until restart.
            Static cachedPath As String = Nothing
            If cachedPath Is Nothing Then
                ' Loads Settings.ini on first use, so this property can be read before any
                ' explicit load.
                If iniSettingsFile Is Nothing Then
                    ReloadSettingsIni()
                End If
                Dim skinValue As String
                Dim modSkinFolder As String
                With iniSettingsFile.SectionNoNull("Skin")
                    skinValue = .StringValueNoNull("SkinFolder", String.Empty)
                    ' Only a non-empty folder name is tried. For SkinFolder=Dark the candidate is
                    ' ApplicationPath & "\Skins\Dark", and it is used only if that directory
                    ' exists at the moment of the first call.
                    If skinValue <> String.Empty Then
                        modSkinFolder = ApplicationPath & "\Skins\" & skinValue
                        If Directory.Exists(modSkinFolder) Then cachedPath = modSkinFolder
                    End If
                End With
                ' An empty key, a missing key or a folder that does not exist all end up at the
                ' Default skin folder, so the result is never Nothing.
                If cachedPath Is Nothing Then cachedPath = SkinDefaultPath
            End If
            Return cachedPath
        End Get
    End Property

    ''' <summary> List of all skin folders found in Skins\ folder. </summary>
    Public ReadOnly Property AllSkins() As List(Of String)
        Get
            ' Returns bare folder names, such as "Default", not full paths, so that they can be
            ' written back as a SkinFolder value. The list is rebuilt from disk on every call.
            Dim outList As New List(Of String)
            Try
                For Each skinFolder As String In Directory.GetDirectories(ApplicationPath & "\Skins")
                    outList.Add(New DirectoryInfo(skinFolder).Name)
                Next
            Catch ex As Exception
                ErrorLog.WriteToErrorLog("Settings.AllSkins() :: Exception when enumerating all skin folders :: " & ex.ToString)
            End Try
            Return outList
        End Get
    End Property


    ' ----- Language Paths -----

    ''' <summary> List of all language folders found in Languages\ folder. </summary> 
    Public ReadOnly Property AllLanguages() As List(Of String)
        Get
            ' Same pattern as AllSkins: names only, no caching, and a logged exception yields an
            ' empty list.
            Dim outList As New List(Of String)
            Try
                For Each langFolder As String In Directory.GetDirectories(ApplicationPath & "\Languages")
                    outList.Add(New DirectoryInfo(langFolder).Name)
                Next
            Catch ex As Exception
                ErrorLog.WriteToErrorLog("Settings.AllLanguages() :: Exception when enumerating all langauge folders :: " & ex.ToString)
            End Try
            Return outList
        End Get
    End Property


    ''' <summary>
    ''' Shared by every getter and setter in the module. It stays Nothing until the first access,
    ''' when ReloadSettingsIni fills it. Every accessor checks for Nothing first, so the load order
    ''' between properties does not matter.
    ''' </summary>
    Dim iniSettingsFile As Ini.File = Nothing

    ''' <summary>
    ''' Replaces the in-memory settings with a fresh read of Settings.ini, then merges in every
    ''' section and key that exists only in the Original copy. This lets a newer default file add
    ''' keys without overwriting values the user has already set.
    ''' </summary>
    Public Sub ReloadSettingsIni()
        ' Start with fresh normal (non-original) Settings.ini
        iniSettingsFile = New Ini.File(INISettingsPath)
        ' Get original Settings.ini and write-back missing keys
        Dim originalIniSettingsFile As New Ini.File(INISettingsOriginalPath)
        Dim settingsFileModified As Boolean = False
        ' A section missing from the working file is created first, so the key loop below can
        ' write into it through Section(), which would otherwise have nothing to return.
        For Each originalSection As Ini.Section In originalIniSettingsFile.Sections
            If iniSettingsFile.Section(originalSection.Name) Is Nothing Then
                iniSettingsFile.AddSection(originalSection.Name)
                settingsFileModified = True
            End If
            For Each originalSectionKey As String In originalSection.Keys
                ' Keys starting with SCANPATH or EXCLUDEPATH (the check ignores case) are never
                ' copied from the defaults. The user's library path lists therefore come only from
                ' the working file, so a path deleted by the user is not brought back. Left
                ' returns the whole key when it is shorter than the count, so short keys simply
                ' fail the match.
                Dim currentSectionKeyPrefix As String = Left(originalSectionKey, 8).ToUpper
                If currentSectionKeyPrefix <> "SCANPATH" AndAlso Left(originalSectionKey, 11).ToUpper <> "EXCLUDEPATH" Then
                    ' A key counts as missing only when StringValue returns Nothing, so a key that
                    ' is present with an empty value keeps the user's empty value.
                    If iniSettingsFile.Section(originalSection.Name).StringValue(originalSectionKey) Is Nothing Then
                        iniSettingsFile.Section(originalSection.Name).StringValue(originalSectionKey) = originalSection.StringValue(originalSectionKey)
                        settingsFileModified = True
                    End If
                End If
            Next
        Next
        ' Writes back only when the merge actually added something, so a normal start with a
        ' complete file causes no disk write.
        If settingsFileModified Then SaveSettings()
    End Sub


    ' ----- General Settings -----

    Public ReadOnly Property FillMissingArtistOrAlbumArtistTags() As Boolean
        Get
            ' Getters like this one are not cached: each call reads the in-memory file again, so a
            ' value changed through ValueBoolean or a reload takes effect on the next read, even
            ' before it is saved.
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Library")
                Return .BooleanValueNoNull("FillMissingArtistOrAlbumArtistTags", False)
            End With
        End Get
    End Property

    Public ReadOnly Property FillMissingTagsFromPath() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Library")
                Return .BooleanValueNoNull("FillMissingTagsFromPath", False)
            End With
        End Get
    End Property

    Public ReadOnly Property OverrideTagsWithTagsFromPath() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Library")
                Return .BooleanValueNoNull("OverrideTagsWithTagsFromPath", False)
            End With
        End Get
    End Property

    Public ReadOnly Property TagsFromPathRegEx() As String
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Library")
                ' An empty string means no pattern is configured; callers must check for it before
                ' building a regular expression.
                Return .StringValueNoNull("TagsFromPathRegEx", "")
            End With
        End Get
    End Property

    Public ReadOnly Property LanguageFolder() As String
        Get
            ' Resolved once per process, like SkinPath. A non-empty General/LanguageFolder naming
            ' an existing folder under Languages wins; anything else falls back to the English
            ' folder.
            Static cachedPath As String = Nothing
            If cachedPath Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()
                Dim languageValue As String
                Dim modLanguageFolder As String
                With iniSettingsFile.SectionNoNull("General")
                    languageValue = .StringValueNoNull("LanguageFolder", String.Empty)
                    If languageValue <> String.Empty Then
                        modLanguageFolder = ApplicationPath & "\Languages\" & languageValue
                        If Directory.Exists(modLanguageFolder) Then cachedPath = modLanguageFolder
                    End If
                End With
                If cachedPath Is Nothing Then cachedPath = String.Format("{0}\Languages\English", ApplicationPath)
                ' The trim is applied to the complete path after the fallback is chosen, not to
                ' the raw key value. This means spaces inside the configured name stay in the
                ' folder checked by Directory.Exists.
                cachedPath = cachedPath.Trim
            End If
            Return cachedPath
        End Get
    End Property

    Public ReadOnly Property LanguageFolderDefault() As String
        Get
            ' Gives the same path that LanguageFolder falls back to, so callers can fall back to
            ' English text when the selected language lacks something.
            Return ApplicationPath & "\Languages\English"
        End Get
    End Property


    ''' <summary>
    ''' Returns current path to database .sdf file
    ''' </summary>
    Public ReadOnly Property DatabasePath() As String
        Get
            ' Cached for the process lifetime, so changing DatabasePath in Settings.ini takes
            ' effect only after restart.
            Static cachedDBPath As String = Nothing
            If cachedDBPath Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()
                With iniSettingsFile.SectionNoNull("General")
                    cachedDBPath = .StringValueNoNull("DatabasePath", "")
                    ' "<INSTALL>" is replaced with the install folder, so "<INSTALL>\Data\My.sdf"
                    ' becomes ApplicationPath & "\Data\My.sdf". A value that is blank after
                    ' trimming falls back to DalraLin.sdf in the install folder.
                    cachedDBPath = cachedDBPath.Trim.Replace("<INSTALL>", ApplicationPath)
                    If cachedDBPath.Length <= 0 Then cachedDBPath = ApplicationPath & "\DalraLin.sdf"
                End With
            End If
            Return cachedDBPath
        End Get
    End Property


    ''' <summary>
    ''' Returns current path to error log file (.log text file)
    ''' </summary>
    Public ReadOnly Property ErrorLogPath() As String
        Get
            ' Follows the same steps as DatabasePath: read once, trim, replace <INSTALL> with the
            ' install folder, and use Error.log in the install folder when the result is empty.
            ' For example, "<INSTALL>\Logs\app.log" becomes ApplicationPath & "\Logs\app.log".
            Static cachedPath As String = Nothing
            If cachedPath Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()
                With iniSettingsFile.SectionNoNull("General")
                    cachedPath = .StringValueNoNull("ErrorLogPath", "")
                    cachedPath = cachedPath.Trim.Replace("<INSTALL>", ApplicationPath)
                    If cachedPath.Length <= 0 Then cachedPath = String.Format("{0}\Error.log", ApplicationPath)
                End With
            End If
            Return cachedPath
        End Get
    End Property


    ''' <summary>
    ''' Gets how many rows of error log history to save into error.log
    ''' </summary>
    Public ReadOnly Property ErrorLogLengthRows() As Integer
        Get
            ' A nullable Static is used so that Nothing can mean "not read yet" while 0 remains a
            ' valid stored value. The key is read once, with 100 as the default.
            Static cachedValue As Integer? = Nothing
            If cachedValue Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()
                With iniSettingsFile.SectionNoNull("General")
                    cachedValue = .IntegerValueNoNull("ErrorLogLengthRows", 100)
                End With
            End If
            ' The Integer? is converted to Integer on return, which is safe here because the
            ' branch above always assigns a value.
            Return cachedValue
        End Get
    End Property


    Public ReadOnly Property SystemIdleTimerResetWhilePlaying() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("General")
                Return .BooleanValueNoNull("SystemIdleTimerResetWhilePlaying", False)
            End With
        End Get
    End Property


    Public ReadOnly Property VolumeLogScaling() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("General")
                Return .BooleanValueNoNull("VolumeLogScaling", False)
            End With
        End Get
    End Property


    Public ReadOnly Property UnloadOnStop() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("General")
                Return .BooleanValueNoNull("UnloadOnStop", False)
            End With
        End Get
    End Property


    ''' <summary>
    ''' Gets what percent of internal audio buffer to fill before starting playback (0-99), 50 may be a good balance value
    ''' </summary>
    Public ReadOnly Property PrebufferFill() As Integer
        Get
            ' Cached once, with a default of 50. No range check is applied here, so a value
            ' outside the 0-99 mentioned above reaches callers unchanged.
            Static cachedValue As Integer? = Nothing
            If cachedValue Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()
                With iniSettingsFile.SectionNoNull("General")
                    cachedValue = .IntegerValueNoNull("PrebufferFill", 50)
                End With
            End If
            Return cachedValue
        End Get
    End Property


    ''' <summary>
    ''' Gets internal audio buffer length in milliseconds
    ''' </summary>
    Public ReadOnly Property BufferLength() As Integer
        Get
            Static cachedValue As Integer? = Nothing
            If cachedValue Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()
                With iniSettingsFile.SectionNoNull("General")
                    ' The INI key is named BufferLen, not BufferLength, so the file must use the
                    ' short name. The value is cached with a default of 500.
                    cachedValue = .IntegerValueNoNull("BufferLen", 500)
                End With
            End If
            Return cachedValue
        End Get
    End Property


    Public ReadOnly Property SaveNPCache() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("General")
                Return .BooleanValueNoNull("SaveNPCache", True)
            End With
        End Get
    End Property


    Public ReadOnly Property UpdateNPCacheAsListUpdated() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("General")
                Return .BooleanValueNoNull("UpdateNPCacheAsListUpdated", True)
            End With
        End Get
    End Property


    Public ReadOnly Property PowerManagementDebugLogging() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("General")
                Return .BooleanValueNoNull("PowerManagementDebugLogging", False)
            End With
        End Get
    End Property


    ' ----- Playback Behavior Settings -----

    Public ReadOnly Property ShowStreamLargeTitleOnLoad() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Playback")
                Return .BooleanValueNoNull("ShowStreamLargeTitleOnLoad", False)
            End With
        End Get
    End Property


    Public ReadOnly Property TrackMusicPosition() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Playback")
                Return .BooleanValueNoNull("TrackMusicPosition", False)
            End With
        End Get
    End Property


    Public ReadOnly Property TrackPodcastPosition() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Playback")
                Return .BooleanValueNoNull("TrackPodcastPosition", False)
            End With
        End Get
    End Property


    Public ReadOnly Property FailSafePositionTracking() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Playback")
                Return .BooleanValueNoNull("FailSafePositionTracking", False)
            End With
        End Get
    End Property


    Public ReadOnly Property ShowControlsAfterNowPlayingSelect() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Playback")
                Return .BooleanValueNoNull("ShowControlsAfterNowPlayingSelect", False)
            End With
        End Get
    End Property


    ''' <summary>
    ''' Re-read on every call, with a lower bound so that callers never get a window that is too
    ''' small to use.
    ''' </summary>
    Public ReadOnly Property SeekPreviewWindow() As Integer
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            Dim windowMS As Integer
            With iniSettingsFile.SectionNoNull("Playback")
                windowMS = .IntegerValueNoNull("SeekPreviewWindow", 500)
                ' Values below 100 are raised to 100 (for example, 40 becomes 100, while 750 stays
                ' 750). There is no upper limit.
                If windowMS < 100 Then windowMS = 100
            End With
            Return windowMS
        End Get
    End Property


    Public ReadOnly Property PreviousButtonResetsTrackTimerAfter() As Integer
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Playback")
                ' Default of 2 when the key is missing. The value is not cached or range-checked.
                Return .IntegerValueNoNull("PreviousButtonResetsTrackTimerAfter", 2)
            End With
        End Get
    End Property


    ' ----- Stream Title Parsing Settings -----

    Public ReadOnly Property ParseStreamTitlesUsingRegEx() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Streams")
                Return .BooleanValueNoNull("ParseStreamTitlesUsingRegEx", True)
            End With
        End Get
    End Property


    Public ReadOnly Property UseDefaultRegExPatternOnMatchFailure() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Streams")
                Return .BooleanValueNoNull("UseDefaultRegExPatternOnMatchFailure", True)
            End With
        End Get
    End Property


    ' ----- Display Settings -----

    Public ReadOnly Property AlbumArtListDisplayMode() As AVPLPlaylistEntry.AlbumArtListDisplayModeEnum
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Display")
                ' The stored integer is cast straight to the enum with no check that it is
                ' defined, so an out-of-range number reaches callers as an undefined enum value.
                ' The default 0 is the enum's first member.
                Return CType(.IntegerValueNoNull("AlbumArtListDisplayMode", 0), AVPLPlaylistEntry.AlbumArtListDisplayModeEnum)
            End With
        End Get
    End Property


    ''' <summary>
    ''' Cache of how many albumart screen images to hold in memory, when flipping between tracks
    ''' </summary>
    Public ReadOnly Property AlbumArtListCache() As Integer
        Get
            ' Read once and cached for the process lifetime, with a default of 0.
            Static cachedValue As Integer? = Nothing
            If cachedValue Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()
                With iniSettingsFile.SectionNoNull("Display")
                    cachedValue = .IntegerValueNoNull("AlbumArtListCache", 0)
                End With
            End If
            Return cachedValue
        End Get
    End Property


    Public ReadOnly Property HowToShowButtonTimeArguments() As Integer
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Display")
                Return .IntegerValueNoNull("HowToShowButtonTimeArguments", 2)
            End With
        End Get
    End Property


    Public ReadOnly Property TabMusicVisible() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            ' Checks the other two tab flags before its own key, so at least one tab is always
            ' visible. For example, with TabPodcastsVisible=False, TabRadioVisible=False and
            ' TabMusicVisible=False, this still returns True.
            If TabPodcastsVisible = False AndAlso TabRadioVisible = False Then
                ' Always display music tab if podcasts and radio tab are hidden
                Return True
            Else
                With iniSettingsFile.SectionNoNull("Display")
                    Return .BooleanValueNoNull("TabMusicVisible", True)
                End With
            End If
        End Get
    End Property


    Public ReadOnly Property TabPodcastsVisible() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Display")
                Return .BooleanValueNoNull("TabPodcastsVisible", True)
            End With
        End Get
    End Property


    Public ReadOnly Property TabRadioVisible() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Display")
                Return .BooleanValueNoNull("TabRadioVisible", True)
            End With
        End Get
    End Property


    ' ----- Library Settings -----

    ''' <summary>
    ''' Cache array of library scan paths
    ''' </summary>
    Public ReadOnly Property LibraryScanPaths() As List(Of String)
        Get
            ' Built once from every Library key whose name begins with SCANPATH (in any case and
            ' with any suffix, such as ScanPath1 or SCANPATH_SD), in the order the section lists
            ' its keys. The cache is never cleared, so paths added later appear only after
            ' restart.
            Static cachedLibraryScanPaths As List(Of String) = Nothing
            ' The load check runs before the cache check, so a first call always has a settings
            ' file to enumerate.
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            If cachedLibraryScanPaths Is Nothing Then
                cachedLibraryScanPaths = New List(Of String)
                Dim currentPath As String
                With iniSettingsFile.SectionNoNull("Library")
                    For Each sectionKey As String In .Keys
                        If Left(sectionKey, 8).ToUpper = "SCANPATH" Then
                            currentPath = .StringValue(sectionKey)
                            If currentPath IsNot Nothing Then
                                ' A single trailing backslash is removed only when the value is
                                ' longer than one character, so "\Storage Card\Music\" becomes
                                ' "\Storage Card\Music" while a lone "\" root is kept as is.
                                If currentPath.Length > 1 AndAlso currentPath.EndsWith("\") Then
                                    ' Remove trailing "\" if it exists
                                    currentPath = currentPath.Substring(0, currentPath.Length - 1)
                                End If
                                ' Keys with an empty value are skipped, so an unused numbered slot
                                ' adds no entry.
                                If currentPath.Length > 0 Then
                                    cachedLibraryScanPaths.Add(currentPath)
                                End If
                            End If
                        End If
                    Next
                End With
            End If
            ' The same List instance is returned on every call, so a caller that changes it
            ' changes the cached list seen by everyone else.
            Return cachedLibraryScanPaths
        End Get
    End Property


    ''' <summary>
    ''' Cache array of library exclude paths
    ''' </summary>
    Public ReadOnly Property LibraryExcludePaths() As List(Of String)
        Get
            ' Mirrors LibraryScanPaths for keys beginning with EXCLUDEPATH. The values are built
            ' once, keep no single trailing backslash (except a lone "\"), skip empty values, and
            ' the shared instance is returned on every call.
            Static cachedLibraryExcludePaths As List(Of String) = Nothing
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            If cachedLibraryExcludePaths Is Nothing Then
                cachedLibraryExcludePaths = New List(Of String)
                Dim currentPath As String
                With iniSettingsFile.SectionNoNull("Library")
                    For Each sectionKey As String In .Keys
                        If Left(sectionKey, 11).ToUpper = "EXCLUDEPATH" Then
                            currentPath = .StringValue(sectionKey)
                            If currentPath IsNot Nothing Then
                                If currentPath.Length > 1 AndAlso currentPath.EndsWith("\") Then
                                    currentPath = currentPath.Substring(0, currentPath.Length - 1) ' Remove trailing "\" if it exists
                                End If
                                ' As with the scan paths, ReloadSettingsIni never copies these
                                ' keys from the Original file, so only entries the user wrote end
                                ' up here.
                                If currentPath.Length > 0 Then cachedLibraryExcludePaths.Add(currentPath)
                            End If
                        End If
                    Next
                End With
            End If
            Return cachedLibraryExcludePaths
        End Get
    End Property


    Public ReadOnly Property ShowDetailedLibraryMonitorMessages() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Library")
                Return .BooleanValueNoNull("ShowDetailedLibraryMonitorMessages", False)
            End With
        End Get
    End Property


    Public ReadOnly Property CalculateMD5Hashes() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Library")
                Return .BooleanValueNoNull("CalculateMD5Hashes", True)
            End With
        End Get
    End Property


    Public ReadOnly Property PerformFullScanOnStartup() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Library")
                Return .BooleanValueNoNull("PerformFullScanOnStartup", True)
            End With
        End Get
    End Property


    Public ReadOnly Property MonitorScannedPathsRealtime() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Library")
                Return .BooleanValueNoNull("MonitorScannedPathsRealtime", True)
            End With
        End Get
    End Property


    Public ReadOnly Property RefreshItemListAfter() As Integer
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Library")
                ' Default of 15 when the key is missing, re-read on every call.
                Return .IntegerValueNoNull("RefreshItemListAfter", 15)
            End With
        End Get
    End Property

    Public ReadOnly Property RefreshStreamURLsFromPLSAfter() As Integer
        Get
            Static cachedValue As Integer? = Nothing
            If cachedValue Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()
                With iniSettingsFile.SectionNoNull("Streams")
                    ' This value is read from the Streams section, not Library, even though it is
                    ' grouped with the library settings here. It is cached once, with a default of
                    ' 14.
                    cachedValue = .IntegerValueNoNull("RefreshStreamURLsFromPLSAfter", 14)
                End With
            End If
            Return cachedValue
        End Get
    End Property


    Public ReadOnly Property MemorizedSongsPath() As String
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            Dim songsPath As String
            With iniSettingsFile.SectionNoNull("General")
                songsPath = .StringValueNoNull("MemorizedSongsPath", "")
                ' Not cached: it is trimmed and <INSTALL> is replaced with the install folder on
                ' every call. For example, "<INSTALL>\songs.txt" becomes ApplicationPath &
                ' "\songs.txt".
                songsPath = songsPath.Trim.Replace("<INSTALL>", ApplicationPath)
                If songsPath.Length > 0 Then Return songsPath
            End With
            ' A missing or blank key falls back to a fixed absolute path that does not depend on
            ' the install folder.
            Return "\My Documents\DalraLin Memorized Songs.txt"
        End Get
    End Property


    ' ----- Control Settings -----

    Public ReadOnly Property LongPressTime() As Integer
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Control")
                ' All Control-section values are re-read on every call and returned without range
                ' checks. The defaults are 750 here, 100 for the timer intervals and 2 seconds per
                ' tick.
                Return .IntegerValueNoNull("LongPressTime", 750)
            End With
        End Get
    End Property


    Public ReadOnly Property RewTimerInterval() As Integer
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Control")
                Return .IntegerValueNoNull("RewTimerInterval", 100)
            End With
        End Get
    End Property


    Public ReadOnly Property FwdTimerInterval() As Integer
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Control")
                Return .IntegerValueNoNull("FwdTimerInterval", 100)
            End With
        End Get
    End Property


    Public ReadOnly Property RewSecondsPerTick() As Integer
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Control")
                Return .IntegerValueNoNull("RewSecondsPerTick", 2)
            End With
        End Get
    End Property


    Public ReadOnly Property FwdSecondsPerTick() As Integer
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Control")
                Return .IntegerValueNoNull("FwdSecondsPerTick", 2)
            End With
        End Get
    End Property


    ' ----- Podcast Settings -----

    Public ReadOnly Property PodcastSubscriptionInterval() As Integer
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Podcasts")
                ' A default of 0 is returned when the key is missing; callers decide what 0 means.
                Return .IntegerValueNoNull("PodcastSubscriptionInterval", 0)
            End With
        End Get
    End Property


    Public ReadOnly Property PodcastSearchInFilePath() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Podcasts")
                ' The Podcasts keys drop the Podcast prefix used in the property names, so this
                ' property reads SearchInFilePath, not PodcastSearchInFilePath.
                Return .BooleanValueNoNull("SearchInFilePath", False)
            End With
        End Get
    End Property


    Public ReadOnly Property PodcastSearchInArtist() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Podcasts")
                Return .BooleanValueNoNull("SearchInArtist", False)
            End With
        End Get
    End Property


    Public ReadOnly Property PodcastSearchInAlbumArtist() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Podcasts")
                Return .BooleanValueNoNull("SearchInAlbumArtist", False)
            End With
        End Get
    End Property


    Public ReadOnly Property PodcastSearchInTitle() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Podcasts")
                Return .BooleanValueNoNull("SearchInTitle", False)
            End With
        End Get
    End Property


    Public ReadOnly Property PodcastSearchInAlbum() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Podcasts")
                Return .BooleanValueNoNull("SearchInAlbum", False)
            End With
        End Get
    End Property


    Public ReadOnly Property PodcastSearchInGenre() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Podcasts")
                Return .BooleanValueNoNull("SearchInGenre", False)
            End With
        End Get
    End Property


    Public ReadOnly Property PodcastSearchInComments() As Boolean
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull("Podcasts")
                Return .BooleanValueNoNull("SearchInComments", False)
            End With
        End Get
    End Property


    Public ReadOnly Property PodcastSearchTerms() As String()
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            ' Joins SearchTerm1, SearchTerm2, ... with carriage returns and splits them again.
            ' With no SearchTerm1 key, the result is an array holding one empty string, not an
            ' empty array, so callers should skip empty terms.
            Return ValueListString("Podcasts", "SearchTerm", Chr(13)).Split(Chr(13))
        End Get
    End Property


    ''' <summary>
    ''' Gets a schema object, defining rules and requirements for Settings.ini.
    ''' </summary>
    Public ReadOnly Property GetSettingsSchema() As Ini.Section
        Get
            ' The Static initializer reads Schema.ini once, on the first access, and keeps it for
            ' the process. This property returns only the section named "Settings.ini" from that
            ' file.
            Static _schema As New Ini.File(INISchemaPath)
            Return _schema.SectionNoNull("Settings.ini")
        End Get
    End Property


    Public Property ValueString(ByVal section As String, ByVal iniKey As String) As String
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            ' SectionNoNull lets callers name a section that may not exist. The result is whatever
            ' StringValue gives for the key, which callers elsewhere in this module treat as
            ' Nothing when the key is absent.
            Return iniSettingsFile.SectionNoNull(section).StringValue(iniKey)
        End Get
        Set(ByVal Value As String)
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            ' Changes only the in-memory file; SaveSettings must be called to persist it. Cached
            ' getters will not see the new value until restart.
            iniSettingsFile.SectionNoNull(section).StringValue(iniKey) = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores a list as numbered keys (iniKey plus 1, 2, 3, ...) under one section, and exposes it
    ''' as a single delimited string.
    ''' </summary>
    Public Property ValueListString(ByVal section As String, ByVal iniKey As String, ByVal delimiter As Char) As String
        Get
            Dim outString As String
            outString = ""
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            With iniSettingsFile.SectionNoNull(section)
                Dim listIndex As Integer = 1
                ' Reading stops at the first missing number. For example, with SearchTerm1=a,
                ' SearchTerm2=b and SearchTerm4=d, the result is "a" & delimiter & "b", and
                ' SearchTerm4 is never reached.
                Dim listOut As String = ValueString(section, String.Format("{0}{1}", iniKey, listIndex.ToString))
                Do Until listOut Is Nothing
                    ' The delimiter is written only between items, so a single-item list has no
                    ' delimiter and an empty list returns "".
                    If listIndex > 1 Then outString &= delimiter
                    outString &= listOut
                    listIndex += 1
                    listOut = ValueString(section, String.Format("{0}{1}", iniKey, listIndex.ToString))
                Loop
            End With
            Return outString
        End Get
        Set(ByVal Value As String)
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            ' Remove all existing keys in list
            Dim listKey As String
            ' First gathers the names of the consecutive existing keys from number 1 upward, using
            ' the same stop-at-first-gap rule as the getter. Only that unbroken run is removed
            ' below.
            Dim listIndex As Integer = 1
            Dim listKeys As New List(Of String)
            listKey = String.Format("{0}{1}", iniKey, listIndex.ToString)
            Dim listOut As String = ValueString(section, listKey)
            Do Until listOut Is Nothing
                listKeys.Add(listKey)
                listIndex += 1
                listKey = String.Format("{0}{1}", iniKey, listIndex.ToString)
                listOut = ValueString(section, listKey)
            Loop
            ' Removal happens after the scan finishes, because removing during the scan would end
            ' the ValueString lookups at the first removed key.
            For Each str As String In listKeys
                iniSettingsFile.Section(section).Remove(str)
            Next
            ' Save new list keys
            listIndex = 1
            ' Each piece is trimmed, empty pieces are dropped, and the rest are numbered again
            ' from 1. For example, "x, ,y" with a ',' delimiter becomes Key1=x and Key2=y.
            For Each listStr As String In Value.Split(delimiter)
                listStr = listStr.Trim
                If listStr.Length > 0 Then
                    iniSettingsFile.Section(section).Add(String.Format("{0}{1}", iniKey, listIndex.ToString), listStr)
                    listIndex += 1
                End If
            Next
        End Set
    End Property

    Public Property ValueInteger(ByVal section As String, ByVal iniKey As String) As Integer?
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            ' Returns Integer? so that a missing key can be told apart from a stored 0. The setter
            ' below updates memory only, like ValueString.
            Return iniSettingsFile.SectionNoNull(section).IntegerValue(iniKey)
        End Get
        Set(ByVal Value As Integer?)
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            iniSettingsFile.SectionNoNull(section).IntegerValue(iniKey) = Value
        End Set
    End Property

    Public Property ValueLong(ByVal section As String, ByVal iniKey As String) As Long?
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            ' Same contract as ValueInteger, but for values that need the Long range.
            Return iniSettingsFile.SectionNoNull(section).LongValue(iniKey)
        End Get
        Set(ByVal Value As Long?)
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            iniSettingsFile.SectionNoNull(section).LongValue(iniKey) = Value
        End Set
    End Property

    Public Property ValueBoolean(ByVal section As String, ByVal iniKey As String) As Boolean?
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            ' Nullable like the other typed accessors; a key that is missing gives Nothing, not
            ' False.
            Return iniSettingsFile.SectionNoNull(section).BooleanValue(iniKey)
        End Get
        Set(ByVal Value As Boolean?)
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            iniSettingsFile.SectionNoNull(section).BooleanValue(iniKey) = Value
        End Set
    End Property

    Public Sub SaveSettings()
        ' Does nothing when the settings were never loaded, so calling it early neither creates
        ' nor overwrites Settings.ini. Otherwise it writes the whole in-memory file, including
        ' unsaved Value* changes, to the working path.
        If iniSettingsFile IsNot Nothing Then iniSettingsFile.Save(INISettingsPath, True)
    End Sub

    ''' <summary>
    ''' Gets a list object, containing all extension map key values for a section, when given a comma-delimited string of extensions.
    ''' </summary>
    Private Function ParseExtensionMapValue(ByVal str As String) As List(Of String)
        Dim outList As New List(Of String)
        ' Splits on commas, trims each piece and drops empty ones. For example, " mp3, mp2,,"
        ' gives {"mp3", "mp2"}.
        For Each listItem As String In str.Split(",")
            listItem = listItem.Trim
            If listItem.Length > 0 Then outList.Add(listItem)
        Next
        Return outList
    End Function

    ''' <summary>
    ''' Gets a list object, containing all mimetype map key values for a section, when given a semicolon-delimited string of mimetypes.
    ''' </summary>
    Private Function ParseMimeMapValue(ByVal str As String) As List(Of String)
        Dim outList As New List(Of String)
        ' Same as ParseExtensionMapValue but splits on semicolons, since mime types are listed as,
        ' for example, "audio/mpeg; audio/x-mp3".
        For Each listItem As String In str.Split(";")
            listItem = listItem.Trim
            If listItem.Length > 0 Then outList.Add(listItem)
        Next
        Return outList
    End Function


    ''' <summary>
    ''' Array of audio file extension to file type maps
    ''' </summary>
    Public ReadOnly Property GetAudioExtensionMaps() As List(Of AudioExtensionMap)
        Get
            ' This Static list is filled at most once while it has entries. If the ExtensionMap
            ' section gives no extensions at all, the list stays empty and parsing is tried again
            ' on every call.
            Static cachedAudioExtensionMaps As New List(Of AudioExtensionMap)
            If cachedAudioExtensionMaps.Count <= 0 Then
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()
                With iniSettingsFile.SectionNoNull("ExtensionMap")
                    ' The order in which types are added (MP3, OGG, WMA, FLAC, WAV) is the lookup
                    ' order, so if one extension is listed under two types, the earlier type wins
                    ' in GetAudioExtensionMapForFile.
                    For Each ext As String In ParseExtensionMapValue(.StringValueNoNull("MP3_Extensions", ""))
                        cachedAudioExtensionMaps.Add(New AudioExtensionMap(ext, AudioFileType.MP3))
                    Next
                    For Each ext As String In ParseExtensionMapValue(.StringValueNoNull("OGG_Extensions", ""))
                        cachedAudioExtensionMaps.Add(New AudioExtensionMap(ext, AudioFileType.OGG))
                    Next
                    For Each ext As String In ParseExtensionMapValue(.StringValueNoNull("WMA_Extensions", ""))
                        cachedAudioExtensionMaps.Add(New AudioExtensionMap(ext, AudioFileType.WMA))
                    Next
                    For Each ext As String In ParseExtensionMapValue(.StringValueNoNull("FLAC_Extensions", ""))
                        cachedAudioExtensionMaps.Add(New AudioExtensionMap(ext, AudioFileType.FLAC))
                    Next
                    For Each ext As String In ParseExtensionMapValue(.StringValueNoNull("WAV_Extensions", ""))
                        cachedAudioExtensionMaps.Add(New AudioExtensionMap(ext, AudioFileType.WAV))
                    Next
                End With
            End If
            Return cachedAudioExtensionMaps
        End Get
    End Property


    ''' <summary>
    ''' Class that maps a type of audio to a file extension
    ''' </summary>
    Public Class AudioExtensionMap

        ''' <summary>
        ''' The parameterless constructor leaves Extension as Nothing. FileSpec should not be read
        ''' before Extension is set, because it caches its first result.
        ''' </summary>
        Sub New()
        End Sub

        Sub New(ByVal ext As String, ByVal tp As AudioFileType)
            Me.Extension = ext
            Me.Type = tp
        End Sub


        ''' <summary> Gets file extension, with no preceding dot. </summary>
        Public Extension As String

        ''' <summary> Gets appropriate audio file type enum </summary>
        Public Type As AudioFileType

        ''' <summary> Gets a file spec that is appropriate to use for matching a number of files with specified extension.
        ''' </summary>
        Public ReadOnly Property FileSpec() As String
            Get
                ' A Static local in an instance property is kept per object, so the spec is built
                ' from Extension on the first read (for example, "mp3" gives "*.mp3") and a later
                ' change to Extension is not reflected.
                Static _fileSpec As String = "*." & Extension
                Return _fileSpec
            End Get
        End Property

    End Class


    ''' <summary>
    ''' Gets an audio extension map object (all audio file types should be returned) for a given filename.
    ''' </summary>
    Public ReadOnly Property GetAudioExtensionMapForFile(ByVal filename As String) As AudioExtensionMap
        Get
            ' Path.GetExtension includes the dot, such as ".MP3". A name without an extension
            ' gives an empty string, which fails the length check below, so Nothing is returned.
            Dim ext As String = Path.GetExtension(filename)
            If ext IsNot Nothing Then
                ' Every dot is removed, not just the leading one, so the value matches the dotless
                ' extensions stored in the map.
                ext = ext.Replace(".", "").Trim
                If ext.Length > 0 Then
                    For Each audioMap As AudioExtensionMap In GetAudioExtensionMaps
                        ' The comparison ignores case, so "Song.MP3" matches a map entry of "mp3".
                        ' The first matching entry in map order wins.
                        If String.Compare(audioMap.Extension, ext, True) = 0 Then
                            ' Returns a new copy instead of the cached entry, so a caller changing
                            ' Extension or Type cannot alter the shared list. The copy's FileSpec
                            ' is built fresh from the stored extension.
                            Return New AudioExtensionMap(audioMap.Extension, audioMap.Type)
                        End If
                    Next
                End If
            End If
            ' Nothing means the extension is not configured as audio, which callers can use to
            ' skip files that are not audio.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Array of playlist file extension to playlist file type maps
    ''' </summary>
    Public ReadOnly Property GetPlaylistExtensionMaps() As List(Of PlaylistExtensionMap)
        Get
            ' Built the same way as the audio extension maps: filled once while it has entries,
            ' and searched in the order AVPL, M3U, PLS.
            Static cachedPlaylistExtensionMaps As New List(Of PlaylistExtensionMap)
            If cachedPlaylistExtensionMaps.Count <= 0 Then
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()
                With iniSettingsFile.SectionNoNull("ExtensionMap")
                    For Each ext As String In ParseExtensionMapValue(.StringValueNoNull("AVPL_Extensions", ""))
                        cachedPlaylistExtensionMaps.Add(New PlaylistExtensionMap(ext, PlaylistFileType.AVPL))
                    Next
                    For Each ext As String In ParseExtensionMapValue(.StringValueNoNull("M3U_Extensions", ""))
                        cachedPlaylistExtensionMaps.Add(New PlaylistExtensionMap(ext, PlaylistFileType.M3U))
                    Next
                    For Each ext As String In ParseExtensionMapValue(.StringValueNoNull("PLS_Extensions", ""))
                        cachedPlaylistExtensionMaps.Add(New PlaylistExtensionMap(ext, PlaylistFileType.PLS))
                    Next
                End With
            End If
            Return cachedPlaylistExtensionMaps
        End Get
    End Property


    ''' <summary>
    ''' Class that maps a type of playlist to a file extension
    ''' </summary>
    Public Class PlaylistExtensionMap

        Sub New()
        End Sub

        ''' <summary>
        ''' Unlike the parameterless constructor, this one sets both fields before FileSpec can be
        ''' read.
        ''' </summary>
        Sub New(ByVal ext As String, ByVal tp As PlaylistFileType)
            Me.Extension = ext
            Me.Type = tp
        End Sub


        ''' <summary> Gets file extension, with no preceding dot. </summary>
        Public Extension As String

        ''' <summary> Gets appropriate playlist file type enum </summary>
        Public Type As PlaylistFileType

        ''' <summary> 
        ''' Gets a file spec that is appropriate to use for matching a number of files with specified extension.
        ''' </summary>
        Public ReadOnly Property FileSpec() As String
            Get
                ' The spec is cached per instance on first read, so it reflects Extension as it
                ' was at that moment.
                Static _fileSpec As String = "*." & Extension
                Return _fileSpec
            End Get
        End Property

    End Class


    ''' <summary>
    ''' Gets a playlist extension map object for a given filename.
    ''' </summary>
    Public ReadOnly Property GetPlaylistExtensionMapForFile(ByVal filename As String) As PlaylistExtensionMap
        Get
            ' Uses the same matching rules as the audio lookup: the dots are stripped, the
            ' comparison ignores case, the first match wins and a fresh copy is returned. A
            ' missing or unknown extension gives Nothing.
            Dim ext As String = Path.GetExtension(filename)
            If ext IsNot Nothing Then
                ext = ext.Replace(".", "").Trim
                If ext.Length > 0 Then
                    For Each fileMap As PlaylistExtensionMap In GetPlaylistExtensionMaps
                        If String.Compare(fileMap.Extension, ext, True) = 0 Then
                            Return New PlaylistExtensionMap(fileMap.Extension, fileMap.Type)
                        End If
                    Next
                End If
            End If
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Array of audio mime types to file type maps
    ''' </summary>
    Public ReadOnly Property GetAudioMimeMaps() As List(Of AudioMimeMap)
        Get
            ' Filled once from the MimeMap section, whose keys are the short lowercase type names
            ' (mp3, ogg, wma, flac, wav), each holding a semicolon-separated list of mime types.
            Static cachedAudioMimeMaps As New List(Of AudioMimeMap)
            If cachedAudioMimeMaps.Count <= 0 Then
                If iniSettingsFile Is Nothing Then ReloadSettingsIni()
                With iniSettingsFile.SectionNoNull("MimeMap")
                    For Each mime As String In ParseMimeMapValue(.StringValueNoNull("mp3", ""))
                        cachedAudioMimeMaps.Add(New AudioMimeMap(mime, AudioFileType.MP3))
                    Next
                    For Each mime As String In ParseMimeMapValue(.StringValueNoNull("ogg", ""))
                        cachedAudioMimeMaps.Add(New AudioMimeMap(mime, AudioFileType.OGG))
                    Next
                    For Each mime As String In ParseMimeMapValue(.StringValueNoNull("wma", ""))
                        cachedAudioMimeMaps.Add(New AudioMimeMap(mime, AudioFileType.WMA))
                    Next
                    For Each mime As String In ParseMimeMapValue(.StringValueNoNull("flac", ""))
                        cachedAudioMimeMaps.Add(New AudioMimeMap(mime, AudioFileType.FLAC))
                    Next
                    For Each mime As String In ParseMimeMapValue(.StringValueNoNull("wav", ""))
                        cachedAudioMimeMaps.Add(New AudioMimeMap(mime, AudioFileType.WAV))
                    Next
                End With
            End If
            Return cachedAudioMimeMaps
        End Get
    End Property


    ''' <summary>
    ''' Class that maps a mimetype to an audio file type
    ''' </summary>
    Public Class AudioMimeMap

        Sub New()
        End Sub

        ''' <summary>
        ''' Pairs one mime string with the audio type whose MimeMap key listed it.
        ''' </summary>
        Sub New(ByVal mm As String, ByVal tp As AudioFileType)
            Me.Mime = mm
            Me.Type = tp
        End Sub

        ''' <summary> Gets mimetype </summary>
        Public Mime As String

        ''' <summary> Gets appropriate audio file type enum </summary>
        Public Type As AudioFileType

    End Class


    ''' <summary>
    ''' Gets the file extension (with leading "."), for a given audio mimetype.
    ''' </summary>
    Public ReadOnly Property GetAudioExtensionForMimeType(ByVal mime As String) As String
        Get
            ' The mime string is trimmed before matching, so " audio/mpeg " matches the same way
            ' as "audio/mpeg". A blank value returns Nothing without searching.
            mime = mime.Trim
            If mime.Length > 0 Then
                For Each audioMap As AudioMimeMap In GetAudioMimeMaps
                    If String.Compare(audioMap.Mime, mime, True) = 0 Then
                        ' The extension comes from the matched file type, not from the configured
                        ' ExtensionMap. For example, any mime listed under the mp3 key returns
                        ' ".mp3", with its leading dot, whatever MP3_Extensions contains.
                        Select Case audioMap.Type
                            Case AudioFileType.FLAC : Return ".flac"
                            Case AudioFileType.MP3 : Return ".mp3"
                            Case AudioFileType.OGG : Return ".ogg"
                            Case AudioFileType.WAV : Return ".wav"
                            Case AudioFileType.WMA : Return ".wma"
                        End Select
                    End If
                Next
            End If
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' The underlying numbers follow declaration order starting at 0, so WAV is 0 and FLAC is 4.
    ''' This order is separate from the order used when building the maps.
    ''' </summary>
    Public Enum AudioFileType
        WAV
        MP3
        OGG
        WMA
        FLAC
    End Enum


    ''' <summary>
    ''' AVPL is 0, M3U is 1 and PLS is 2, in declaration order.
    ''' </summary>
    Public Enum PlaylistFileType
        AVPL
        M3U
        PLS
    End Enum


#Region "Generic Settings Methods"

    ''' <summary>
    ''' Gets specified string setting, if it exists in Settings.ini, otherwise returns Nothing.
    ''' </summary>
    Public ReadOnly Property GetSetting(ByVal section As String, ByVal key As String) As String
        Get
            If iniSettingsFile Is Nothing Then ReloadSettingsIni()
            ' Unlike ValueString, this uses Section rather than SectionNoNull, so a missing
            ' section returns Nothing instead of going through the no-null section path.
            If iniSettingsFile.Section(section) IsNot Nothing Then
                Return iniSettingsFile.Section(section).StringValue(key)
            Else
                Return Nothing
            End If
        End Get
    End Property

#End Region

#Region "State Settings Methods"

    Public ReadOnly Property GetStateINI() As NorveTec.Ini.File
        Get
            ' A new object is built from the current State.ini on every call. It is kept apart
            ' from the cached Settings.ini, so callers must save any changes through the object
            ' they received.
            Return New NorveTec.Ini.File(INIStatePath)
        End Get
    End Property

#End Region

End Module
