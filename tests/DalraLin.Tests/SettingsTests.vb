Imports System.Reflection
Imports System.Windows.Forms
Imports NorveTec.DalraLin

''' <summary>
''' The Settings tab: the schema's sections and settings, a setting edited in SettingsPropertyEditor
''' and its editors through the main form, and the Settings menu's Reset item. Each test puts back
''' the Settings.ini it found.
''' </summary>
Public Class SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' A new folder under the temp path for each test instance, unique by GUID. The folder-list
    ''' test splits its path on "/" to walk the file tree down to it.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "dalralin-tests", Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' A byte copy of Settings.ini taken before the test runs. Dispose writes it back, so whatever
    ''' a test saved does not carry over to the next test.
    ''' </summary>
    Private ReadOnly _settingsIni As Byte()
    Private _form As DalraLinMain

    Public Sub New()
        Directory.CreateDirectory(_folder)
        ' The language is loaded before any form or SettingsMenuBuilder is made, and the error log
        ' is sent to a temp file.
        Language.LoadLanguage(Settings.LanguageFolder, Settings.LanguageFolderDefault)
        ErrorLog.LogPath = Path.Combine(Path.GetTempPath(), "dalralin-settings-tests.log")
        _settingsIni = System.IO.File.ReadAllBytes(Settings.INISettingsPath)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The form is disposed first. Then the saved bytes are written back and reloaded, so the
        ' in-memory Settings match the restored file.
        If _form IsNot Nothing Then _form.Dispose()
        System.IO.File.WriteAllBytes(Settings.INISettingsPath, _settingsIni)
        Settings.ReloadSettingsIni()
        ' This makes the next read of the scan and exclude paths come from the restored file
        ' rather than from a value cached by an earlier test.
        Settings.RefreshScanAndExcludePathsOnNextPropertyGet()
    End Sub

