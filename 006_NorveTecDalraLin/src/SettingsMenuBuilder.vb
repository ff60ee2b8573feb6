' Builds a two-level settings menu from the INI schema returned by Settings.GetSettingsSchema. The
' root list has one entry per section named in the schema's "Sections" value, and each section
' holds setting entries built from keys shaped like SECTION_SETTING. The constructor calls
' ReloadSettingSchema, which clears both levels and rebuilds them, reading current values through
' Settings. LoadMenu and the Location property set the navigation state, and Items returns the
' list that matches that state.
Imports NorveTec.Ini

Public Class SettingsMenuBuilder
	Public Enum SettingsLocation
		Sections
		Entries
	End Enum
	''' <summary>
	''' Groups one menu section: its upper-cased key, its localized display name and its own list of
	''' setting entries.
	''' </summary>
	Public Class SettingsSection
		Private _sectionKey As String = String.Empty
		Public Property SectionKey() As String
			Get
				Return _sectionKey
			End Get
			Set(ByVal value As String)
				_sectionKey = value
			End Set
		End Property
		Private _sectionName As String = String.Empty
		Public Property SectionName() As String
			Get
				Return _sectionName
			End Get
			Set(ByVal value As String)
				_sectionName = value
			End Set
		End Property

		Private _settingsList As New MobilePrettyGui.EnumerableInterfaceList(Of SettingsEntry, MobilePrettyGui.iPrettyListItem)
		Public ReadOnly Property Entries() As MobilePrettyGui.EnumerableInterfaceList(Of SettingsEntry, MobilePrettyGui.iPrettyListItem)
			Get
				Return _settingsList
			End Get
		End Property
	End Class

	Public Sub New()
		ReloadSettingSchema()
	End Sub
	Private _rootMenu As New MobilePrettyGui.EnumerableInterfaceList(Of SettingsEntry, MobilePrettyGui.iPrettyListItem)
	Private _settingsMenus As New List(Of SettingsSection)
	Private _curSettingsMenu As SettingsSection = Nothing
	''' <summary>
	''' Returns the root list at Sections and the loaded section's list at Entries. The Location
	''' setter does not touch the current section, so setting Entries without a successful LoadMenu
	''' returns Nothing.
	''' </summary>
	Public ReadOnly Property Items() As MobilePrettyGui.EnumerableInterfaceList(Of SettingsEntry, MobilePrettyGui.iPrettyListItem)
		Get
			If _location = SettingsLocation.Sections Then
				Return _rootMenu
			ElseIf _location = SettingsLocation.Entries AndAlso _curSettingsMenu IsNot Nothing Then
				Return _curSettingsMenu.Entries
			Else
				Return Nothing
			End If
		End Get
	End Property
	Private _location As SettingsLocation = SettingsLocation.Sections
	Public Property Location() As SettingsLocation
		Get
			Return _location
		End Get
		Set(ByVal value As SettingsLocation)
			_location = value
		End Set
	End Property
	''' <summary>
	''' True only inside a section; going back means setting Location to Sections.
	''' </summary>
	Public ReadOnly Property CanGoPreviousMenu() As Boolean
		Get
			Return (_location = SettingsLocation.Entries)
		End Get
	End Property
	''' <summary>
	''' Resets to the root first, so an unknown key leaves the builder at Sections with no current
	''' section. The comparison ignores case, so "display" selects "DISPLAY", and the first match
	''' wins.
	''' </summary>
	Public Sub LoadMenu(ByVal key As String)
		_location = SettingsLocation.Sections
		_curSettingsMenu = Nothing
		For Each setProf As SettingsSection In _settingsMenus
			If String.Compare(setProf.SectionKey, key, True) = 0 Then
				_location = SettingsLocation.Entries
				_curSettingsMenu = setProf
				Return
			End If
		Next
	End Sub
	Public Sub ClearSettingsSections()
		For Each setProf As SettingsSection In _settingsMenus
			setProf.Entries.Clear()
		Next
		' Dropping the reference makes Items return Nothing until LoadMenu runs again.
		If _curSettingsMenu IsNot Nothing Then
			_curSettingsMenu.Entries.Clear()
			_curSettingsMenu = Nothing
		End If
		_rootMenu.Clear()
		_settingsMenus.Clear()
	End Sub
	Public Sub ReloadSettingSchema()
		ClearSettingsSections()
		Dim stringSections() As String
		Dim iniSchema = Settings.GetSettingsSchema
		Dim sectionData As String = iniSchema.StringValue("Sections")
		If sectionData IsNot Nothing AndAlso sectionData.Length > 0 Then
			' Splits on single spaces, so "GENERAL  DISPLAY" yields three tokens, the middle one
			' empty, and each token becomes a section.
			stringSections = sectionData.Split(New Char() {" "c})
			If stringSections IsNot Nothing Then
				For Each stringSection As String In stringSections
					Dim newSection As New SettingsSection()
					Dim entry As New SettingsEntry()
					' The root entry's Key equals the section key, so a chosen root item's Key can
					' be passed straight to LoadMenu.
					newSection.SectionKey = stringSection.Trim.ToUpper
					entry.Key = newSection.SectionKey
					newSection.SectionName = GetLanguageString(newSection.SectionKey)
					entry.Text = newSection.SectionName
					_rootMenu.Add(entry)
					_settingsMenus.Add(newSection)
				Next
			End If
		End If

		Dim sectionName() As String
		' Only keys with exactly one underscore are settings: "DISPLAY_FONTSIZE" gives section
		' DISPLAY and setting FONTSIZE, while "Sections" and "A_B_C" are skipped.
		For Each keyName As String In iniSchema.Keys
			sectionName = keyName.Split(New Char() {"_"c})
			If sectionName.Count = 2 Then
				' Searches for the owning section. Each Exit For below leaves only this loop, so a
				' bad key is dropped and the next key is still processed.
				For Each secProf As SettingsSection In _settingsMenus
					If secProf.SectionKey = sectionName(0).Trim.ToUpper Then
						Dim items() As String
						' Values are space-separated: restart flag, type, then type-specific
						' arguments, for example "1 INT 0 100 5".
						items = iniSchema.StringValueNoNull(keyName, "").Split(New Char() {" "c})
						' A value with fewer than two tokens is skipped without logging.
						If items.Count >= 2 Then
							Dim setEnt As New SettingsEntry()
							setEnt.Schema.SectionKey = secProf.SectionKey
							setEnt.Schema.SettingsKey = sectionName(1).Trim.ToUpper
							setEnt.Text = GetLanguageString(setEnt.Schema.SettingsKey)
							setEnt.Subtext = GetLanguageStringNoMissing(String.Concat(setEnt.Schema.SettingsKey, "_Desc"))
							'keys
							If items(0).Trim = "0" Then
								setEnt.Schema.RestartRequired = False
							ElseIf items(0).Trim = "1" Then
								setEnt.Schema.RestartRequired = True
							Else
								ErrorLog.WriteToErrorLog(String.Concat("SettingsMenuBuilder.ReloadSettingSchema :: invalid restart value :: ", items(0).Trim))
								Exit For
							End If
							'values
							Select Case items(1).Trim.ToUpper
								Case "BOOL"
									setEnt.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.BOOL
									' BOOL is stored as an integer; IntValue keeps its default
									' when nothing is stored.
									Dim boolVal = Settings.ValueInteger(setEnt.Schema.SectionKey, setEnt.Schema.SettingsKey)
									If boolVal.HasValue Then setEnt.IntValue = boolVal
								Case "CONTROL_EDITOR"
									setEnt.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.CONTROL_EDITOR
								Case "STREAMREGEX_EDITOR"
									setEnt.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.STREAMREGEX_EDITOR
								Case "SUBSCRIPTION_EDITOR"
									setEnt.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.SUBSCRIPTION_EDITOR
								Case "INT"
									setEnt.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.INT
									Dim intVal = Settings.ValueInteger(setEnt.Schema.SectionKey, setEnt.Schema.SettingsKey)
									If intVal.HasValue Then setEnt.IntValue = intVal
									' Optional minimum, maximum and step sit at positions 2 to 4,
									' and "X" or an unparsable token leaves that limit unset. For
									' example, "0 INT 1 X 2" sets minimum 1 and step 2 but no
									' maximum.
									If items.Count >= 3 AndAlso (items(2).Trim.ToUpper <> "X") Then
										Try
											setEnt.Schema.IntMinimum = Int32.Parse(items(2))
										Catch generatedExceptionName As Exception
										End Try
									End If
									If items.Count >= 4 AndAlso (items(3).Trim.ToUpper <> "X") Then
										Try
											setEnt.Schema.IntMaximum = Int32.Parse(items(3))
										Catch generatedExceptionName As Exception
										End Try
									End If
									If items.Count >= 5 Then
										If items(4).Trim.ToUpper <> "X" Then
											Try
												setEnt.Schema.IntStep = Int32.Parse(items(4))
											Catch generatedExceptionName As Exception
											End Try
										End If
									End If
								Case "LANGUAGE"
									setEnt.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.LANGUAGE
									Dim stringVal = Settings.ValueString(setEnt.Schema.SectionKey, setEnt.Schema.SettingsKey)
									If stringVal IsNot Nothing Then setEnt.StringValue = stringVal
								Case "FILE"
									setEnt.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.FILE
									Dim stringVal = Settings.ValueString(setEnt.Schema.SectionKey, setEnt.Schema.SettingsKey)
									If stringVal IsNot Nothing Then setEnt.StringValue = stringVal
								Case "FOLDERS"
									setEnt.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.FOLDERS
									' Reads the stored list, passing ':' as the separator.
									setEnt.StringValue = Settings.ValueListString(setEnt.Schema.SectionKey, setEnt.Schema.SettingsKey, ":"c)
								Case "RADIO"
									setEnt.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.RADIO
									Dim valList() As String
									' Each token from position 2 is "value|languageKey", and
									' tokens without exactly one pipe are ignored. For example, "0
									' RADIO 1|OPT_ON 0|OPT_OFF" yields two buttons.
									For x As Integer = 2 To items.Count - 1
										valList = items(x).Split(New Char() {"|"c})
										If valList.Count = 2 Then
											Dim rButton As New SettingsEntry.SchemaSettings.RadioEntry()
											rButton.Value = valList(0)
											rButton.LanguageString = GetLanguageString(valList(1))
											setEnt.Schema.RadioButtons.Add(rButton)
										End If
									Next
									' A RADIO setting without any valid button is logged and
									' dropped.
									If setEnt.Schema.RadioButtons.Count <= 0 Then
										ErrorLog.WriteToErrorLog("SettingsMenuBuilder.ReloadSettingSchema :: No valid radio items.")
										Exit For
									Else
										setEnt.StringValue = Settings.ValueString(setEnt.Schema.SectionKey, setEnt.Schema.SettingsKey)
									End If
								Case "STRING_LIST"
									setEnt.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.STRING_LIST
									' Reads the list with a carriage return as the separator, so
									' each item takes its own line.
									setEnt.StringValue = Settings.ValueListString(setEnt.Schema.SectionKey, setEnt.Schema.SettingsKey, Chr(13))
								Case "REGEX_PATH"
									setEnt.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.REGEX_PATH
									Dim stringVal = Settings.ValueString(setEnt.Schema.SectionKey, setEnt.Schema.SettingsKey)
									If stringVal IsNot Nothing Then setEnt.StringValue = stringVal
								Case "SKIN"
									setEnt.Schema.SchemaType = SettingsEntry.SchemaSettings.SchemaTypeEnum.SKIN
									Dim stringVal = Settings.ValueString(setEnt.Schema.SectionKey, setEnt.Schema.SettingsKey)
									If stringVal IsNot Nothing Then setEnt.StringValue = stringVal
								Case Else
									' Unknown type names are logged and the key gets no entry.
									ErrorLog.WriteToErrorLog(String.Concat("SettingsMenuBuilder.ReloadSettingSchema :: Invalid schema type :: ", items(1).Trim))
									Exit For
							End Select

							' Reached only when the restart flag and type were both valid; Exit
							' For stops the section search once the entry is placed.
							secProf.Entries.Add(setEnt)
							Exit For
						End If
					End If
				Next
			End If
		Next
		'clean up
		iniSchema = Nothing
	End Sub

End Class
