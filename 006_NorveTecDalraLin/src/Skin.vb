Option Strict On
Option Explicit On
Imports System.IO
Imports System.Windows.Forms
Imports System.Drawing
''' <summary>
''' Skin images come from Settings.SkinPath with a fallback to Settings.SkinDefaultPath. Colours
''' come from skin.ini in Settings.SkinPath, as "r,g,b" values under the Lists, Form, TrackInfo,
''' Controls, Volume and Library sections.
''' </summary>
Public Module Skin
    ''' <summary>
    ''' Stays Nothing until the first colour property is read, then holds the parsed skin.ini for
    ''' all later colour reads.
    ''' </summary>
    Private iniSettingsFile As Ini.File = Nothing
    ''' <summary>
    ''' Every bitmap property passes a fixed file name to GetSkinImageFile and returns its result
    ''' unchanged. None of them returns Nothing: an image missing from both skin folders comes back
    ''' as a copy of the checkerboard placeholder, so callers need no null check.
    ''' </summary>
    Public ReadOnly Property SkinBitmapBottomRow_DB() As Bitmap
        Get
            ' Each bitmap property loads its file again on every get and returns a new Bitmap, so
            ' callers should keep and dispose what they receive rather than reading the property
            ' repeatedly.
            Return GetSkinImageFile("BottomRow_DB.png")
        End Get
    End Property
    ''' <summary>
    ''' The BottomRow_ files share six suffixes: DB, Music, Playlist, Podcast, Radio and Settings.
    ''' Each file is looked up on its own, so a custom skin can supply some of them and leave the
    ''' rest to the default skin folder.
    ''' </summary>
    Public ReadOnly Property SkinBitmapBottomRow_Music() As Bitmap
        Get
            Return GetSkinImageFile("BottomRow_Music.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapBottomRow_Playlist() As Bitmap
        Get
            Return GetSkinImageFile("BottomRow_Playlist.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapBottomRow_Podcast() As Bitmap
        Get
            ' A file name differs from its property name only by the SkinBitmap prefix and the
            ' .png extension, so renaming a file in a skin folder without changing the string here
            ' sends the lookup to the default folder or to the placeholder.
            Return GetSkinImageFile("BottomRow_Podcast.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapBottomRow_Radio() As Bitmap
        Get
            Return GetSkinImageFile("BottomRow_Radio.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapBottomRow_Settings() As Bitmap
        Get
            Return GetSkinImageFile("BottomRow_Settings.png")
        End Get
    End Property
    ''' <summary>
    ''' The BottomRowHL_ files use the same six suffixes as the BottomRow_ files. Each pair is two
    ''' separate lookups, so a skin that ships only BottomRow_Music.png gets BottomRowHL_Music.png
    ''' from the default folder and adds a log line each time it is read.
    ''' </summary>
    Public ReadOnly Property SkinBitmapBottomRowHL_DB() As Bitmap
        Get
            Return GetSkinImageFile("BottomRowHL_DB.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapBottomRowHL_Music() As Bitmap
        Get
            Return GetSkinImageFile("BottomRowHL_Music.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapBottomRowHL_Playlist() As Bitmap
        Get
            Return GetSkinImageFile("BottomRowHL_Playlist.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapBottomRowHL_Podcast() As Bitmap
        Get
            Return GetSkinImageFile("BottomRowHL_Podcast.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapBottomRowHL_Radio() As Bitmap
        Get
            Return GetSkinImageFile("BottomRowHL_Radio.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapBottomRowHL_Settings() As Bitmap
        Get
            Return GetSkinImageFile("BottomRowHL_Settings.png")
        End Get
    End Property
    ''' <summary>
    ''' The FloatingIcon_ set repeats the same six suffixes. A skin folder needs all eighteen
    ''' BottomRow_, BottomRowHL_ and FloatingIcon_ files for none of these groups to fall back.
    ''' </summary>
    Public ReadOnly Property SkinBitmapFloatingIcon_DB() As Bitmap
        Get
            Return GetSkinImageFile("FloatingIcon_DB.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapFloatingIcon_Music() As Bitmap
        Get
            Return GetSkinImageFile("FloatingIcon_Music.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapFloatingIcon_Playlist() As Bitmap
        Get
            Return GetSkinImageFile("FloatingIcon_Playlist.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapFloatingIcon_Podcast() As Bitmap
        Get
            Return GetSkinImageFile("FloatingIcon_Podcast.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapFloatingIcon_Radio() As Bitmap
        Get
            Return GetSkinImageFile("FloatingIcon_Radio.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapFloatingIcon_Settings() As Bitmap
        Get
            Return GetSkinImageFile("FloatingIcon_Settings.png")
        End Get
    End Property
    ''' <summary>
    ''' The placeholder is always 60x60. When TopLabel_Background.png is in neither folder, code
    ''' that sizes or tiles from the returned bitmap's Width and Height works with 60 by 60 rather
    ''' than the real image's size.
    ''' </summary>
    Public ReadOnly Property SkinBitmapTopLabel_Background() As Bitmap
        Get
            Return GetSkinImageFile("TopLabel_Background.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapTopLabel_MemorizedIcon() As Bitmap
        Get
            ' The file name has no TopLabel_ prefix, unlike the property name.
            Return GetSkinImageFile("MemorizedIcon.png")
        End Get
    End Property
    ''' <summary>
    ''' StatusBar_Top.png and StatusBar_Bottom.png are read by two separate calls, so the two halves
    ''' can come from different folders, or one can be the placeholder while the other is real.
    ''' </summary>
    Public ReadOnly Property SkinBitmapStatusBar_Top() As Bitmap
        Get
            Return GetSkinImageFile("StatusBar_Top.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapStatusBar_Bottom() As Bitmap
        Get
            Return GetSkinImageFile("StatusBar_Bottom.png")
        End Get
    End Property
    ''' <summary>
    ''' The Highlight pair mirrors StatusBar_Top and StatusBar_Bottom under a StatusBarHighlight_
    ''' prefix. Each of the four status bar files falls back on its own.
    ''' </summary>
    Public ReadOnly Property SkinBitmapStatusBarHighlight_Top() As Bitmap
        Get
            Return GetSkinImageFile("StatusBarHighlight_Top.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapStatusBarHighlight_Bottom() As Bitmap
        Get
            Return GetSkinImageFile("StatusBarHighlight_Bottom.png")
        End Get
    End Property
    ''' <summary>
    ''' Button images come in triples named Button_&lt;Name&gt;_Normal.png, _Down.png and
    ''' _Inactive.png. Three separate calls read the three states, so a skin can override only the
    ''' Normal image and still take Down and Inactive from the default skin.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_StopNormal() As Bitmap
        Get
            Return GetSkinImageFile("Button_Stop_Normal.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_StopDown() As Bitmap
        Get
            Return GetSkinImageFile("Button_Stop_Down.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_StopInactive() As Bitmap
        Get
            Return GetSkinImageFile("Button_Stop_Inactive.png")
        End Get
    End Property
    ''' <summary>
    ''' The Play triple follows the same Button_&lt;Name&gt;_&lt;State&gt;.png pattern as Stop, with
    ''' Play as the middle part of each file name.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_PlayNormal() As Bitmap
        Get
            Return GetSkinImageFile("Button_Play_Normal.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_PlayDown() As Bitmap
        Get
            Return GetSkinImageFile("Button_Play_Down.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_PlayInactive() As Bitmap
        Get
            Return GetSkinImageFile("Button_Play_Inactive.png")
        End Get
    End Property
    ''' <summary>
    ''' The Pause triple also keeps its full word in the file names, as Stop and Play do.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_PauseNormal() As Bitmap
        Get
            Return GetSkinImageFile("Button_Pause_Normal.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_PauseDown() As Bitmap
        Get
            Return GetSkinImageFile("Button_Pause_Down.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_PauseInactive() As Bitmap
        Get
            Return GetSkinImageFile("Button_Pause_Inactive.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_ForwardNormal() As Bitmap
        Get
            ' The file names use the short forms Fwd and Rew, not Forward and Rewind.
            Return GetSkinImageFile("Button_Fwd_Normal.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_ForwardDown() As Bitmap
        Get
            Return GetSkinImageFile("Button_Fwd_Down.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_ForwardInactive() As Bitmap
        Get
            Return GetSkinImageFile("Button_Fwd_Inactive.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_RewindNormal() As Bitmap
        Get
            Return GetSkinImageFile("Button_Rew_Normal.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_RewindDown() As Bitmap
        Get
            Return GetSkinImageFile("Button_Rew_Down.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_RewindInactive() As Bitmap
        Get
            Return GetSkinImageFile("Button_Rew_Inactive.png")
        End Get
    End Property
    ''' <summary>
    ''' SkipAhead and SkipBack keep their full words in the file names, unlike the Fwd and Rew files
    ''' above.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_SkipAheadNormal() As Bitmap
        Get
            Return GetSkinImageFile("Button_SkipAhead_Normal.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_SkipAheadDown() As Bitmap
        Get
            Return GetSkinImageFile("Button_SkipAhead_Down.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_SkipAheadInactive() As Bitmap
        Get
            Return GetSkinImageFile("Button_SkipAhead_Inactive.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_SkipBackNormal() As Bitmap
        Get
            Return GetSkinImageFile("Button_SkipBack_Normal.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_SkipBackDown() As Bitmap
        Get
            Return GetSkinImageFile("Button_SkipBack_Down.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_SkipBackInactive() As Bitmap
        Get
            Return GetSkinImageFile("Button_SkipBack_Inactive.png")
        End Get
    End Property
    ''' <summary>
    ''' The Memorize triple uses the same pattern. Its file names are separate from
    ''' MemorizedIcon.png, which SkinBitmapTopLabel_MemorizedIcon reads.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_MemorizeNormal() As Bitmap
        Get
            Return GetSkinImageFile("Button_Memorize_Normal.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_MemorizeDown() As Bitmap
        Get
            Return GetSkinImageFile("Button_Memorize_Down.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_MemorizeInactive() As Bitmap
        Get
            Return GetSkinImageFile("Button_Memorize_Inactive.png")
        End Get
    End Property
    ''' <summary>
    ''' VolumeToggle is spelled the same in the property names and the file names.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_VolumeToggleNormal() As Bitmap
        Get
            Return GetSkinImageFile("Button_VolumeToggle_Normal.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_VolumeToggleDown() As Bitmap
        Get
            Return GetSkinImageFile("Button_VolumeToggle_Down.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_VolumeToggleInactive() As Bitmap
        Get
            Return GetSkinImageFile("Button_VolumeToggle_Inactive.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_TrackSlider_Empty() As Bitmap
        Get
            ' These three files have no Button_ prefix, although the property names do.
            Return GetSkinImageFile("TrackSlider_Empty.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_TrackSlider_Full() As Bitmap
        Get
            Return GetSkinImageFile("TrackSlider_Full.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_TrackSlider_Thumb() As Bitmap
        Get
            Return GetSkinImageFile("TrackSlider_Thumb.png")
        End Get
    End Property
    ''' <summary>
    ''' JumpToEntry is spelled the same in the property names and the file names.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_JumpToEntryNormal() As Bitmap
        Get
            Return GetSkinImageFile("Button_JumpToEntry_Normal.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_JumpToEntryDown() As Bitmap
        Get
            Return GetSkinImageFile("Button_JumpToEntry_Down.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_JumpToEntryInactive() As Bitmap
        Get
            Return GetSkinImageFile("Button_JumpToEntry_Inactive.png")
        End Get
    End Property
    Public ReadOnly Property VolumeForm_BitmapEmpty() As Bitmap
        Get
            ' This file name starts with Volume_, while the property itself is named VolumeForm_
            ' rather than SkinBitmap.
            Return GetSkinImageFile("Volume_Empty.png")
        End Get
    End Property
    Public ReadOnly Property VolumeForm_BitmapFull() As Bitmap
        Get
            Return GetSkinImageFile("Volume_Full.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_PreviousSceneNormal() As Bitmap
        Get
            ' The file names use PrevScene, not PreviousScene.
            Return GetSkinImageFile("Button_PrevScene_Normal.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_PreviousSceneDown() As Bitmap
        Get
            Return GetSkinImageFile("Button_PrevScene_Down.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_PreviousSceneInactive() As Bitmap
        Get
            Return GetSkinImageFile("Button_PrevScene_Inactive.png")
        End Get
    End Property
    ''' <summary>
    ''' NextScene keeps the full word Next, so of the two scene triples only the previous-scene
    ''' files use a shortened name.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_NextSceneNormal() As Bitmap
        Get
            Return GetSkinImageFile("Button_NextScene_Normal.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_NextSceneDown() As Bitmap
        Get
            Return GetSkinImageFile("Button_NextScene_Down.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_NextSceneInactive() As Bitmap
        Get
            Return GetSkinImageFile("Button_NextScene_Inactive.png")
        End Get
    End Property
    ''' <summary>
    ''' The three Open buttons, OpenAudio, OpenPlaylist and OpenURL, each follow the
    ''' Button_&lt;Name&gt;_&lt;State&gt;.png pattern, with the name spelled as in the property.
    ''' </summary>
    Public ReadOnly Property SkinBitmapButton_OpenAudioNormal() As Bitmap
        Get
            Return GetSkinImageFile("Button_OpenAudio_Normal.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_OpenAudioDown() As Bitmap
        Get
            Return GetSkinImageFile("Button_OpenAudio_Down.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_OpenAudioInactive() As Bitmap
        Get
            Return GetSkinImageFile("Button_OpenAudio_Inactive.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_OpenPlaylistNormal() As Bitmap
        Get
            Return GetSkinImageFile("Button_OpenPlaylist_Normal.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_OpenPlaylistDown() As Bitmap
        Get
            Return GetSkinImageFile("Button_OpenPlaylist_Down.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_OpenPlaylistInactive() As Bitmap
        Get
            Return GetSkinImageFile("Button_OpenPlaylist_Inactive.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_OpenURLNormal() As Bitmap
        Get
            Return GetSkinImageFile("Button_OpenURL_Normal.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_OpenURLDown() As Bitmap
        Get
            Return GetSkinImageFile("Button_OpenURL_Down.png")
        End Get
    End Property
    Public ReadOnly Property SkinBitmapButton_OpenURLInactive() As Bitmap
        Get
            ' Every bitmap getter reads Settings.SkinPath again on each call. After the skin path
            ' changes, images therefore come from the new folder, while colours still come from
            ' the skin.ini loaded at the first colour read.
            Return GetSkinImageFile("Button_OpenURL_Inactive.png")
        End Get
    End Property
    ''' <summary>
    ''' Called by every colour getter while no settings file has been loaded. Once loaded, the same
    ''' object serves all later colour reads, so skin.ini reflects the SkinPath that was current at
    ''' the first colour request.
    ''' </summary>
    Private Sub ReloadSkinINIFile()
        ' Only the selected skin folder is read for colours. Unlike the images, there is no
        ' fallback to the default skin's skin.ini.
        iniSettingsFile = New Ini.File(Settings.SkinPath & "\skin.ini")
    End Sub
    'Get image from SkinPath, falling back to SkinDefaultPath
    Private Function GetSkinImageFile(ByVal fn As String) As Bitmap
        ' Search order is the selected skin folder, then the default skin folder, then the
        ' placeholder, so this function always returns a bitmap. Every call opens the file again
        ' and returns a new Bitmap, which the caller owns.
        If File.Exists(Settings.SkinPath & "\" & fn) Then
            ' The file is read through .NET, which takes the backslashes, and GDI+ gets its bytes.
            Return New Bitmap(New MemoryStream(File.ReadAllBytes(Settings.SkinPath & "\" & fn)))
        ElseIf File.Exists(Settings.SkinDefaultPath & "\" & fn) Then
            ' A file that exists only in the default skin is still logged, once per call, so each
            ' lookup of that image adds another log line.
            ErrorLog.WriteToErrorLog("BITMNAP NOT FOUND IN CUSTOM SKIN :: " & Settings.SkinPath & "\" & fn)
            ' ReadAllBytes leaves no handle open on the skin file, so the PNG can be replaced on
            ' disk while the Bitmap is in use. File.Exists only shows that the file is present. If
            ' its bytes are not a valid image, in this branch or the one above, the Bitmap
            ' constructor throws and the exception reaches the caller instead of the placeholder
            ' being used.
            Return New Bitmap(New MemoryStream(File.ReadAllBytes(Settings.SkinDefaultPath & "\" & fn)))
        Else
            ' The placeholder is built once, on the first lookup where the file is in neither skin
            ' folder. It is then kept for the life of the process and shared by every later
            ' missing image.
            Static BadBMP As Bitmap = Nothing
            ' Only the first call that reaches this branch finds BadBMP Nothing. Later calls skip
            ' straight to logging and copying. The placeholder does not depend on fn, so every
            ' missing image looks the same.
            If BadBMP Is Nothing Then
                ' The 60x60 size is six 12-pixel tiles per side, so the loops below fill every
                ' pixel. Changing the size or the tile count alone leaves an unfilled band or
                ' spills past the edge.
                BadBMP = New Bitmap(60, 60)
                ' The Graphics draws directly into BadBMP. It is disposed at End Using, before the
                ' Return below copies BadBMP, so the copy holds every tile.
                Using g As Graphics = Graphics.FromImage(BadBMP)
                    ' OrangeRed fills the tiles where x+y is even and Blue fills those where it is
                    ' odd. Both brushes are created once and serve all the tiles.
                    Dim b1 As New SolidBrush(Color.OrangeRed)
                    Dim b2 As New SolidBrush(Color.Blue)
                    ' x and y each run from 0 to 5, so the tile origins are 0, 12, 24, 36, 48 and
                    ' 60. The tiles that start at 60 lie wholly outside the 60x60 bitmap and GDI+
                    ' clips them, so the visible pattern is five tiles by five, covering pixels 0
                    ' to 59.
                    For x As Integer = 0 To 5
                        ' The tiles never overlap, so the order in which rows and columns are
                        ' filled has no effect on the result.
                        For y As Integer = 0 To 5
                            ' Even x+y gives OrangeRed and odd gives Blue, which makes a
                            ' checkerboard. For example, tile (0,0) covers pixels 0-11 in
                            ' OrangeRed, and tile (1,0) covers pixels 12-23 in Blue.
                            If (x + y) Mod 2 = 0 Then
                                ' With five visible tiles per side, the opposite corners, tile
                                ' (0,0) and tile (4,4), both have an even sum and are OrangeRed.
                                g.FillRectangle(b1, x * 12, y * 12, 12, 12)
                            Else
                                ' For example, tile (1,2) has x+y = 3, which is odd, so Blue fills
                                ' x pixels 12-23 and y pixels 24-35.
                                g.FillRectangle(b2, x * 12, y * 12, 12, 12)
                            End If
                        Next
                    Next
                End Using
            End If
            ' The logged path is the custom skin's path, even though both folders were searched.
            ErrorLog.WriteToErrorLog("BITMNAP NOT FOUND IN DEFAULT OR CUSTOM SKIN:: " & Settings.SkinPath & "\" & fn)
            ' Each caller gets a copy of the placeholder, so a caller that disposes or draws on
            ' its bitmap leaves the shared original unchanged for the next missing file.
            Return New Bitmap(BadBMP)
        End If
    End Function
    ''' <summary>
    ''' Turns an "r,g,b" string from skin.ini into a Color. A Nothing or malformed value yields
    ''' black and never throws.
    ''' </summary>
    Private Function ParseColors(ByVal str As String) As Color
        ' The Nothing check and the three parses all sit inside the Try, so the only results are a
        ' parsed colour or black.
        Try
            ' Without this check, str.Split would throw NullReferenceException. The catch would
            ' still give black, but the early return reaches black without throwing.
            If str Is Nothing Then Return Color.Black
            ' Split keeps empty parts. "10,,30" has three parts and fails only when Integer.Parse
            ' meets the empty middle one. An empty string gives a single part and returns black at
            ' the count check.
            Dim colorParts As String() = str.Split(","c)
            ' Exactly three comma-separated parts are required. "10,20" or "10,20,30,40" gives
            ' black, and there is no alpha part, so every parsed colour is fully opaque.
            If colorParts.Count <> 3 Then Return Color.Black
            ' Integer.Parse accepts surrounding spaces, so " 10, 20, 30" parses. A non-numeric or
            ' empty part, or a number too large for Integer, throws and falls through to the catch
            ' below.
            Dim r As Integer = Integer.Parse(colorParts(0))
            Dim g As Integer = Integer.Parse(colorParts(1))
            Dim b As Integer = Integer.Parse(colorParts(2))
            ' Color.FromArgb throws for any component outside 0-255, so each value is clamped
            ' first. For example, "300,-5,128" becomes (255, 0, 128).
            If r > 255 Then r = 255
            If g > 255 Then g = 255
            If b > 255 Then b = 255
            ' Integer.Parse accepts a leading sign, so "-5" arrives here as -5, and these lower
            ' clamps raise such values to 0. No value can trip both an upper and a lower clamp, so
            ' the order of the six checks does not matter.
            If r < 0 Then r = 0
            If g < 0 Then g = 0
            If b < 0 Then b = 0
            ' For "255,128,0" no clamp fires, and the result has R 255, G 128 and B 0 with alpha
            ' 255.
            Return Color.FromArgb(r, g, b)
        Catch ex As Exception
            ' Any parse failure gives black instead of an exception, so a bad entry in skin.ini
            ' makes that one colour black without stopping the rest of the skin from loading.
            Return Color.Black
        End Try
    End Function
    ''' <summary>
    ''' Backing value for ListTextColorPrimary. The getter returns the parsed colour without
    ''' assigning it here, so while this field holds Nothing, each read looks the key up in skin.ini
    ''' and parses it again.
    ''' </summary>
    Private ListTextColorPrimary_ As Color? = Nothing
    ''' <summary>
    ''' Reads TextColorPrimary from the Lists section. For the entry TextColorPrimary=255,255,255 it
    ''' returns white, (255, 255, 255).
    ''' </summary>
    Public ReadOnly Property ListTextColorPrimary() As Color
        Get
            ' The If tests only this property's own field. iniSettingsFile is checked separately,
            ' so a loaded ini object does not stop later reads from parsing again.
            If ListTextColorPrimary_ Is Nothing Then
                ' The first colour request of any kind loads skin.ini. Every colour getter below
                ' repeats this check, so none depends on another having run first.
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Lists")
                    ' Through ParseColors, a malformed entry comes back as black.
                    Return ParseColors(.StringValue("TextColorPrimary"))
                End With
            Else
                ' .Value cannot throw here because the If above has already excluded Nothing. This
                ' branch never touches skin.ini, so a stored colour takes the place of the file's
                ' entry.
                Return ListTextColorPrimary_.Value
            End If
        End Get
    End Property
    ''' <summary>
    ''' Like every colour field below, this Color? is tested before skin.ini is consulted, and while
    ''' it is Nothing the getter parses on every read.
    ''' </summary>
    Private ListTextColorSecondary_ As Color? = Nothing
    ''' <summary>
    ''' Reads TextColorSecondary from the Lists section. An entry of 128,128,128 returns (128, 128,
    ''' 128).
    ''' </summary>
    Public ReadOnly Property ListTextColorSecondary() As Color
        Get
            If ListTextColorSecondary_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Lists")
                    Return ParseColors(.StringValue("TextColorSecondary"))
                End With
            Else
                Return ListTextColorSecondary_.Value
            End If
        End Get
    End Property
    Private ListTextColorHighlight_ As Color? = Nothing
    ''' <summary>
    ''' Reads TextColorHighlight from the Lists section. An entry of 0,120,215 returns (0, 120,
    ''' 215), fully opaque.
    ''' </summary>
    Public ReadOnly Property ListTextColorHighlight() As Color
        Get
            If ListTextColorHighlight_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Lists")
                    Return ParseColors(.StringValue("TextColorHighlight"))
                End With
            Else
                Return ListTextColorHighlight_.Value
            End If
        End Get
    End Property
    Private ListTextColorActive_ As Color? = Nothing
    ''' <summary>
    ''' Reads TextColorActive from the Lists section. Because Integer.Parse accepts surrounding
    ''' spaces, "0, 200, 0" returns (0, 200, 0).
    ''' </summary>
    Public ReadOnly Property ListTextColorActive() As Color
        Get
            If ListTextColorActive_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Lists")
                    Return ParseColors(.StringValue("TextColorActive"))
                End With
            Else
                Return ListTextColorActive_.Value
            End If
        End Get
    End Property
    Private ListTextColorSelected_ As Color? = Nothing
    ''' <summary>
    ''' Reads TextColorSelected from the Lists section. "256,256,256" passes Integer.Parse, then
    ''' each part is clamped, giving (255, 255, 255).
    ''' </summary>
    Public ReadOnly Property ListTextColorSelected() As Color
        Get
            If ListTextColorSelected_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Lists")
                    Return ParseColors(.StringValue("TextColorSelected"))
                End With
            Else
                Return ListTextColorSelected_.Value
            End If
        End Get
    End Property
    Private ListKeypadNavigationFrame_ As Color? = Nothing
    ''' <summary>
    ''' Reads KeypadNavigationFrame from the Lists section. An entry of "255,0" has only two parts,
    ''' so this returns black.
    ''' </summary>
    Public ReadOnly Property ListKeypadNavigationFrame() As Color
        Get
            If ListKeypadNavigationFrame_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Lists")
                    Return ParseColors(.StringValue("KeypadNavigationFrame"))
                End With
            Else
                Return ListKeypadNavigationFrame_.Value
            End If
        End Get
    End Property
    Private ListBackgroundColor_ As Color? = Nothing
    ''' <summary>
    ''' Reads BackgroundColor from the Lists section, the first of four sections that use this key
    ''' name.
    ''' </summary>
    Public ReadOnly Property ListBackgroundColor() As Color
        Get
            If ListBackgroundColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Lists")
                    Return ParseColors(.StringValue("BackgroundColor"))
                End With
            Else
                Return ListBackgroundColor_.Value
            End If
        End Get
    End Property
    Private ListBackgroundColorAlternate_ As Color? = Nothing
    ''' <summary>
    ''' Reads BackgroundColorAlternate from the Lists section. It is parsed separately from
    ''' ListBackgroundColor, so if this entry is malformed it comes back black even when the plain
    ''' background parses.
    ''' </summary>
    Public ReadOnly Property ListBackgroundColorAlternate() As Color
        Get
            If ListBackgroundColorAlternate_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Lists")
                    Return ParseColors(.StringValue("BackgroundColorAlternate"))
                End With
            Else
                Return ListBackgroundColorAlternate_.Value
            End If
        End Get
    End Property
    Private ListBackgroundColorEmpty_ As Color? = Nothing
    ''' <summary>
    ''' Reads BackgroundColorEmpty from the Lists section. "12.5,0,0" has a decimal point that
    ''' Integer.Parse rejects, so the result is black.
    ''' </summary>
    Public ReadOnly Property ListBackgroundColorEmpty() As Color
        Get
            If ListBackgroundColorEmpty_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Lists")
                    Return ParseColors(.StringValue("BackgroundColorEmpty"))
                End With
            Else
                Return ListBackgroundColorEmpty_.Value
            End If
        End Get
    End Property
    Private ListBackgroundColorSelected_ As Color? = Nothing
    ''' <summary>
    ''' Reads BackgroundColorSelected from the Lists section. It is a different key from
    ''' TextColorSelected, so the selected row's text and background are set separately.
    ''' </summary>
    Public ReadOnly Property ListBackgroundColorSelected() As Color
        Get
            If ListBackgroundColorSelected_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Lists")
                    Return ParseColors(.StringValue("BackgroundColorSelected"))
                End With
            Else
                Return ListBackgroundColorSelected_.Value
            End If
        End Get
    End Property
    Private ListScrollBarBackgroundColor_ As Color? = Nothing
    ''' <summary>
    ''' The four ScrollBar keys form two pairs, Background with BackgroundHighlight and Foreground
    ''' with ForegroundHighlight. Each is parsed on its own, so a malformed highlight entry gives
    ''' black while its base colour still parses.
    ''' </summary>
    Public ReadOnly Property ListScrollBarBackgroundColor() As Color
        Get
            If ListScrollBarBackgroundColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Lists")
                    Return ParseColors(.StringValue("ScrollBarBackgroundColor"))
                End With
            Else
                Return ListScrollBarBackgroundColor_.Value
            End If
        End Get
    End Property
    Private ListScrollBarBackgroundHighlightColor_ As Color? = Nothing
    Public ReadOnly Property ListScrollBarBackgroundHighlightColor() As Color
        Get
            If ListScrollBarBackgroundHighlightColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Lists")
                    Return ParseColors(.StringValue("ScrollBarBackgroundHighlightColor"))
                End With
            Else
                Return ListScrollBarBackgroundHighlightColor_.Value
            End If
        End Get
    End Property
    Private ListScrollBarForegroundColor_ As Color? = Nothing
    ''' <summary>
    ''' Reads ScrollBarForegroundColor from the Lists section. An entry of 200,200,200 returns (200,
    ''' 200, 200).
    ''' </summary>
    Public ReadOnly Property ListScrollBarForegroundColor() As Color
        Get
            If ListScrollBarForegroundColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Lists")
                    Return ParseColors(.StringValue("ScrollBarForegroundColor"))
                End With
            Else
                Return ListScrollBarForegroundColor_.Value
            End If
        End Get
    End Property
    Private ListScrollBarForegroundHighlightColor_ As Color? = Nothing
    Public ReadOnly Property ListScrollBarForegroundHighlightColor() As Color
        Get
            If ListScrollBarForegroundHighlightColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Lists")
                    Return ParseColors(.StringValue("ScrollBarForegroundHighlightColor"))
                End With
            Else
                Return ListScrollBarForegroundHighlightColor_.Value
            End If
        End Get
    End Property
    ''' <summary>
    ''' First of the four Form section colours. Like the Lists fields, it is tested before skin.ini
    ''' is read.
    ''' </summary>
    Private FormBackgroundColor_ As Color? = Nothing
    Public ReadOnly Property FormBackgroundColor() As Color
        Get
            If FormBackgroundColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Form")
                    ' The key name BackgroundColor is also used in the Lists, Controls and Volume
                    ' sections. The section name decides which value is read.
                    Return ParseColors(.StringValue("BackgroundColor"))
                End With
            Else
                Return FormBackgroundColor_.Value
            End If
        End Get
    End Property
    Private FormBackgroundColorTextBox_ As Color? = Nothing
    ''' <summary>
    ''' Reads BackgroundColorTextBox from the Form section, a key independent of the Form
    ''' BackgroundColor. A hex entry such as "#FFFFFF" splits into one part and gives black.
    ''' </summary>
    Public ReadOnly Property FormBackgroundColorTextBox() As Color
        Get
            If FormBackgroundColorTextBox_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Form")
                    Return ParseColors(.StringValue("BackgroundColorTextBox"))
                End With
            Else
                Return FormBackgroundColorTextBox_.Value
            End If
        End Get
    End Property
    Private FormForegroundInactiveColor_ As Color? = Nothing
    ''' <summary>
    ''' Reads ForegroundInactiveColor from the Form section, separately from ForegroundColor below,
    ''' so the two can differ.
    ''' </summary>
    Public ReadOnly Property FormForegroundInactiveColor() As Color
        Get
            If FormForegroundInactiveColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Form")
                    Return ParseColors(.StringValue("ForegroundInactiveColor"))
                End With
            Else
                Return FormForegroundInactiveColor_.Value
            End If
        End Get
    End Property
    Private FormForegroundColor_ As Color? = Nothing
    ''' <summary>
    ''' Reads ForegroundColor from the Form section. An entry of 10,10,10 returns (10, 10, 10).
    ''' </summary>
    Public ReadOnly Property FormForegroundColor() As Color
        Get
            If FormForegroundColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Form")
                    Return ParseColors(.StringValue("ForegroundColor"))
                End With
            Else
                Return FormForegroundColor_.Value
            End If
        End Get
    End Property
    Private TrackInfoMainTextColor_ As Color? = Nothing
    ''' <summary>
    ''' Reads MainTextColor from the TrackInfo section, the first of five TrackInfo keys.
    ''' </summary>
    Public ReadOnly Property TrackInfoMainTextColor() As Color
        Get
            If TrackInfoMainTextColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("TrackInfo")
                    Return ParseColors(.StringValue("MainTextColor"))
                End With
            Else
                Return TrackInfoMainTextColor_.Value
            End If
        End Get
    End Property
    Private TrackInfoOverlayTextColor_ As Color? = Nothing
    ''' <summary>
    ''' Reads OverlayTextColor from the TrackInfo section. The same key name in Controls and Library
    ''' is read by other properties.
    ''' </summary>
    Public ReadOnly Property TrackInfoOverlayTextColor() As Color
        Get
            If TrackInfoOverlayTextColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("TrackInfo")
                    Return ParseColors(.StringValue("OverlayTextColor"))
                End With
            Else
                Return TrackInfoOverlayTextColor_.Value
            End If
        End Get
    End Property
    Private TrackInfoLargeTimerTextColor_ As Color? = Nothing
    ''' <summary>
    ''' Reads LargeTimerTextColor from the TrackInfo section. "1,2,3,4" has four parts, so it
    ''' returns black rather than ignoring the fourth part.
    ''' </summary>
    Public ReadOnly Property TrackInfoLargeTimerTextColor() As Color
        Get
            If TrackInfoLargeTimerTextColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("TrackInfo")
                    Return ParseColors(.StringValue("LargeTimerTextColor"))
                End With
            Else
                Return TrackInfoLargeTimerTextColor_.Value
            End If
        End Get
    End Property
    Private TrackInfoStatusStripTextColor_ As Color? = Nothing
    ''' <summary>
    ''' Reads StatusStripTextColor from the TrackInfo section. An entry of 255,255,255 returns
    ''' white.
    ''' </summary>
    Public ReadOnly Property TrackInfoStatusStripTextColor() As Color
        Get
            If TrackInfoStatusStripTextColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("TrackInfo")
                    Return ParseColors(.StringValue("StatusStripTextColor"))
                End With
            Else
                Return TrackInfoStatusStripTextColor_.Value
            End If
        End Get
    End Property
    Private TrackInfoLongPressIndicatorColor_ As Color? = Nothing
    ''' <summary>
    ''' Reads LongPressIndicatorColor from the TrackInfo section. "99999999999,0,0" overflows
    ''' Integer in Integer.Parse, the catch runs, and the result is black rather than a clamped 255.
    ''' </summary>
    Public ReadOnly Property TrackInfoLongPressIndicatorColor() As Color
        Get
            If TrackInfoLongPressIndicatorColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("TrackInfo")
                    Return ParseColors(.StringValue("LongPressIndicatorColor"))
                End With
            Else
                Return TrackInfoLongPressIndicatorColor_.Value
            End If
        End Get
    End Property
    Private ControlsBackgroundColor_ As Color? = Nothing
    ''' <summary>
    ''' Reads BackgroundColor from the Controls section, the third section that uses this key name.
    ''' </summary>
    Public ReadOnly Property ControlsBackgroundColor() As Color
        Get
            If ControlsBackgroundColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Controls")
                    Return ParseColors(.StringValue("BackgroundColor"))
                End With
            Else
                Return ControlsBackgroundColor_.Value
            End If
        End Get
    End Property
    Private ControlsSectionSplashTextColor_ As Color? = Nothing
    ''' <summary>
    ''' Reads SectionSplashTextColor, a key found only in the Controls section.
    ''' </summary>
    Public ReadOnly Property ControlsSectionSplashTextColor() As Color
        Get
            If ControlsSectionSplashTextColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Controls")
                    Return ParseColors(.StringValue("SectionSplashTextColor"))
                End With
            Else
                Return ControlsSectionSplashTextColor_.Value
            End If
        End Get
    End Property
    Private ControlsOverlayTextColor_ As Color? = Nothing
    Public ReadOnly Property ControlsOverlayTextColor() As Color
        Get
            If ControlsOverlayTextColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Controls")
                    ' This is a different key from OverlayTextColor in the TrackInfo and Library
                    ' sections. The three can be set independently in skin.ini.
                    Return ParseColors(.StringValue("OverlayTextColor"))
                End With
            Else
                Return ControlsOverlayTextColor_.Value
            End If
        End Get
    End Property
    Private VolumeBackgroundColor_ As Color? = Nothing
    ''' <summary>
    ''' Reads BackgroundColor from the Volume section. This is the only key the module reads from
    ''' the Volume section.
    ''' </summary>
    Public ReadOnly Property VolumeBackgroundColor() As Color
        Get
            If VolumeBackgroundColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Volume")
                    Return ParseColors(.StringValue("BackgroundColor"))
                End With
            Else
                Return VolumeBackgroundColor_.Value
            End If
        End Get
    End Property
    Private OverlayBackgroundColor_ As Color? = Nothing
    Public ReadOnly Property OverlayBackgroundColor() As Color
        Get
            If OverlayBackgroundColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                ' The two Overlay and two NoMatch properties below read from the Library section,
                ' although their names carry no Library prefix.
                With iniSettingsFile.SectionNoNull("Library")
                    Return ParseColors(.StringValue("OverlayBackgroundColor"))
                End With
            Else
                Return OverlayBackgroundColor_.Value
            End If
        End Get
    End Property
    Private OverlayTextColor_ As Color? = Nothing
    ''' <summary>
    ''' Reads OverlayTextColor from the Library section, although the property name carries no
    ''' section prefix.
    ''' </summary>
    Public ReadOnly Property OverlayTextColor() As Color
        Get
            If OverlayTextColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Library")
                    Return ParseColors(.StringValue("OverlayTextColor"))
                End With
            Else
                Return OverlayTextColor_.Value
            End If
        End Get
    End Property
    Private NoMatchBackgroundColor_ As Color? = Nothing
    ''' <summary>
    ''' Reads NoMatchBackgroundColor from the Library section. An entry of 64,0,0 returns (64, 0,
    ''' 0).
    ''' </summary>
    Public ReadOnly Property NoMatchBackgroundColor() As Color
        Get
            If NoMatchBackgroundColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Library")
                    Return ParseColors(.StringValue("NoMatchBackgroundColor"))
                End With
            Else
                Return NoMatchBackgroundColor_.Value
            End If
        End Get
    End Property
    Private NoMatchTextColor_ As Color? = Nothing
    ''' <summary>
    ''' Reads NoMatchTextColor from the Library section. It is parsed separately from
    ''' NoMatchBackgroundColor, so an entry of 255,255,0 returns (255, 255, 0) whatever the
    ''' background entry holds.
    ''' </summary>
    Public ReadOnly Property NoMatchTextColor() As Color
        Get
            If NoMatchTextColor_ Is Nothing Then
                If iniSettingsFile Is Nothing Then ReloadSkinINIFile()
                With iniSettingsFile.SectionNoNull("Library")
                    Return ParseColors(.StringValue("NoMatchTextColor"))
                End With
            Else
                Return NoMatchTextColor_.Value
            End If
        End Get
    End Property
End Module
