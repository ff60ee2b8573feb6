''' <summary>
''' A dialog that edits one settings entry. The constructor that takes an entry reads its schema
''' type and shows the matching editor: a toggle button, step buttons with a number, a choice list,
''' a path box, or an Edit button that opens a list editor. The handlers change only the working
''' copies _intValue and _stringValue, plus the choice list's selection. MenuItemOK_Click writes
''' those copies back to the entry. Setting must be assigned before any handler runs, because every
''' handler reads _setting.Schema, and the parameterless constructor leaves _setting as Nothing.
''' </summary>
Public Class SettingsPropertyEditor
    Inherits Form

    Public Sub New()
        Me.InitializeComponent()
        ' The handler is called directly so that PanelPushUp already matches the input panel's
        ' state when the form is built, not only after the first EnabledChanged event.
        InputPanelMain_EnabledChanged(Me, System.EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The entry being edited. Assigning it through Setting also reloads both working copies from
    ''' it.
    ''' </summary>
    Private _setting As SettingsEntry = Nothing
    ''' <summary>
    ''' Working copy for BOOL (0 or 1, where any nonzero value reads as true) and for INT, kept
    ''' within the schema's minimum and maximum.
    ''' </summary>
    Private _intValue As Int32 = 0
    ''' <summary>
    ''' Working copy for FILE, FOLDERS, STRING_LIST and REGEX_PATH. On OK it also receives the
    ''' choice list's value.
    ''' </summary>
    Private _stringValue As String = String.Empty

    ''' <summary>
    ''' Setting the colour passes it on to the panels, buttons and labels so the whole form matches.
    ''' The text box and choice list get theirs from BackColorTextBox instead.
    ''' </summary>
    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.BackColor = value
            PanelCombo.BackColor = value
            PanelFile.BackColor = value
            PanelSetting.BackColor = value
            WP7ButtonBoolean.BackColor = value
            WP7ButtonDec.BackColor = value
            WP7ButtonInc.BackColor = value
            WP7ButtonInteger.BackColor = value
            WP7ButtonSelectFile.BackColor = value
            LabelSettingName.BackColor = value
            LabelXLongDesc.BackColor = value
        End Set
    End Property

    ''' <summary>
    ''' The getter reports only TextBoxPathFile's colour. The setter changes both input controls
    ''' together.
    ''' </summary>
    Public Property BackColorTextBox() As System.Drawing.Color
        Get
            Return TextBoxPathFile.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            TextBoxPathFile.BackColor = value
            ComboBoxRadio.BackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike BackColor, the fore colour also reaches the text box and the choice list.
    ''' </summary>
    Public Overrides Property ForeColor() As System.Drawing.Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.ForeColor = value
            TextBoxPathFile.ForeColor = value
            WP7ButtonBoolean.ForeColor = value
            WP7ButtonDec.ForeColor = value
            WP7ButtonInc.ForeColor = value
            WP7ButtonInteger.ForeColor = value
            WP7ButtonSelectFile.ForeColor = value
            ComboBoxRadio.ForeColor = value
            LabelSettingName.ForeColor = value
            LabelXLongDesc.ForeColor = value
        End Set
    End Property

    ''' <summary>
    ''' Me.New runs first so the controls exist before the schema-specific code below shows and
    ''' fills them.
    ''' </summary>
    Public Sub New(ByVal se As SettingsEntry)
        Me.New()
        Setting = se
        Me.LabelSettingName.Text = se.Text
        ' The long description is looked up under the entry's key plus "_LongDesc", so key "X"
        ' reads the text "X_LongDesc".
        Me.LabelXLongDesc.Text = Language.GetLanguageStringNoMissing(Setting.Schema.SettingsKey & "_LongDesc")
        Me.LabelXLongDesc.ShowScrollArrows = True
        Me.LabelXLongDesc.ShowTopLine = True

        _intValue = Setting.IntValue
        _stringValue = Setting.StringValue
        Select Case (Setting.Schema.SchemaType)
            Case SettingsEntry.SchemaSettings.SchemaTypeEnum.BOOL
                WP7ButtonBoolean.Enabled = True
                WP7ButtonBoolean.Visible = True
                WP7ButtonBoolean.BringToFront()
                SetBooleanString()
            Case SettingsEntry.SchemaSettings.SchemaTypeEnum.INT
                WP7ButtonDec.Enabled = True
                WP7ButtonDec.Visible = True
                WP7ButtonDec.BringToFront()
                WP7ButtonInc.Enabled = True
                WP7ButtonInc.Visible = True
                WP7ButtonInc.BringToFront()
                WP7ButtonInteger.Enabled = True
                WP7ButtonInteger.Visible = True
                WP7ButtonInteger.BringToFront()
                WP7ButtonInteger.Text = _intValue.ToString()
            Case SettingsEntry.SchemaSettings.SchemaTypeEnum.LANGUAGE
                PanelCombo.Enabled = True
                PanelCombo.Visible = True
                PanelCombo.BackColor = Me.BackColor
                PanelCombo.BringToFront()
                ComboBoxRadio.BackColor = Me.BackColor
                ComboBoxRadio.ForeColor = Me.ForeColor
                For Each s As String In Settings.AllLanguages
                    ' The comparison is trimmed and ignores case. Add returns the new item's
                    ' index, so only a matching item becomes selected. If nothing matches, nothing
                    ' is selected and Value returns "".
                    If (String.Compare(_setting.StringValue.Trim(), s.Trim(), True) = 0) Then
                        ComboBoxRadio.SelectedIndex = ComboBoxRadio.Items.Add(s)
                    Else
                        ComboBoxRadio.Items.Add(s)
                    End If
                Next
            Case SettingsEntry.SchemaSettings.SchemaTypeEnum.FILE
                PanelFile.Enabled = True
                PanelFile.Visible = True
                PanelFile.BringToFront()
                WP7ButtonSelectFile.Enabled = True
                WP7ButtonSelectFile.Visible = True
                WP7ButtonSelectFile.BringToFront()
                TextBoxPathFile.Text = _stringValue
                TextBoxPathFile.SelectionStart = TextBoxPathFile.Text.Length
                TextBoxPathFile.SelectionLength = 0
                TextBoxPathFile.Focus()
            ' Both list types show their items on extra lines under the long description. FOLDERS
            ' splits on ":" and STRING_LIST on a carriage return, so "A: B::C" shows the lines A,
            ' B and C, with blanks dropped after trimming.
            Case SettingsEntry.SchemaSettings.SchemaTypeEnum.FOLDERS, SettingsEntry.SchemaSettings.SchemaTypeEnum.STRING_LIST
                If _stringValue IsNot Nothing AndAlso _stringValue.Length > 0 Then
                    ' IIf returns an Object holding either a Char or the string vbCr, and CChar
                    ' turns either into the single separator character.
                    For Each s As String In _stringValue.Split(CChar(IIf(Setting.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.FOLDERS, ":"c, vbCr)))
                        s = s.Trim()
                        If s.Length > 0 Then
                            LabelXLongDesc.Text &= vbCrLf & s
                        End If
                    Next
                Else
                    LabelXLongDesc.Text &= (vbCrLf & Language.GetLanguageString("NoItemsInList"))
                End If
                ' The Boolean button is reused here as an Edit button. Its MouseUp handler checks
                ' the schema type to open the right list editor.
                WP7ButtonBoolean.Enabled = True
                WP7ButtonBoolean.Visible = True
                WP7ButtonBoolean.Text = Language.GetLanguageString("Edit")
                WP7ButtonBoolean.BringToFront()
            Case SettingsEntry.SchemaSettings.SchemaTypeEnum.RADIO
                PanelCombo.Enabled = True
                PanelCombo.Visible = True
                PanelCombo.BackColor = Me.BackColor
                PanelCombo.BringToFront()
                ComboBoxRadio.BackColor = Me.BackColor
                ComboBoxRadio.ForeColor = Me.ForeColor
                ' RADIO items are RadioEntry objects, matched on their Value field rather than
                ' their displayed text.
                For Each s As SettingsEntry.SchemaSettings.RadioEntry In _setting.Schema.RadioButtons
                    If (String.Compare(_setting.StringValue.Trim(), s.Value.Trim, True) = 0) Then
                        ComboBoxRadio.SelectedIndex = ComboBoxRadio.Items.Add(s)
                    Else
                        ComboBoxRadio.Items.Add(s)
                    End If
                Next
            ' A path that is typed but not browsed for: the browse button stays hidden and the
            ' text box is widened to the panel's width less 2 pixels.
            Case SettingsEntry.SchemaSettings.SchemaTypeEnum.REGEX_PATH
                PanelFile.Enabled = True
                PanelFile.Visible = True
                WP7ButtonSelectFile.Enabled = False
                WP7ButtonSelectFile.Visible = False
                TextBoxPathFile.Width = PanelFile.Width - 2
                PanelFile.BringToFront()
                TextBoxPathFile.Text = _stringValue
                TextBoxPathFile.Focus()
            Case SettingsEntry.SchemaSettings.SchemaTypeEnum.SKIN
                PanelCombo.Enabled = True
                PanelCombo.Visible = True
                PanelCombo.BackColor = Me.BackColor
                PanelCombo.BringToFront()
                ComboBoxRadio.BackColor = Me.BackColor
                ComboBoxRadio.ForeColor = Me.ForeColor
                For Each s As String In Settings.AllSkins
                    If (String.Compare(_setting.StringValue.Trim(), s.Trim(), True) = 0) Then
                        ComboBoxRadio.SelectedIndex = ComboBoxRadio.Items.Add(s)
                    Else
                        ComboBoxRadio.Items.Add(s)
                    End If
                Next
            ' No editor is shown for this type, but unlike the Case Else branch the form stays
            ' open.
            Case SettingsEntry.SchemaSettings.SchemaTypeEnum.CONTROL_EDITOR
            ' The form cannot usefully close while it is still being constructed. Enabling
            ' TimerClose defers the close until the form is running and the timer ticks.
            Case Else
                MessageBox.Show(Language.GetLanguageString("NotImplemented"), "DalraLin", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                Me.TimerClose.Enabled = True
        End Select
    End Sub

    ''' <summary>
    ''' The setter dereferences value straight away, so assigning Nothing raises a
    ''' NullReferenceException.
    ''' </summary>
    Public Property Setting() As SettingsEntry
        Get
            Return _setting
        End Get
        Set(ByVal value As SettingsEntry)
            _setting = value
            _intValue = _setting.IntValue
            _stringValue = _setting.StringValue
        End Set
    End Property

    ''' <summary>
    ''' For the choice-list types this reads the live selection, not _stringValue. It returns ""
    ''' when nothing is selected or when the type has no case here, such as CONTROL_EDITOR.
    ''' </summary>
    Public ReadOnly Property Value() As String
        Get
            Select Case (Setting.Schema.SchemaType)
                Case SettingsEntry.SchemaSettings.SchemaTypeEnum.BOOL, SettingsEntry.SchemaSettings.SchemaTypeEnum.INT
                    Return _intValue.ToString()
                Case SettingsEntry.SchemaSettings.SchemaTypeEnum.FILE, SettingsEntry.SchemaSettings.SchemaTypeEnum.FOLDERS, SettingsEntry.SchemaSettings.SchemaTypeEnum.STRING_LIST, SettingsEntry.SchemaSettings.SchemaTypeEnum.REGEX_PATH
                    Return _stringValue
                Case SettingsEntry.SchemaSettings.SchemaTypeEnum.LANGUAGE, SettingsEntry.SchemaSettings.SchemaTypeEnum.SKIN, SettingsEntry.SchemaSettings.SchemaTypeEnum.RADIO
                    Dim o As Object = ComboBoxRadio.SelectedItem
                    If (o IsNot Nothing) Then
                        ' The checks use exact types. A RadioEntry yields its stored Value rather
                        ' than its display text, a String (language or skin) is returned as it is,
                        ' and any other object falls back to ToString.
                        If (o.GetType() Is GetType(SettingsEntry.SchemaSettings.RadioEntry)) Then
                            Return (CType(o, SettingsEntry.SchemaSettings.RadioEntry)).Value
                        ElseIf o.GetType() Is GetType(String) Then
                            Return CStr(o)
                        End If
                        Return o.ToString
                    End If
            End Select
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' One button serves three roles, chosen by schema type: the folder list editor, the string
    ''' list editor, or the true/false toggle.
    ''' </summary>
    Private Sub WP7ButtonBoolean_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WP7ButtonBoolean.MouseUp
        If _setting.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.FOLDERS Then
            Dim folders As New List(Of String)()
            If _stringValue IsNot Nothing AndAlso _stringValue.Length > 0 Then
                For Each s As String In _stringValue.Split(":"c)
                    s = s.Trim()
                    If s.Length > 0 Then
                        folders.Add(s)
                    End If
                Next
            End If
            ' The editor starts from the parsed folders. Any result other than Cancel rebuilds
            ' both the description and the ":"-joined value.
            Dim e2 As New FolderListEditor(folders)
            e2.BackColor = Me.BackColor
            e2.ForeColor = Me.ForeColor
            If e2.ShowDialog() <> System.Windows.Forms.DialogResult.Cancel Then
                Dim first As Boolean = True
                LabelXLongDesc.Text = Language.GetLanguageStringNoMissing(Setting.Schema.SettingsKey & "_LongDesc")
                _stringValue = ""
                ' Empty entries are left out of the label but still joined. For example, "a", ""
                ' and "b" give "a::b", and re-parsing later drops the blank.
                For Each f As String In e2.Folders
                    f = f.Trim()
                    If f.Length > 0 Then
                        LabelXLongDesc.Text &= vbCrLf & f
                    End If
                    If first Then
                        _stringValue = f
                        first = False
                    Else
                        _stringValue &= ":" & f
                    End If
                Next
                ' An empty or all-blank list leaves _stringValue as "", so the label shows the
                ' no-items text instead.
                If _stringValue.Length <= 0 Then
                    LabelXLongDesc.Text &= (vbCrLf & Language.GetLanguageString("NoItemsInList"))
                End If
            End If
        ElseIf _setting.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.STRING_LIST Then
            Dim strings As New List(Of String)()
            If _stringValue IsNot Nothing AndAlso _stringValue.Length > 0 Then
                ' The split uses Chr(13), the same character used for joining below, so values
                ' round-trip. A stored CR LF leaves a leading LF on each piece, which Trim then
                ' removes.
                For Each s As String In _stringValue.Split(Chr(13))
                    s = s.Trim()
                    If s.Length > 0 Then
                        strings.Add(s)
                    End If
                Next
            End If
            Dim e2 As New StringListEditor(strings)
            e2.BackColor = Me.BackColor
            e2.ForeColor = Me.ForeColor
            If e2.ShowDialog() <> System.Windows.Forms.DialogResult.Cancel Then
                Dim first As Boolean = True
                LabelXLongDesc.Text = Language.GetLanguageStringNoMissing(Setting.Schema.SettingsKey & "_LongDesc")
                _stringValue = ""
                For Each f As String In e2.Strings
                    f = f.Trim()
                    If f.Length > 0 Then
                        LabelXLongDesc.Text &= (vbCrLf & f)
                    End If
                    If first Then
                        _stringValue = f
                        first = False
                    Else
                        _stringValue &= vbCr & f
                    End If
                Next
                If _stringValue.Length <= 0 Then
                    LabelXLongDesc.Text &= (vbCrLf & Language.GetLanguageString("NoItemsInList"))
                End If
            End If
        Else
            'It's a boolean
            If _intValue = 0 Then
                _intValue = 1
            Else
                ' Any nonzero value, such as 5, becomes 0 here, and the next toggle gives 1, so
                ' the stored value settles to 0 or 1.
                _intValue = 0
            End If
            SetBooleanString()
        End If
    End Sub

    ''' <summary>
    ''' The number pad opens with the current value, and its result is clamped to the schema's
    ''' range. With a range of 0 to 100, an entry of 250 becomes 100.
    ''' </summary>
    Private Sub WP7ButtonInteger_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WP7ButtonInteger.MouseUp
        Dim np As New NumPad()
        np.Text = _intValue.ToString
        If np.ShowDialog() <> System.Windows.Forms.DialogResult.Cancel Then
            _intValue = np.ValueInteger
            If _intValue > _setting.Schema.IntMaximum Then
                _intValue = _setting.Schema.IntMaximum
            ElseIf _intValue < _setting.Schema.IntMinimum Then
                _intValue = _setting.Schema.IntMinimum
            End If
            WP7ButtonInteger.Text = _intValue.ToString()
        End If
    End Sub

    ''' <summary>
    ''' One press steps once at once and starts TimerRepeat at 500 ms. Each tick calls this handler
    ''' again, and because the timer is already running it is not restarted. With a step of 5 and a
    ''' maximum of 100, the value 98 becomes 100.
    ''' </summary>
    Private Sub WP7ButtonInc_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WP7ButtonInc.MouseDown
        _intValue += _setting.Schema.IntStep
        If _intValue > _setting.Schema.IntMaximum Then
            _intValue = _setting.Schema.IntMaximum
        End If
        WP7ButtonInteger.Text = _intValue.ToString()
        ' _lastWasInc is set only when repeating starts, so the tick keeps stepping in the
        ' direction of the button first pressed.
        If (Not TimerRepeat.Enabled) Then
            _lastWasInc = True
            TimerRepeat.Interval = 500
            TimerRepeat.Enabled = True
        End If
    End Sub

    Private Sub WP7ButtonDec_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WP7ButtonDec.MouseDown
        _intValue -= _setting.Schema.IntStep
        If _intValue < _setting.Schema.IntMinimum Then
            _intValue = _setting.Schema.IntMinimum
        End If
        WP7ButtonInteger.Text = _intValue.ToString()
        If (Not TimerRepeat.Enabled) Then
            _lastWasInc = False
            TimerRepeat.Interval = 500
            TimerRepeat.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Releasing either step button ends the auto-repeat started on MouseDown.
    ''' </summary>
    Private Sub WP7ButtonDecInc_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WP7ButtonDec.MouseUp, WP7ButtonInc.MouseUp
        TimerRepeat.Enabled = False
    End Sub

    ''' <summary>
    ''' Shows the localised True for any nonzero _intValue and False for 0.
    ''' </summary>
    Private Sub SetBooleanString()
        If _intValue <> 0 Then
            WP7ButtonBoolean.Text = Language.GetLanguageString("True")
        Else
            WP7ButtonBoolean.Text = Language.GetLanguageString("False")
        End If
    End Sub

    Private Sub MenuItemOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemOK.Click
        If Setting.Schema.RestartRequired Then
            MessageBox.Show(Language.GetLanguageString("SettingsRestartWarning"), "DalraLin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
        End If
        ' The text box (FILE, REGEX_PATH) and the choice list (RADIO, SKIN, LANGUAGE) hold what
        ' was typed, browsed or chosen.
        If PanelFile.Enabled Then _stringValue = TextBoxPathFile.Text
        ' The choice list stores the schema value of the selected item rather than its display
        ' text.
        If PanelCombo.Enabled Then _stringValue = Value
        ' Both working copies are always written back. Whichever one this schema type never
        ' changed still holds the value loaded from the entry, so the entry keeps that value.
        Setting.IntValue = _intValue
        Setting.StringValue = _stringValue
        ' The result is set before Close so that the caller's ShowDialog returns OK.
        DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub MenuItemCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemCancel.Click
        ' Only OK writes to Setting, so cancelling leaves the entry exactly as it was.
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' The direction TimerRepeat_Tick repeats in: True steps up and False steps down.
    ''' </summary>
    Private _lastWasInc As Boolean = False
    Private Sub TimerRepeat_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerRepeat.Tick
        ' After the first 500 ms wait, repeats come every 50 ms, about twenty steps a second,
        ' until MouseUp stops the timer.
        TimerRepeat.Interval = 50
        If _lastWasInc Then
            ' The step handlers ignore their event arguments, so an empty MouseEventArgs is enough
            ' to reuse them.
            WP7ButtonInc_MouseDown(Me, New MouseEventArgs(MouseButtons.None, 1, 0, 0, 0))
        Else
            WP7ButtonDec_MouseDown(Me, New MouseEventArgs(MouseButtons.None, 1, 0, 0, 0))
        End If
    End Sub

    ''' <summary>
    ''' The box receives the chosen file's Path only when its Filename is non-empty. The text is
    ''' committed to the entry only when OK is pressed.
    ''' </summary>
    Private Sub WP7ButtonSelectFile_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WP7ButtonSelectFile.MouseUp
        Dim f As New SelectFile()
        If f.ShowDialog() <> System.Windows.Forms.DialogResult.Cancel Then
            If f.Filename.Length <= 0 Then
                MessageBox.Show(Language.GetLanguageString("SettingsBadFilename"), "DalraLin")
            Else
                TextBoxPathFile.Text = f.Path
                ' Putting the caret at the end keeps the end of a long path in view.
                TextBoxPathFile.SelectionStart = TextBoxPathFile.Text.Length
                TextBoxPathFile.SelectionLength = 0
                TextBoxPathFile.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' While the input panel is enabled, PanelPushUp grows to the panel's height and pushes the
    ''' content above it. It shrinks to 0 when the panel is disabled.
    ''' </summary>
    Private Sub InputPanelMain_EnabledChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InputPanelMain.EnabledChanged
        If (InputPanelMain.Enabled) Then
            PanelPushUp.Height = InputPanelMain.Bounds.Height
        Else
            PanelPushUp.Height = 0
        End If
    End Sub

    Private Sub TimerClose_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerClose.Tick
        ' The timer is disabled first so that Close runs on one tick only.
        TimerClose.Enabled = False
        Me.Close()
    End Sub
End Class
