' Supplies the skin images and colors the UI asks for, each looked up when first read. A bitmap
' property calls GetSkinImageFile once through a Static local. That function looks in
' Settings.SkinPath, then in Settings.SkinDefaultPath, and otherwise returns a copy of a generated
' checkerboard placeholder while writing to the error log. A color property loads skin.ini from
' Settings.SkinPath into the shared iniSettingsFile when it is still Nothing, picks a named
' section, and passes the key's text to ParseColors, which turns "R,G,B" into a Color or gives
' black on bad input. Both kinds read Settings on first access, so the skin paths must be set
' before any of these properties is first read.
Imports System.Drawing
Imports NorveTec.Ini
Imports NorveTec.ErrorLog

''' <summary>
''' This contains all the settings for skins.
''' </summary>
Public Module Skin
    ''' <summary>
    ''' Parsed skin.ini shared by every color property. It stays Nothing until the first color read,
    ''' when ReloadSkinINIFile fills it. Only that call, guarded by an Is Nothing check, assigns it,
    ''' so once loaded it is not reread by this module even if Settings.SkinPath changes.
    ''' </summary>
    Private iniSettingsFile As File = Nothing

#Region "Bitmaps"

    ''' <summary>
    ''' Resolves a skin image by bare file name in three tiers: the custom skin folder, the default
    ''' skin folder, then a placeholder. Folder and name are joined with a backslash, so fn must
    ''' carry no leading separator, e.g. "Button_Play_Normal.png" gives
    ''' SkinPath\Button_Play_Normal.png. Each file found produces a new Bitmap. The properties below
    ''' call this only once each and keep that result.
    ''' </summary>
    Private Function GetSkinImageFile(ByVal fn As String) As Bitmap
        ' First tier: a file present in the active skin folder is used as is, and nothing is
        ' logged.
        If IO.File.Exists(Settings.SkinPath & "\" & fn) Then
            Return New Bitmap(Settings.SkinPath & "\" & fn)
        Else
            ' Second tier, reached only when the custom skin lacks the file. The image comes from
            ' the default skin, and the log records the custom-skin path that was missing.
            If IO.File.Exists(Settings.SkinDefaultPath & "\" & fn) = True Then
                ErrorLog.WriteToErrorLog("BITMNAP NOT FOUND IN CUSTOM SKIN :: " & Settings.SkinPath & "\" & fn)
                Return New Bitmap(Settings.SkinDefaultPath & "\" & fn)
            End If
        End If

        ' Static keeps one placeholder across all calls of this function. It is drawn the first
        ' time both folders miss and reused for every later miss.
        Static noImageBMP As Bitmap = Nothing

        If noImageBMP Is Nothing = True Then
            ' 60 by 60 pixels holds a 6 by 6 grid of 12-pixel cells, matching the loop bounds 0 To
            ' 5 and the cell size 12 below.
            noImageBMP = New Bitmap(60, 60)

            Using g As Graphics = Graphics.FromImage(noImageBMP)
                Dim b1 As New SolidBrush(Color.OrangeRed)
                Dim b2 As New SolidBrush(Color.Blue)

                For col As Integer = 0 To 5
                    For row As Integer = 0 To 5
                        ' Even col+row gives OrangeRed and odd gives Blue, so every pair of
                        ' neighbours differs. Cell (0,0) is OrangeRed over pixels 0-11. Cell (1,0)
                        ' is Blue over x 12-23. Cell (1,1) is OrangeRed again.
                        If (col + row) Mod 2 = 0 Then
                            g.FillRectangle(b1, col * 12, row * 12, 12, 12)
                        Else
                            g.FillRectangle(b2, col * 12, row * 12, 12, 12)
                        End If
                    Next row
                Next col
            End Using
        End If

        ' Reached only when neither folder holds the file. The message quotes the custom-skin
        ' path, not the default one.
        ErrorLog.WriteToErrorLog("BITMAP NOT FOUND IN DEFAULT OR CUSTOM SKIN:: " & Settings.SkinPath & "\" & fn)
        ' Returns a new Bitmap built from the placeholder, not the placeholder itself. Each caller
        ' gets a separate image object, while the static original stays as the template for later
        ' misses.
        Return New Bitmap(noImageBMP)
    End Function

    ''' <summary>
    ''' Bitmap properties share this pattern. The Static local is initialized once, on the first
    ''' read, and every later read returns that same Bitmap object. All callers therefore share one
    ''' instance, and a change to Settings.SkinPath after the first read does not affect it.
    ''' </summary>
    Public ReadOnly Property SkinBitmapBottomRow_DB() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("BottomRow_DB.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' Same pattern as the DB entry. Loading is deferred until the first read, so an unused
    ''' bottom-row image never touches the disk or the error log.
    ''' </summary>
    Public ReadOnly Property SkinBitmapBottomRow_Music() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("BottomRow_Music.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' Loads BottomRow_Playlist.png through the same custom, default, placeholder chain. A miss in
    ''' both folders still yields a usable 60 by 60 image, not Nothing.
    ''' </summary>
    Public ReadOnly Property SkinBitmapBottomRow_Playlist() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("BottomRow_Playlist.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapBottomRow_Podcast() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("BottomRow_Podcast.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapBottomRow_Radio() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("BottomRow_Radio.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapBottomRow_Settings() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("BottomRow_Settings.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' The HL variants load BottomRowHL_ files. These are separate images from the plain BottomRow_
    ''' set, with the same six suffixes.
    ''' </summary>
    Public ReadOnly Property SkinBitmapBottomRowHL_DB() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("BottomRowHL_DB.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' Each HL file has its own Static, so the highlighted and plain images for one entry are
    ''' loaded and logged independently.
    ''' </summary>
    Public ReadOnly Property SkinBitmapBottomRowHL_Music() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("BottomRowHL_Music.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapBottomRowHL_Playlist() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("BottomRowHL_Playlist.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapBottomRowHL_Podcast() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("BottomRowHL_Podcast.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapBottomRowHL_Radio() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("BottomRowHL_Radio.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapBottomRowHL_Settings() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("BottomRowHL_Settings.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' FloatingIcon_ files use the same six suffixes as the bottom row: DB, Music, Playlist,
    ''' Podcast, Radio and Settings.
    ''' </summary>
    Public ReadOnly Property SkinBitmapFloatingIcon_DB() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("FloatingIcon_DB.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapFloatingIcon_Music() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("FloatingIcon_Music.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapFloatingIcon_Playlist() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("FloatingIcon_Playlist.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapFloatingIcon_Podcast() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("FloatingIcon_Podcast.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapFloatingIcon_Radio() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("FloatingIcon_Radio.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapFloatingIcon_Settings() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("FloatingIcon_Settings.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' Loads TopLabel_Background.png. A missing file falls back exactly as the button images do.
    ''' </summary>
    Public ReadOnly Property SkinBitmapTopLabel_Background() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("TopLabel_Background.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' The file name has no TopLabel_ prefix, so the skin folder must hold MemorizedIcon.png under
    ''' that bare name.
    ''' </summary>
    Public ReadOnly Property SkinBitmapTopLabel_MemorizedIcon() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("MemorizedIcon.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' Status bar images come as Top and Bottom pairs, with a matching Highlight pair further down.
    ''' </summary>
    Public ReadOnly Property SkinBitmapStatusBar_Top() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("StatusBar_Top.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapStatusBar_Bottom() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("StatusBar_Bottom.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' The highlight pair uses the StatusBarHighlight_ prefix, not StatusBar_ with a suffix.
    ''' </summary>
    Public ReadOnly Property SkinBitmapStatusBarHighlight_Top() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("StatusBarHighlight_Top.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapStatusBarHighlight_Bottom() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("StatusBarHighlight_Bottom.png")
            Return bmp
        End Get
    End Property


#Region "Main control buttons"
    ''' <summary>
    ''' Main control buttons each come in Normal, Down and Inactive states. Each state is a separate
    ''' file named Button_&lt;name&gt;_&lt;state&gt;.png, with its own Static and its own fallback.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_StopNormal() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Stop_Normal.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_StopDown() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Stop_Down.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_StopInactive() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Stop_Inactive.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' Play, Pause and Stop each need all three state files. One missing state shows the
    ''' placeholder only for that state.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_PlayNormal() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Play_Normal.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_PlayDown() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Play_Down.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_PlayInactive() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Play_Inactive.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_PauseNormal() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Pause_Normal.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_PauseDown() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Pause_Down.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_PauseInactive() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Pause_Inactive.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' The file name shortens Forward to Fwd, so the skin must provide Button_Fwd_Normal.png.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_ForwardNormal() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Fwd_Normal.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_ForwardDown() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Fwd_Down.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_ForwardInactive() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Fwd_Inactive.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' The file name shortens Rewind to Rew, e.g. Button_Rew_Normal.png.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_RewindNormal() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Rew_Normal.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_RewindDown() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Rew_Down.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_RewindInactive() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Rew_Inactive.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' SkipAhead and SkipBack keep their full names in the file names, unlike Forward and Rewind.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_SkipAheadNormal() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_SkipAhead_Normal.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_SkipAheadDown() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_SkipAhead_Down.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_SkipAheadInactive() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_SkipAhead_Inactive.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_SkipBackNormal() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_SkipBack_Normal.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_SkipBackDown() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_SkipBack_Down.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_SkipBackInactive() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_SkipBack_Inactive.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' The three Memorize states load Button_Memorize_ files.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_MemorizeNormal() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Memorize_Normal.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_MemorizeDown() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Memorize_Down.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_MemorizeInactive() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_Memorize_Inactive.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' VolumeToggle follows the same three-state file naming.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_VolumeToggleNormal() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_VolumeToggle_Normal.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_VolumeToggleDown() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_VolumeToggle_Down.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_VolumeToggleInactive() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_VolumeToggle_Inactive.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' Despite the SkinBitmapButton_ prefix, the file is TrackSlider_Empty.png, with no Button_
    ''' part and no state suffix.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_TrackSlider_Empty() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("TrackSlider_Empty.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_TrackSlider_Full() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("TrackSlider_Full.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' The thumb image is loaded separately from the Empty and Full track images.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_TrackSlider_Thumb() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("TrackSlider_Thumb.png")
            Return bmp
        End Get
    End Property
    ''' <summary>
    ''' JumpToEntry returns to the three-state Button_ naming.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_JumpToEntryNormal() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_JumpToEntry_Normal.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_JumpToEntryDown() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_JumpToEntry_Down.png")
            Return bmp
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_JumpToEntryInactive() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_JumpToEntry_Inactive.png")
            Return bmp
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The volume images are named Volume_Empty.png and Volume_Full.png. The properties sit outside
    ''' the Main control buttons region but are loaded the same way.
    ''' </summary>
    Public ReadOnly Property VolumeForm_BitmapEmpty() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Volume_Empty.png")
            Return bmp
        End Get
    End Property

    Public ReadOnly Property VolumeForm_BitmapFull() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Volume_Full.png")
            Return bmp
        End Get
    End Property

#Region "New Form buttons for MainForm"
    ''' <summary>
    ''' PreviousScene is shortened to PrevScene in the file name, e.g. Button_PrevScene_Normal.png.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_PreviousSceneNormal() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_PrevScene_Normal.png")
            Return bmp
        End Get
    End Property

    Public ReadOnly Property SkinBitmapButton_PreviousSceneDown() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_PrevScene_Down.png")
            Return bmp
        End Get
    End Property

    Public ReadOnly Property SkinBitmapButton_PreviousSceneInactive() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_PrevScene_Inactive.png")
            Return bmp
        End Get
    End Property

    ''' <summary>
    ''' NextScene keeps its full name in the file, as Button_NextScene_&lt;state&gt;.png.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_NextSceneNormal() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_NextScene_Normal.png")
            Return bmp
        End Get
    End Property

    Public ReadOnly Property SkinBitmapButton_NextSceneDown() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_NextScene_Down.png")
            Return bmp
        End Get
    End Property

    Public ReadOnly Property SkinBitmapButton_NextSceneInactive() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_NextScene_Inactive.png")
            Return bmp
        End Get
    End Property

    ''' <summary>
    ''' The OpenAudio, OpenPlaylist and OpenURL buttons each follow the three-state naming, giving
    ''' nine files in this region.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_OpenAudioNormal() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_OpenAudio_Normal.png")
            Return bmp
        End Get
    End Property

    Public ReadOnly Property SkinBitmapButton_OpenAudioDown() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_OpenAudio_Down.png")
            Return bmp
        End Get
    End Property

    Public ReadOnly Property SkinBitmapButton_OpenAudioInactive() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_OpenAudio_Inactive.png")
            Return bmp
        End Get
    End Property

    Public ReadOnly Property SkinBitmapButton_OpenPlaylistNormal() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_OpenPlaylist_Normal.png")
            Return bmp
        End Get
    End Property

    Public ReadOnly Property SkinBitmapButton_OpenPlaylistDown() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_OpenPlaylist_Down.png")
            Return bmp
        End Get
    End Property

    Public ReadOnly Property SkinBitmapButton_OpenPlaylistInactive() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_OpenPlaylist_Inactive.png")
            Return bmp
        End Get
    End Property

    ''' <summary>
    ''' Loads Button_OpenURL_Normal.png. A missing file falls back as the others do.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_OpenURLNormal() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_OpenURL_Normal.png")
            Return bmp
        End Get
    End Property

    Public ReadOnly Property SkinBitmapButton_OpenURLDown() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_OpenURL_Down.png")
            Return bmp
        End Get
    End Property

    Public ReadOnly Property SkinBitmapButton_OpenURLInactive() As Bitmap
        Get
            Static bmp As Bitmap = GetSkinImageFile("Button_OpenURL_Inactive.png")
            Return bmp
        End Get
    End Property

#End Region

#End Region

#Region "Colors"
    ''' <summary>
    ''' Builds the path from Settings.SkinPath plus "\skin.ini". Unlike the bitmaps, there is no
    ''' lookup in Settings.SkinDefaultPath. The color getters call this only while iniSettingsFile
    ''' is Nothing.
    ''' </summary>
    Private Sub ReloadSkinINIFile()
        iniSettingsFile = New File(Settings.SkinPath & "\skin.ini")
    End Sub

    ''' <summary>
    ''' Converts an "R,G,B" string of three decimal integers to an opaque Color. Each component is
    ''' clamped to 0-255, so "300,-5,10" gives (255, 0, 10). Nothing, a part count other than three
    ''' ("1,2" or "1,2,3,4"), or text Int32.Parse rejects, such as "a,b,c", all give Color.Black.
    ''' </summary>
    Private Function ParseColors(ByVal str As String) As Color
        Try
            ' A key absent from skin.ini can arrive here as Nothing. It is turned into black
            ' before Split could fail.
            If str Is Nothing = True Then Return Color.Black

            ' Splits on commas only. An alpha value would add a fourth part and fall to black at
            ' the count check.
            Dim value = str.Split(","c)

            If value.Count <> 3 Then Return Color.Black
            ' Int32.Parse with default styles accepts surrounding spaces and a leading sign, so "
            ' 10, 20, 30" parses. Text such as "1.5", or a number beyond Int32 range, throws and
            ' lands in the Catch.
            Dim r = Int32.Parse(value(0))
            Dim g = Int32.Parse(value(1))
            Dim b = Int32.Parse(value(2))

            ' Clamping first means Color.FromArgb, which rejects components outside 0-255, never
            ' throws here. "256,0,0" becomes (255,0,0).
            If r > 255 Then r = 255
            If g > 255 Then g = 255
            If b > 255 Then b = 255

            If r < 0 Then r = 0
            If g < 0 Then g = 0
            If b < 0 Then b = 0

            Return Color.FromArgb(r, g, b)
        Catch ex As Exception
            ' Any parse failure gives black, so no exception from skin.ini text reaches a caller.
            Return Color.Black
        End Try
    End Function

#Region "Lists"
    ''' <summary>
    ''' Color properties share this shape. backingField is a nullable Color that starts as Nothing.
    ''' While it holds no value, the getter ensures iniSettingsFile is loaded, takes the Lists
    ''' section and parses the TextColorPrimary key. A missing or malformed value therefore shows as
    ''' black.
    ''' </summary>
    Public ReadOnly Property ListTextColorPrimary() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                ' The first color read from any section triggers the load of skin.ini. Later reads
                ' from any property reuse the same iniSettingsFile.
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                ' The section name is passed as is, so the section names in skin.ini must match
                ' "Lists".
                Dim section = iniSettingsFile.SectionNoNull("Lists")

                ' The key's text goes to ParseColors, which handles Nothing and malformed text by
                ' returning black.
                Return ParseColors(section.StringValue("TextColorPrimary"))
            Else
                ' Returns the stored nullable value converted to Color. This is reached only when
                ' backingField already has a value.
                Return backingField
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads key TextColorSecondary from Lists, with the same lookup and black fallback as
    ''' ListTextColorPrimary.
    ''' </summary>
    Public ReadOnly Property ListTextColorSecondary() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Lists")

                Return ParseColors(section.StringValue("TextColorSecondary"))
            Else
                Return backingField
            End If
        End Get
    End Property
    Public ReadOnly Property ListTextColorHighlight() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Lists")

                Return ParseColors(section.StringValue("TextColorHighlight"))
            Else
                Return backingField
            End If
        End Get
    End Property
    ''' <summary>
    ''' Reads TextColorActive. A skin that leaves this key out gets black text for that state.
    ''' </summary>
    Public ReadOnly Property ListTextColorActive() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Lists")

                Return ParseColors(section.StringValue("TextColorActive"))
            Else
                Return backingField
            End If
        End Get
    End Property
    Public ReadOnly Property ListTextColorSelected() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Lists")

                Return ParseColors(section.StringValue("TextColorSelected"))
            Else
                Return backingField
            End If
        End Get
    End Property

    ''' <summary>
    ''' KeypadNavigationFrame is read from Lists like the text colors. A value of "0,0,0" and a
    ''' missing key look the same to callers, because both give black.
    ''' </summary>
    Public ReadOnly Property ListKeypadNavigationFrame() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Lists")

                Return ParseColors(section.StringValue("KeypadNavigationFrame"))
            Else
                Return backingField
            End If
        End Get
    End Property

    ''' <summary>
    ''' The BackgroundColor key also appears in the Form, Controls and Volume sections. The section
    ''' name passed to SectionNoNull is what keeps them apart.
    ''' </summary>
    Public ReadOnly Property ListBackgroundColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Lists")

                Return ParseColors(section.StringValue("BackgroundColor"))
            Else
                Return backingField
            End If
        End Get
    End Property
    ''' <summary>
    ''' BackgroundColorAlternate is a separate key. An empty or missing entry gives black, not
    ''' BackgroundColor's value.
    ''' </summary>
    Public ReadOnly Property ListBackgroundColorAlternate() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Lists")

                Return ParseColors(section.StringValue("BackgroundColorAlternate"))
            Else
                Return backingField
            End If
        End Get
    End Property
    Public ReadOnly Property ListBackgroundColorEmpty() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Lists")

                Return ParseColors(section.StringValue("BackgroundColorEmpty"))
            Else
                Return backingField
            End If
        End Get
    End Property
    Public ReadOnly Property ListBackgroundColorSelected() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Lists")

                Return ParseColors(section.StringValue("BackgroundColorSelected"))
            Else
                Return backingField
            End If
        End Get
    End Property

    ''' <summary>
    ''' The four scroll bar keys, background and foreground each with a highlight variant, are all
    ''' read from the Lists section.
    ''' </summary>
    Public ReadOnly Property ListScrollBarBackgroundColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Lists")

                Return ParseColors(section.StringValue("ScrollBarBackgroundColor"))
            Else
                Return backingField
            End If
        End Get
    End Property
    Public ReadOnly Property ListScrollBarBackgroundHighlightColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Lists")

                Return ParseColors(section.StringValue("ScrollBarBackgroundHighlightColor"))
            Else
                Return backingField
            End If
        End Get
    End Property
    Public ReadOnly Property ListScrollBarForegroundColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Lists")

                Return ParseColors(section.StringValue("ScrollBarForegroundColor"))
            Else
                Return backingField
            End If
        End Get
    End Property
    Public ReadOnly Property ListScrollBarForegroundHighlightColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Lists")

                Return ParseColors(section.StringValue("ScrollBarForegroundHighlightColor"))
            Else
                Return backingField
            End If
        End Get
    End Property
#End Region

#Region "Form"
    ''' <summary>
    ''' Form colors come from the [Form] section. This BackgroundColor is independent of the Lists
    ''' one with the same key name.
    ''' </summary>
    Public ReadOnly Property FormBackgroundColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Form")

                Return ParseColors(section.StringValue("BackgroundColor"))
            Else
                Return backingField
            End If
        End Get
    End Property
    ''' <summary>
    ''' Reads BackgroundColorTextBox from Form through the same lazy load and parse.
    ''' </summary>
    Public ReadOnly Property FormBackgroundColorTextBox() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Form")

                Return ParseColors(section.StringValue("BackgroundColorTextBox"))
            Else
                Return backingField
            End If
        End Get
    End Property
    ''' <summary>
    ''' The inactive and normal foreground colors are separate keys. Neither falls back to the
    ''' other.
    ''' </summary>
    Public ReadOnly Property FormForegroundInactiveColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Form")

                Return ParseColors(section.StringValue("ForegroundInactiveColor"))
            Else
                Return backingField
            End If
        End Get
    End Property
    Public ReadOnly Property FormForegroundColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Form")

                Return ParseColors(section.StringValue("ForegroundColor"))
            Else
                Return backingField
            End If
        End Get
    End Property
#End Region

#Region "Track info"
    ''' <summary>
    ''' TrackInfo colors read the TrackInfo section. Its OverlayTextColor key is separate from the
    ''' ones in Controls and Library.
    ''' </summary>
    Public ReadOnly Property TrackInfoMainTextColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("TrackInfo")

                Return ParseColors(section.StringValue("MainTextColor"))
            Else
                Return backingField
            End If
        End Get
    End Property
    Public ReadOnly Property TrackInfoOverlayTextColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("TrackInfo")

                Return ParseColors(section.StringValue("OverlayTextColor"))
            Else
                Return backingField
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads LargeTimerTextColor. Values are clamped, so "0,300,0" yields pure green (0,255,0).
    ''' </summary>
    Public ReadOnly Property TrackInfoLargeTimerTextColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("TrackInfo")

                Return ParseColors(section.StringValue("LargeTimerTextColor"))
            Else
                Return backingField
            End If
        End Get
    End Property

    Public ReadOnly Property TrackInfoStatusStripTextColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("TrackInfo")

                Return ParseColors(section.StringValue("StatusStripTextColor"))
            Else
                Return backingField
            End If
        End Get
    End Property

    ''' <summary>
    ''' LongPressIndicatorColor is parsed like the text colors, so only three comma-separated
    ''' integers are accepted.
    ''' </summary>
    Public ReadOnly Property TrackInfoLongPressIndicatorColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("TrackInfo")

                Return ParseColors(section.StringValue("LongPressIndicatorColor"))
            Else
                Return backingField
            End If
        End Get
    End Property
#End Region

#Region "Controls"
    ''' <summary>
    ''' Controls colors come from the [Controls] section, whose BackgroundColor key is independent
    ''' of the same key in other sections.
    ''' </summary>
    Public ReadOnly Property ControlsBackgroundColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Controls")

                Return ParseColors(section.StringValue("BackgroundColor"))
            Else
                Return backingField
            End If
        End Get
    End Property

    Public ReadOnly Property ControlsSectionSplashTextColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Controls")

                Return ParseColors(section.StringValue("SectionSplashTextColor"))
            Else
                Return backingField
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads OverlayTextColor from Controls. This differs from the module-level OverlayTextColor
    ''' property, which reads Library.
    ''' </summary>
    Public ReadOnly Property ControlsOverlayTextColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Controls")

                Return ParseColors(section.StringValue("OverlayTextColor"))
            Else
                Return backingField
            End If
        End Get
    End Property
#End Region

#Region "Volume"
    ''' <summary>
    ''' The only Volume-section key read here is BackgroundColor. The volume images themselves come
    ''' from the bitmap properties.
    ''' </summary>
    Public ReadOnly Property VolumeBackgroundColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Volume")

                Return ParseColors(section.StringValue("BackgroundColor"))
            Else
                Return backingField
            End If
        End Get
    End Property
#End Region

#Region "Library"

    ''' <summary>
    ''' Library properties carry no section prefix in their names. They all read the [Library]
    ''' section.
    ''' </summary>
    Public ReadOnly Property OverlayBackgroundColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Library")

                Return ParseColors(section.StringValue("OverlayBackgroundColor"))
            Else
                Return backingField
            End If
        End Get
    End Property
    ''' <summary>
    ''' OverlayTextColor here reads the Library section, not Controls or TrackInfo, which hold keys
    ''' with the same name.
    ''' </summary>
    Public ReadOnly Property OverlayTextColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Library")

                Return ParseColors(section.StringValue("OverlayTextColor"))
            Else
                Return backingField
            End If
        End Get
    End Property
    ''' <summary>
    ''' The NoMatch background and text keys are read from Library with the same black fallback on a
    ''' missing or bad value.
    ''' </summary>
    Public ReadOnly Property NoMatchBackgroundColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Library")

                Return ParseColors(section.StringValue("NoMatchBackgroundColor"))
            Else
                Return backingField
            End If
        End Get
    End Property
    Public ReadOnly Property NoMatchTextColor() As Color
        Get
            Static backingField As Color? = Nothing

            If backingField Is Nothing = True Then
                If iniSettingsFile Is Nothing = True Then ReloadSkinINIFile()
                Dim section = iniSettingsFile.SectionNoNull("Library")

                Return ParseColors(section.StringValue("NoMatchTextColor"))
            Else
                Return backingField
            End If
        End Get
    End Property
#End Region

#End Region
End Module