#Region "Helpers"

    Private Shared Sub Click(ByVal o As Object, ByVal menuItem As String)
        ' Gets the named MenuItem from o and raises its Click through PerformClick, as a tap on
        ' the menu would.
        CType(Member(o, menuItem), MenuItem).PerformClick()
    End Sub

    ''' <summary>A finger on a control: its MouseDown or MouseUp.</summary>
    Private Shared Sub Mouse(ByVal o As Object, ByVal control As String, ByVal what As String)
        ' Calls the protected Control.OnMouseDown or OnMouseUp through reflection. For example,
        ' what = "MouseUp" calls OnMouseUp with one left-button press at (2, 2).
        GetType(Control).GetMethod("On" & what, Flags).Invoke(Member(o, control), New Object() {New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0)})
    End Sub

    ''' <summary>The main form on its Settings tab; what runs after load is left out.</summary>
    Private Function SettingsTab() As SettingsMenuBuilder
        _form = New DalraLinMain
        _form.Show()
        ' The after-load timer is switched off once Show has run, so its work does not run while
        ' the test acts on the form.
        CType(Member(_form, "TimerAfterLoad"), System.Windows.Forms.Timer).Enabled = False
        _form.GetType.GetMethod("SetSlidingButtonStripIndex", Flags).Invoke(_form, New Object() {Member(_form, "_settingsIndex"), False})
        ' Returns the form's own builder, so Tap looks through the same items the form's list
        ' shows.
        Return CType(Member(_form, "_smb"), SettingsMenuBuilder)
    End Function

    ''' <summary>Taps a section, then one of its settings, in the form's list.</summary>
    Private Sub Tap(ByVal smb As SettingsMenuBuilder, ByVal section As String, ByVal setting As String)
        For Each key As String In {section, setting}
            ' Section entries match on Key and setting entries match on Schema.SettingsKey. The
            ' section tap runs first so that its settings are in Items before the setting is
            ' searched. First throws if neither key matches.
            Dim entry As SettingsEntry = smb.Items.ToArray.First(Function(e) e.Key = key OrElse e.Schema.SettingsKey = key)
            ' The list's click handler is called directly, with the form as the sender.
            _form.GetType.GetMethod("PrettyListMiddle_ItemClicked", Flags).Invoke(_form, New Object() {_form, entry, False})
        Next
    End Sub

#End Region

    <Fact>
    Public Sub SchemaIsReadIntoSectionsAndSettings()
        ' A builder made on its own, with no form. Its first items are the eight sections, in
        ' schema order.
        Dim smb As New SettingsMenuBuilder
        Assert.Equal(New String() {"GENERAL", "DISPLAY", "PLAYBACK", "STREAMS", "LIBRARY", "PODCASTS", "CONTROL", "SKIN"}, smb.Items.ToArray.Select(Function(e) e.Key).ToArray)
        smb.LoadMenu("Display")
        Dim mode As SettingsEntry = smb.Items.ToArray.Single(Function(e) e.Schema.SettingsKey = "ALBUMARTLISTDISPLAYMODE")
        Assert.Equal(SettingsEntry.SchemaSettings.SchemaTypeEnum.RADIO, mode.Schema.SchemaType)
        Assert.Equal("Album Art in Lists", mode.Text)
        Assert.Equal(New String() {"0:No album art", "1:Indent when there is art", "2:Always indent"}, mode.Schema.RadioButtons.Select(Function(r) r.Value & ":" & r.LanguageString).ToArray)
        Dim times As SettingsEntry = smb.Items.ToArray.Single(Function(e) e.Schema.SettingsKey = "HOWTOSHOWBUTTONTIMEARGUMENTS")
        ' The setting's minimum, maximum and step are 0, 2 and 1.
        Assert.Equal({0, 2, 1}, {times.Schema.IntMinimum, times.Schema.IntMaximum, times.Schema.IntStep})
        smb.LoadMenu("General")
        Dim fill As SettingsEntry = smb.Items.ToArray.Single(Function(e) e.Schema.SettingsKey = "PREBUFFERFILL")
        Assert.True(fill.Schema.RestartRequired)
        ' The entry's IntValue is the same as the live Settings property.
        Assert.Equal(Settings.PrebufferFill, fill.IntValue)
        Dim count As Integer = 0
        ' Loads each section in turn. There are 58 settings in all, and no text starts with
        ' "<Missing".
        For Each section As String In {"GENERAL", "DISPLAY", "PLAYBACK", "STREAMS", "LIBRARY", "PODCASTS", "CONTROL", "SKIN"}
            smb.LoadMenu(section)
            count += smb.Items.Count
            Assert.DoesNotContain(smb.Items.ToArray, Function(e) e.Text.StartsWith("<Missing"))
        Next
        Assert.Equal(58, count)
    End Sub

    <Fact>
    Public Sub IntSettingIsChangedByPlusAndMinusWithinItsBoundsAndSaved()
        Dim smb As SettingsMenuBuilder = SettingsTab()
        Dim shown As New List(Of String)
        ' The dialog's answer is registered before Tap, because the tap is what opens the editor.
        AnswerDialog(Of SettingsPropertyEditor)(Sub(dlg)
                                                    ' The presses trace as follows: three Inc presses
                                                    ' stop at the maximum, so shown(2) is "2". Five Dec
                                                    ' presses stop at the minimum, so shown(7) is "0".
                                                    ' The last Inc gives "1", which OK saves.
                                                    For Each press As String In {"Inc", "Inc", "Inc", "Dec", "Dec", "Dec", "Dec", "Dec", "Inc"}
                                                        Mouse(dlg, "WP7Button" & press, "MouseDown")
                                                        Mouse(dlg, "WP7Button" & press, "MouseUp")
                                                        shown.Add(CType(Member(dlg, "WP7ButtonInteger"), Control).Text)
                                                    Next
                                                    Click(dlg, "MenuItemOK")
                                                End Sub)
        Tap(smb, "DISPLAY", "HOWTOSHOWBUTTONTIMEARGUMENTS")
        Assert.Equal(New String() {"2", "0", "1"}, {shown(2), shown(7), shown(8)})
        ' The value is read from the file on disk, which shows that OK wrote it there.
        Assert.Equal(1, New NorveTec.Ini.File(Settings.INISettingsPath).Section("Display").IntegerValue("HowToShowButtonTimeArguments"))
    End Sub

    <Fact>
    Public Sub FolderAddedInFolderListEditorIsSavedAsLibraryScanPath()
        Dim smb As SettingsMenuBuilder = SettingsTab()
        ' Each dialog's answer registers the answer for the next dialog before pressing the button
        ' that opens that dialog.
        AnswerDialog(Of SettingsPropertyEditor)(
            Sub(dlg)
                AnswerDialog(Of FolderListEditor)(
                    Sub(fle)
                        AnswerDialog(Of SelectFile)(
                            Sub(sf)
                                Dim node As TreeNode = CType(Member(sf, "TreeView1"), TreeView).Nodes(0)
                                ' Walks down from the first root node, expanding each level before
                                ' searching its children for the next part of the path.
                                For Each part As String In _folder.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                                    node.Expand()
                                    node = node.Nodes.Cast(Of TreeNode).First(Function(n) n.Text = part)
                                Next
                                node.TreeView.SelectedNode = node
                                Click(sf, "MenuItemOK")
                            End Sub)
                        Mouse(fle, "WP7ButtonAdd", "MouseUp")
                        Click(fle, "MenuItemOK")
                    End Sub)
                ' The Boolean button's MouseUp is the press that opens FolderListEditor, whose
                ' answer is registered just before it.
                Mouse(dlg, "WP7ButtonBoolean", "MouseUp")
                Click(dlg, "MenuItemOK")
            End Sub)
        Tap(smb, "LIBRARY", "SCANPATH")
        Settings.ReloadSettingsIni()
        Settings.RefreshScanAndExcludePathsOnNextPropertyGet()
        ' The folder is stored with backslashes. For example, "/tmp/a" reads back as "\tmp\a".
        Assert.Equal(New String() {_folder.Replace("/", "\")}, Settings.LibraryScanPaths.ToArray)
    End Sub

    <Fact>
    Public Sub ResetSettingsFileBringsBackTheOriginal()
        SettingsTab()
        ' 1234 differs from the 500 asserted after the reset.
        Settings.ValueString("Playback", "SeekPreviewWindow") = "1234"
        ' The Radio tab turned off, as the settings editor does it.
        Settings.ValueString("Display", "TabRadioVisible") = "0"
        ' The tabs are reapplied so that the Radio tab is really hidden before the reset. The
        ' saved file then differs from the original.
        _form.GetType.GetMethod("SetVisibleTabs", Flags).Invoke(_form, Nothing)
        Settings.SaveSettings()
        Click(_form, "_menuItemSettingsResetSettingsFile")
        ' After the reset, the settings file has the same text as the original file, and both the
        ' value and the tab come back.
        Assert.Equal(System.IO.File.ReadAllText(Settings.INISettingsOriginalPath), System.IO.File.ReadAllText(Settings.INISettingsPath))
        Assert.Equal(500, Settings.SeekPreviewWindow)
        Assert.True(_form.IsRadioTabVisible)
    End Sub

End Class
