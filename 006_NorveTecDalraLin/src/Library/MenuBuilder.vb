' Drives library navigation. Each menu level is a named section of the library INI file, and the
' section's Mode decides where its entries come from: a fixed list of submenus, a grouping query
' against the SQL CE database, an item query over files or playlists, a playlist file, or an
' external plugin assembly. NextMenu pushes the section name and a variable list onto two parallel
' stacks and rebuilds Items, while PreviousMenu and RefreshMenu pop and replay those levels.
' Column values captured at one level become {Name} placeholders that are substituted into the
' next level's query text. While a plugin is loaded, navigation calls are forwarded to it and its
' items are copied in, either at once or after its completion event.
Imports System.Data.Common
Imports NorveTec.Ini
Imports MobilePrettyGui
Imports NorveTec.DalraLin.Playlists
Imports System.Data.SqlServerCe

Namespace Library
    Public Class MenuBuilder

        ''' <summary>
        ''' Raised from CurPlugin_NextMenuAsyncCompleted when a plugin finishes an asynchronous menu
        ''' request that is still being awaited.
        ''' </summary>
        Public Event CallAsyncPluginAssignItemsOnMainThread()
        ''' <summary>
        ''' Raised with False while an asynchronous plugin menu is pending, and with True when items
        ''' are assigned or the wait is cancelled.
        ''' </summary>
        Public Event SetListEnabled(ByVal enabled As Boolean)

        ''' <summary>
        ''' _libIni holds the library definition, loaded once in the constructor; _currentMenu is
        ''' the stack of section names visited, with the current level on top.
        ''' </summary>
        Private _libIni As New File, _currentMenu As New Stack(Of String)
        ''' <summary>
        ''' Runs parallel to _currentMenu: NextMenu pushes one list per level so the two counts stay
        ''' equal, and the top list supplies the {Name} substitutions for the current level's
        ''' queries.
        ''' </summary>
        Private _variables As New Stack(Of List(Of KeyValuePair(Of String, String)))
        Private _items As New EnumerableInterfaceList(Of LibraryEntry, iPrettyListItem)
        ''' <summary>
        ''' Set at the end of every NextMenu call, whether or not a level was actually entered.
        ''' </summary>
        Private _lastRefreshTime As DateTime = DateTime.MinValue
        ''' <summary>
        ''' Remembered from the most recent item query and exposed through the LastQuery properties:
        ''' the table name upper-cased and unbracketed, the parsed where clause and the comma-joined
        ''' order.
        ''' </summary>
        Private _lastQueryTable As String = "", _lastQueryWhere As DalraLinDB.WhereClause = Nothing, _lastQueryOrder As String = ""
        ''' <summary>
        ''' LoadItemPlaylist sets both after a successful load, and LoadItemQuery sets _lastIsQuery
        ''' to True; neither clears the other's fields.
        ''' </summary>
        Private _lastFilePath As String = "", _lastIsQuery As Boolean = False
        ''' <summary>
        ''' When not Nothing, NextMenu, PreviousMenu and CanGoPreviousMenu defer to this plugin
        ''' instead of the INI sections.
        ''' </summary>
        Private _curPlugin As Plugin.iLibraryPlugin = Nothing
        ''' <summary>
        ''' True from a plugin NextMenu call that returned False until either its completion event
        ''' or a cancel from PreviousMenu.
        ''' </summary>
        Private _waitingForAsyncPluginMenu As Boolean = False

        Private _db As DalraLinDB

        ''' <summary>
        ''' Loads the library INI from Settings.INILibraryPath and enters Main, so a new instance
        ''' already has one level on both stacks and its items built.
        ''' </summary>
        Public Sub New(ByVal db As DalraLinDB)
            _db = db

            _libIni.LoadFile(Settings.INILibraryPath)

            ResetMenu()
        End Sub

        Public ReadOnly Property LastRefreshTime() As DateTime
            Get
                Return _lastRefreshTime
            End Get
        End Property

        ''' <summary>
        ''' Only the first entry is examined, so a mixed plugin list is judged by its first item.
        ''' </summary>
        Public ReadOnly Property ItemsAreAVPLEntries() As Boolean
            Get
                If _items.Count > 0 AndAlso _items(0).AVPLRef IsNot Nothing Then Return True
                Return False
            End Get
        End Property

        Public ReadOnly Property LastQueryTable() As String
            Get
                Return _lastQueryTable
            End Get
        End Property
        Public ReadOnly Property LastQueryWhere() As DalraLinDB.WhereClause
            Get
                Return _lastQueryWhere
            End Get
        End Property
        Public ReadOnly Property LastQueryOrder() As String
            Get
                Return _lastQueryOrder
            End Get
        End Property
        Public ReadOnly Property LastFilePath() As String
            Get
                Return _lastFilePath
            End Get
        End Property
        Public ReadOnly Property LastIsQuery() As Boolean
            Get
                Return _lastIsQuery
            End Get
        End Property

        ''' <summary>
        ''' Top of the section-name stack, or an empty string when no level has been entered.
        ''' </summary>
        Public ReadOnly Property CurrentMenu() As String
            Get
                If _currentMenu.Count > 0 Then
                    Return _currentMenu.Peek.ToString
                Else
                    Return ""
                End If
            End Get
        End Property

        Public ReadOnly Property Items() As EnumerableInterfaceList(Of LibraryEntry, iPrettyListItem)
            Get
                Return _items
            End Get
        End Property

        ''' <summary>
        ''' Disposes every entry before emptying the list; NextMenu and AssignPluginItems call this
        ''' before rebuilding, so old entries are released on each level change.
        ''' </summary>
        Public Sub ClearItems()
            For Each t As LibraryEntry In _items
                t.Dispose()
            Next
            _items.Clear()
        End Sub

        ''' <summary>
        ''' Empties both stacks together to keep their counts equal, then re-enters Main with no
        ''' inherited variables.
        ''' </summary>
        Public Sub ResetMenu()
            _currentMenu.Clear()
            _variables.Clear()
            NextMenu("Main")
        End Sub

        ''' <summary>
        ''' Returns False only when it cancels a pending asynchronous plugin request, and in that
        ''' case the menu does not move.
        ''' </summary>
        Public Function PreviousMenu() As Boolean
            Dim success As Boolean = True
            If _curPlugin IsNot Nothing Then
                ' A pending asynchronous request is cancelled instead of navigating back, and the
                ' list, disabled while waiting, is re-enabled.
                If _waitingForAsyncPluginMenu Then
                    _curPlugin.CancelAsync()
                    _waitingForAsyncPluginMenu = False
                    RaiseEvent SetListEnabled(True)
                    success = False
                Else
                    ' The plugin first tries to step back inside its own menus; False means it is
                    ' at its root, so control returns to the INI menus.
                    If _curPlugin.PreviousMenu() Then
                        AssignPluginItems()
                    Else
                        ' Handlers are detached before the reference is dropped so the discarded
                        ' plugin no longer calls into this instance; failures while detaching are
                        ' ignored.
                        Try
                            RemoveHandler _curPlugin.NextMenuAsyncCompleted, AddressOf CurPlugin_NextMenuAsyncCompleted
                        Catch

                        End Try
                        Try
                            RemoveHandler _curPlugin.GetApplicationSetting, AddressOf CurPlugin_GetApplicationSetting
                        Catch

                        End Try
                        _curPlugin = Nothing
                        ' The top level is the PLUGIN section that loaded the plugin; popping it
                        ' and then re-entering its parent through NextMenu, which pushes the
                        ' parent back, shows the parent again.
                        _currentMenu.Pop()
                        _variables.Pop()
                        NextMenu(_currentMenu.Pop, _variables.Pop)
                    End If
                End If
            Else
                ' Example: stacks [Main, Artists, Albums] drop Albums, then Artists and its
                ' variable list are popped and passed to NextMenu, which pushes them back, leaving
                ' [Main, Artists] with Artists rebuilt. With only one level, or with mismatched
                ' counts, it falls back to Main.
                If _currentMenu.Count >= 2 AndAlso _currentMenu.Count = _variables.Count Then
                    _currentMenu.Pop()
                    _variables.Pop()
                    NextMenu(_currentMenu.Pop, _variables.Pop)
                Else
                    ResetMenu()
                End If
            End If
            Return success
        End Function

        Public Sub RefreshMenu()
            ' Pops the current level and replays it with its own saved variables, so its query
            ' runs again against current data; NextMenu pushes the same pair back.
            If _currentMenu.Count >= 1 AndAlso _currentMenu.Count = _variables.Count Then
                NextMenu(_currentMenu.Pop, _variables.Pop)
            Else
                ResetMenu()
            End If
        End Sub

        ''' <summary>
        ''' True while a plugin is active, or when the current section is anything other than Main
        ''' (compared case-insensitively).
        ''' </summary>
        Public ReadOnly Property CanGoPreviousMenu() As Boolean
            Get
                If _curPlugin IsNot Nothing OrElse _
                    _currentMenu.Peek.ToUpper <> "MAIN" Then Return True
                Return False
            End Get
        End Property

        ''' <summary>
        ''' No variables are given, so the new level inherits a copy of the current level's list.
        ''' </summary>
        Public Function NextMenu(ByVal submenu As String) As Boolean
            Return NextMenu(submenu, CType(Nothing, List(Of KeyValuePair(Of String, String))))
        End Function
        ''' <summary>
        ''' Passes the selected entry's variable list, which for submenu-query rows holds the
        ''' parent's variables plus that row's columns; a Nothing list falls back to inheriting.
        ''' </summary>
        Public Function NextMenu(ByVal submenu As String, ByVal le As LibraryEntry) As Boolean
            If le IsNot Nothing Then
                Return NextMenu(submenu, le.Variables)
            Else
                Return NextMenu(submenu)
            End If
        End Function
        ''' <summary>
        ''' Returns False when a plugin answers asynchronously, when the plugin supplies no items,
        ''' or when a PLUGIN section fails to load. Otherwise it returns True, including when the
        ''' section or its Mode key is missing.
        ''' </summary>
        Public Function NextMenu(ByVal submenu As String, ByVal var As List(Of KeyValuePair(Of String, String))) As Boolean
            Dim success As Boolean = True
            If _curPlugin IsNot Nothing Then
                'we're running via a plugin... pass on this request
                If _curPlugin.NextMenu(submenu) = True Then
                    'synchronous - plugin provided output
                    success = AssignPluginItems()
                Else
                    'asynchronous - plugin will fire an event when it is ready to display the LibraryEntry'ies
                    _waitingForAsyncPluginMenu = True
                    ' The list stays disabled until AssignPluginItems, or a cancel in
                    ' PreviousMenu, raises SetListEnabled(True).
                    RaiseEvent SetListEnabled(False)
                    success = False
                End If
            Else
                'we're running a local menu action... execute it directly
                Dim sec As [Section] = _libIni.Section(submenu)
                ' A missing section or Mode key leaves the stacks and Items untouched.
                If sec IsNot Nothing Then
                    Dim mode As String = sec.StringValue("Mode")
                    If mode IsNot Nothing Then
                        Dim vars As List(Of KeyValuePair(Of String, String))
                        If var IsNot Nothing Then
                            ' Copies keep each level's list separate from the caller's list and
                            ' the parent level's list.
                            vars = New List(Of KeyValuePair(Of String, String))(var) ' column name, value in that column
                        Else
                            If _variables.Count > 0 Then
                                vars = New List(Of KeyValuePair(Of String, String))(_variables.Peek)
                            Else
                                vars = New List(Of KeyValuePair(Of String, String))
                            End If
                        End If
                        ' Pushing before the loader runs matters for two reasons. The loaders read
                        ' _variables.Peek, so they see this level's list. A PLUGIN section also
                        ' stays on the stack as the level that PreviousMenu later pops.
                        _currentMenu.Push(submenu)
                        _variables.Push(vars) 'by here, _variables.Count will be the same as _currentMenu.Count

                        ClearItems()
                        ' Mode is matched trimmed and upper-cased; an unrecognised mode still
                        ' pushes the level and clears the items, leaving the list empty.
                        Select Case mode.Trim.ToUpper
                            Case "MENUS"
                                LoadMenus(sec)
                            Case "SUBMENUQUERY"
                                LoadSubMenuQuery(sec)
                            Case "ITEMQUERY"
                                LoadItemQuery(sec)
                            Case "ITEMPLAYLIST"
                                LoadItemPlaylist(sec)
                            Case "PLUGIN"
                                ' A PLUGIN section without a Plugin key also leaves an empty
                                ' level, with success still True.
                                Dim pluginFile As String = sec.StringValue("Plugin")
                                If pluginFile IsNot Nothing Then
                                    success = LoadPlugin(pluginFile)
                                End If
                        End Select
                    End If
                End If
            End If
            _lastRefreshTime = DateTime.Now
            Return success
        End Function

        ''' <summary>
        ''' Every key whose trimmed name starts with SubMenu, in any case (for example SubMenu1 and
        ''' SubMenu2), adds one entry. The key's value is the target section, and its text is that
        ''' value looked up as a language string. Nothing Variables makes NextMenu inherit the
        ''' current list when the entry is chosen.
        ''' </summary>
        Private Sub LoadMenus(ByVal section As [Section])
            For Each k As String In section.Keys
                If Left(k.Trim, 7).ToUpper = "SUBMENU" Then
                    Dim tmp As New LibraryEntry
                    tmp.SubmenuKey = section.StringValueNoNull(k, "")
                    tmp.Text = Language.GetLanguageString(tmp.SubmenuKey)
                    tmp.Variables = Nothing

                    _items.Add(tmp)
                End If
            Next
        End Sub
        ''' <summary>
        ''' Builds a grouping list: it runs a SELECT made from the section's settings and turns each
        ''' row into an entry leading to the SubMenuQueryGo section, with the row's columns carried
        ''' as variables. Nothing is added when SubMenuQuerySelect is missing, blank, or still holds
        ''' a brace after substitution.
        ''' </summary>
        Private Sub LoadSubMenuQuery(ByVal section As [Section])
            Dim strSubMenuQuerySelect As String = section.StringValue("SubMenuQuerySelect")

            If strSubMenuQuerySelect IsNot Nothing Then
                Dim subMenuQuerySelect As String = strSubMenuQuerySelect
                Dim subMenuQueryWhere As New List(Of String)
                Dim subMenuQueryOrder As New List(Of String)
                Dim subMenuThumbWhere As New List(Of String)
                Dim subMenuQueryGo As String = "" 'submenu key to go when selecting entry
                Dim subMenuTextDefault As String = ""
                Dim subMenuTextColumn As String = ""
                Dim staticEntry As LibraryEntry = Nothing

                'load properties
                For Each k As String In section.Keys
                    ' Keys are compared on their first 17 characters. The 17-letter names
                    ' (QueryWhere, QueryOrder, TextColumn, ThumbWhere) therefore accept numbered
                    ' repeats such as SubMenuQueryWhere2, while the shorter names must match
                    ' exactly.
                    Select Case Left(k.Trim, 17).ToUpper
                        Case "SUBMENUSKIPITEM"
                            ' The value has three pipe-separated parts: target section, language
                            ' key, and a text whose placeholders are substituted (unresolved ones
                            ' stripped) and put in place of % in the language string. Any other
                            ' part count is logged and ignored.
                            Dim tmp As String() = section.StringValueNoNull(k, "").Split("|"c)
                            If tmp.Length = 3 Then
                                staticEntry = New LibraryEntry
                                staticEntry.SubmenuKey = tmp(0).Trim
                                staticEntry.Text = Language.GetLanguageString(tmp(1).Trim).Replace("%", ParseVariables(tmp(2), True).Trim)
                                ' The entry keeps the current level's variables unchanged, so its
                                ' target section sees the same substitutions as this one.
                                staticEntry.Variables = New List(Of KeyValuePair(Of String, String))(_variables.Peek)

                            Else
                                ErrorLog.WriteToErrorLog("LoadSubMenuQuery :: SubMenuSkipItem has invalid number of parts (should be 3): " & tmp.Length)
                            End If

                        Case "SUBMENUQUERYWHERE"
                            subMenuQueryWhere.Add(section.StringValueNoNull(k, ""))
                        Case "SUBMENUQUERYORDER"
                            subMenuQueryOrder.Add(section.StringValueNoNull(k, ""))
                        Case "SUBMENUQUERYGO"
                            subMenuQueryGo = section.StringValueNoNull(k, "")
                        Case "SUBMENUTEXTCOLUMN"
                            ' Upper-cased here because result column names are upper-cased before
                            ' they are compared below.
                            subMenuTextColumn = section.StringValueNoNull(k, "").ToUpper
                        Case "SUBMENUTEXTEMPTY"
                            subMenuTextDefault = Language.GetLanguageString(section.StringValueNoNull(k, ""))
                        Case "SUBMENUTHUMBWHERE"
                            subMenuThumbWhere.Add(section.StringValueNoNull(k, ""))
                    End Select
                Next

                'parse variables
                subMenuQuerySelect = ParseVariables(subMenuQuerySelect)
                ' Entries that still contain a brace after substitution are dropped, so a clause
                ' referring to a variable absent at this level is left out rather than sent.
                ParseVariablesList(subMenuQueryWhere)
                ParseVariablesList(subMenuQueryOrder)

                ' The whole query is skipped if the select text still contains a brace, since that
                ' means a placeholder found no variable.
                If subMenuQuerySelect.Trim.Length > 0 AndAlso
                    (Not subMenuQuerySelect.Contains("{") AndAlso Not subMenuQuerySelect.Contains("}")) Then

                    Using com As SqlCeCommand = _db.CreateAdHocCommand
                        com.CommandText = "SELECT " & subMenuQuerySelect
                        ' Rows flagged NotFound are always excluded; each configured where item is
                        ' then appended with AND.
                        com.CommandText &= " WHERE ([NotFound] = 0) "
                        Dim mainWhere As New DalraLinDB.WhereClause
                        For i As Integer = 0 To subMenuQueryWhere.Count - 1
                            ' A where entry takes the form "column -- value" after substitution.
                            ' For example, "Artist -- {Artist}" with Artist=Abc becomes the pair
                            ' Artist and Abc. Entries that do not split into exactly two parts are
                            ' ignored.
                            Dim tmp As String() = ExtendedStringMethods.StringSplitByString(subMenuQueryWhere(i), "--")
                            If tmp.Count = 2 Then
                                mainWhere.AddItem(New DalraLinDB.WhereClause.WhereItem(tmp(0).Trim, tmp(1).Trim))
                            End If
                        Next
                        For j As Integer = 0 To mainWhere.Count - 1
                            ' Conditions are added through the WhereClause's parameters. Order
                            ' entries, by contrast, are appended as raw text, comma-separated
                            ' after ORDER BY.
                            com.CommandText &= " AND " & mainWhere.SQLCEWhereClause(j)
                            com.Parameters.Add(mainWhere.SQLCEParameter(j))
                        Next
                        For i As Integer = 0 To subMenuQueryOrder.Count - 1
                            If i = 0 Then
                                com.CommandText &= " ORDER BY " & subMenuQueryOrder(i)
                            Else
                                com.CommandText &= ", " & subMenuQueryOrder(i)
                            End If
                        Next

                        ' The skip entry is placed first, ahead of the query rows, and only when
                        ' the query actually runs.
                        If staticEntry IsNot Nothing Then _items.Add(staticEntry)

                        Using r As SqlCeDataReader = com.ExecuteReader
                            While r.Read
                                Dim tmp As New LibraryEntry
                                tmp.SubmenuKey = subMenuQueryGo
                                If _variables.Count > 0 Then
                                    ' Each row starts from a copy of the parent variables and then
                                    ' gets every column as a trimmed name/value pair. If a column
                                    ' repeats an inherited name, the inherited value wins, because
                                    ' ParseVariables walks the list in order and the first
                                    ' replacement consumes the placeholder.
                                    tmp.Variables = New List(Of KeyValuePair(Of String, String))(_variables.Peek)
                                Else
                                    tmp.Variables = New List(Of KeyValuePair(Of String, String))
                                End If

                                For i As Integer = 0 To r.FieldCount - 1
                                    Dim tmpC As String = r.GetName(i).Trim
                                    Dim tmpV As String = r.GetValue(i).ToString.Trim
                                    tmp.Variables.Add(New KeyValuePair(Of String, String)(tmpC, tmpV))

                                    ' The text column is compared case-insensitively, and an empty
                                    ' value shows the SubMenuTextEmpty language string. In a row
                                    ' without that column, Text is never assigned.
                                    If tmpC.ToUpper = subMenuTextColumn Then
                                        If tmpV.Length > 0 Then
                                            tmp.Text = tmpV
                                        Else
                                            tmp.Text = subMenuTextDefault
                                        End If
                                    End If
                                Next

                                'now setup the thumbnail search parameters

                                Dim thumbWhere As New DalraLinDB.WhereClause
                                ' The thumbnail condition is rebuilt for every row from the raw
                                ' ThumbWhere strings; they are not passed through ParseVariables
                                ' here.
                                For i As Integer = 0 To subMenuThumbWhere.Count - 1
                                    Dim tmpthumb As String() = ExtendedStringMethods.StringSplitByString(subMenuThumbWhere(i), "--")
                                    If tmpthumb.Count = 2 Then
                                        thumbWhere.AddItem(New DalraLinDB.WhereClause.WhereItem(tmpthumb(0).Trim, tmpthumb(1).Trim))
                                    End If
                                Next

                                tmp.SetThumbnailQueryWhere(thumbWhere)

                                _items.Add(tmp)
                            End While
                        End Using
                    End Using

                End If

            End If
        End Sub
        ''' <summary>
        ''' Fills the list from one library table. All four key names are 14 characters and only the
        ''' first 14 are compared, so numbered variants such as ItemQueryWhere2 are accepted; a
        ''' repeated table or limit key keeps its last value.
        ''' </summary>
        Private Sub LoadItemQuery(ByVal section As [Section])
            Dim subMenuQueryWhere As New List(Of String)
            Dim subMenuQueryOrder As New List(Of String)
            Dim itemQueryTable As String = String.Empty
            Dim itemQueryLimit As Integer = 0

            'load properties
            For Each k As String In section.Keys
                Select Case Left(k.Trim.ToUpper, 14)
                    Case "ITEMQUERYTABLE"
                        itemQueryTable = section.StringValueNoNull(k, "")
                    Case "ITEMQUERYWHERE"
                        subMenuQueryWhere.Add(section.StringValueNoNull(k, ""))
                    Case "ITEMQUERYORDER"
                        subMenuQueryOrder.Add(section.StringValueNoNull(k, ""))
                    Case "ITEMQUERYLIMIT"
                        itemQueryLimit = section.IntegerValueNoNull(k, 0)
                End Select
            Next

            ' Example: "[FileLibrary] " becomes FILELIBRARY, so brackets, spacing and case in the
            ' INI make no difference.
            itemQueryTable = itemQueryTable.Replace("[", "").Replace("]", "").Trim.ToUpper

            'parse variables
            ParseVariablesList(subMenuQueryWhere)
            ParseVariablesList(subMenuQueryOrder)
            Dim where As New DalraLinDB.WhereClause
            For Each t As String In subMenuQueryWhere
                Dim tmp As String() = ExtendedStringMethods.StringSplitByString(t, "--")
                If tmp.Count = 2 Then
                    where.AddItem(New DalraLinDB.WhereClause.WhereItem(tmp(0).Trim, tmp(1).Trim))
                End If
            Next
            Dim order As String = ""
            For i As Integer = 0 To subMenuQueryOrder.Count - 1
                If i > 0 Then order &= ", "
                order &= subMenuQueryOrder(i)
            Next

            ' The query settings are recorded before the query runs, even when the table name
            ' turns out to be missing or unknown.
            _lastQueryTable = itemQueryTable
            _lastQueryWhere = where
            _lastQueryOrder = order
            _lastIsQuery = True


            If itemQueryTable = "FILELIBRARY" Then
                ' Each audio file row is turned into a playlist entry, so every entry in this list
                ' has AVPLRef set and no variables.
                Dim tmp As List(Of DalraLinDB.AudioFileTable) = _db(where, order, False, False, itemQueryLimit)

                If tmp IsNot Nothing Then
                    For Each i As DalraLinDB.AudioFileTable In tmp
                        Dim tmpListEntry As New LibraryEntry
                        Dim avpl As New AVPLPlaylistEntry
                        DalraLinDB.FillPlayListEntryFromFileTable(i, avpl)
                        tmpListEntry.Variables = Nothing
                        tmpListEntry.AVPLRef = avpl
                        _items.Add(tmpListEntry)
                    Next
                End If
            ElseIf itemQueryTable = "PLAYLISTLIBRARY" Then
                ' Playlist rows become entries that show the title, with the file path used both
                ' as subtext and as PlaylistPath.
                Dim tmp As List(Of DalraLinDB.PlaylistFileTable) = _db.GetPlaylistFileDBData(where, order, False, itemQueryLimit)
                If tmp IsNot Nothing Then
                    For Each itm As DalraLinDB.PlaylistFileTable In tmp
                        Dim tmpListEntry As New LibraryEntry
                        tmpListEntry.Text = itm.Title
                        tmpListEntry.Subtext = itm.FilePath
                        tmpListEntry.PlaylistPath = itm.FilePath
                        _items.Add(tmpListEntry)
                    Next
                End If
            ElseIf itemQueryTable.Length <= 0 Then
                ErrorLog.WriteToErrorLog("LoadItemQuery :: ItemQueryTable not specified")
            Else
                ErrorLog.WriteToErrorLog("LoadItemQuery :: Unknown table name: " & itemQueryTable)
            End If

        End Sub
        ''' <summary>
        ''' Loads the playlist file named by ItemPlaylist and fills each entry from the database by
        ''' its file path before listing it.
        ''' </summary>
        Private Sub LoadItemPlaylist(ByVal section As [Section])
            Dim tmpPath As String = section.StringValue("ItemPlaylist")
            If tmpPath IsNot Nothing Then
                Dim pl As New AVPLPlaylist
                Try
                    pl.LoadFromFile(tmpPath, False)
                    ' Recorded only once LoadFromFile succeeds. If the loop later throws, the
                    ' entries added so far stay in the list and the failure is logged.
                    _lastFilePath = tmpPath
                    _lastIsQuery = False

                    For Each itm As AVPLPlaylistEntry In pl
                        DalraLinDB.FillPlayListEntryFromDB(itm.FilePath, _db, itm)

                        Dim tmpListEntry As New LibraryEntry
                        tmpListEntry.AVPLRef = itm
                        tmpListEntry.Variables = Nothing
                        _items.Add(tmpListEntry)
                    Next
                Catch ex As Exception
                    ErrorLog.WriteToErrorLog("Failed to load playlist """ & tmpPath & """ :: " & ex.ToString)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Substitutes variables in place and removes any entry still holding a brace. Example:
        ''' with only Artist=Abc known, ["Artist -- {Artist}", "Album -- {Album}"] becomes ["Artist
        ''' -- Abc"].
        ''' </summary>
        Private Sub ParseVariablesList(ByRef strs As List(Of String))
            Dim remove As New List(Of String)
            For i As Integer = 0 To strs.Count - 1
                strs(i) = ParseVariables(strs(i))
                If strs(i).Contains("{") OrElse strs(i).Contains("}") Then
                    remove.Add(strs(i))
                End If
            Next
            For Each s As String In remove
                strs.Remove(s)
            Next
        End Sub
        ''' <summary>
        ''' Replaces each {Key} from the current level's variables, ignoring case, in list order.
        ''' With removeNotFoundVariables, text between remaining braces is stripped afterwards.
        ''' Callers that pass False rely on the leftover brace to detect and drop unresolved text.
        ''' </summary>
        Private Function ParseVariables(ByVal str As String, _
            Optional ByVal removeNotFoundVariables As Boolean = False) As String

            Dim ret As String = str
            If _variables.Count > 0 Then
                For Each v As KeyValuePair(Of String, String) In _variables.Peek
                    ret = ExtendedStringMethods.StringCaseInsensitiveReplace(ret, "{" & v.Key & "}", v.Value)
                Next
            End If

            If removeNotFoundVariables Then ret = ExtendedStringMethods.StringRemoveBetween(ret, "{", "}")

            Return ret
        End Function

#Region "Plugin functions"

        ''' <summary>
        ''' Loads the named assembly from the Library folder under the application path and
        ''' instantiates the first type found that implements iLibraryPlugin. It then wires its
        ''' events, gives it language strings and skin colours, and calls NextMenu(""), which now
        ''' routes to the plugin for its root menu.
        ''' </summary>
        Private Function LoadPlugin(ByVal moduleName As String) As Boolean
            Dim success As Boolean = True, plugAssembly As System.Reflection.Assembly
            Dim found As Boolean = False
            Try
                plugAssembly = System.Reflection.Assembly.LoadFrom(Settings.ApplicationPath & "\Library\" & moduleName)
                If plugAssembly IsNot Nothing Then
                    For Each t As Type In plugAssembly.GetTypes
                        For Each i As Type In t.GetInterfaces
                            If i Is GetType(Plugin.iLibraryPlugin) Then
                                _curPlugin = CType(Activator.CreateInstance(t), Plugin.iLibraryPlugin)
                                AddHandler _curPlugin.NextMenuAsyncCompleted, AddressOf CurPlugin_NextMenuAsyncCompleted
                                AddHandler _curPlugin.GetApplicationSetting, AddressOf CurPlugin_GetApplicationSetting
                                _curPlugin.SetLanguageStrings(Language.GetLanguageReader)
                                Dim cols As New Plugin.Colors
                                cols.BackgroundColor = Skin.FormBackgroundColor
                                cols.BackgroundTextboxColor = Skin.FormBackgroundColorTextBox
                                cols.ForegroundColor = Skin.FormForegroundColor
                                cols.ForegroundInactiveColor = Skin.FormForegroundInactiveColor
                                _curPlugin.SetColors(cols)
                                NextMenu("")
                                found = True
                                Exit For
                            End If
                        Next

                        ' Returns True whenever no exception occurs, including when no type
                        ' matched and when the plugin answers its root menu asynchronously.
                        If found Then Exit For
                    Next
                End If
            Catch ex As Exception
                ' Any failure, including one thrown by the plugin's constructor or its first
                ' NextMenu, is shown to the user, logged, and leaves no plugin active, while the
                ' PLUGIN level stays on the stacks.
                Dim errStr As String = Language.GetLanguageString("UnableToLoadPlug").Replace("%", moduleName)
                MessageBox.Show(errStr & vbNewLine & vbNewLine & ex.Message)
                ErrorLog.WriteToErrorLog("Unable to load plugin " & moduleName & " :: " & ex.ToString)

                Try
                    RemoveHandler _curPlugin.NextMenuAsyncCompleted, AddressOf CurPlugin_NextMenuAsyncCompleted
                Catch

                End Try
                Try
                    RemoveHandler _curPlugin.GetApplicationSetting, AddressOf CurPlugin_GetApplicationSetting
                Catch

                End Try
                _curPlugin = Nothing
                success = False
            End Try
            Return success
        End Function

        ''' <summary>
        ''' Forwards only while a request is still awaited, so a completion arriving after
        ''' PreviousMenu cancelled it is ignored.
        ''' </summary>
        Private Sub CurPlugin_NextMenuAsyncCompleted()
            Try
                If _waitingForAsyncPluginMenu Then
                    RaiseEvent CallAsyncPluginAssignItemsOnMainThread()
                    _waitingForAsyncPluginMenu = False
                End If

            Catch ex As Exception
                ErrorLog.WriteToErrorLog("LIBRARY PLUGIN :: CurPlugin_NextMenuAsyncCompleted :: " & ex.ToString)
                MessageBox.Show(Language.GetLanguageString("LibraryPluginItemAssignmentError"), "DalraLin", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End Try
        End Sub
        ''' <summary>
        ''' Answers a plugin's request for an application setting from Settings; a missing setting
        ''' yields an empty value and keyFound False.
        ''' </summary>
        Private Sub CurPlugin_GetApplicationSetting(ByVal section As String, ByVal key As String, ByRef value As String, ByRef keyFound As Boolean)
            Dim tmp As String = Settings.GetSetting(section, key)
            If tmp IsNot Nothing Then
                value = tmp
                keyFound = True
            Else
                value = ""
                keyFound = False
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the list from the plugin's Items. Entries without AVPLRef become navigable
        ''' entries whose Key becomes SubmenuKey; the others carry their playlist entry. Returns
        ''' False when the plugin has no item list, and re-enables the list whenever a plugin is
        ''' active.
        ''' </summary>
        Public Function AssignPluginItems() As Boolean
            Dim success As Boolean
            Try
                success = True
                If _curPlugin IsNot Nothing Then
                    If _curPlugin.Items IsNot Nothing Then
                        ClearItems()

                        For Each pi As Plugin.iLibraryItem In _curPlugin.Items
                            Dim le As New LibraryEntry
                            If pi.AVPLRef Is Nothing Then
                                'pretty playlist entry
                                le.Text = pi.Text
                                le.Subtext = pi.Subtext
                                le.Thumbnail = pi.Icon
                                le.SubmenuKey = pi.Key
                            Else
                                'avpl playlist entry
                                le.AVPLRef = pi.AVPLRef
                            End If
                            _items.Add(le)
                        Next
                    Else
                        success = False
                    End If
                    RaiseEvent SetListEnabled(True)
                End If
            Catch ex As Exception
                ErrorLog.WriteToErrorLog("LIBRARY PLUGIN :: AssignPluginItems :: " & ex.ToString)
                MessageBox.Show(Language.GetLanguageString("LibraryPluginItemAssignmentError"), "DalraLin", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End Try
            Return success
        End Function

#End Region

        ''' <summary>
        ''' Only version 1 is accepted; a missing Meta section or Version key reads as -1.
        ''' </summary>
        Public ReadOnly Property IsLibraryVersionValid() As Boolean
            Get
                If LibraryVersion = 1 Then
                    Return True
                End If
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Always the opposite of IsLibraryVersionValid.
        ''' </summary>
        Public ReadOnly Property SuggestLibraryUpgrade() As Boolean
            Get
                If LibraryVersion <> 1 Then
                    Return True
                End If
                Return False
            End Get
        End Property
        Public ReadOnly Property LibraryVersion() As Integer
            Get
                If _libIni IsNot Nothing Then
                    Return _libIni.SectionNoNull("Meta").IntegerValueNoNull("Version", -1)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Creates the Meta section when absent, sets Version to 1 and writes the file back to the
        ''' library INI path.
        ''' </summary>
        Public Sub ResetLibraryVersion()
            If _libIni IsNot Nothing Then
                Dim sectionMeta As [Section] = _libIni.Section("Meta")
                If sectionMeta Is Nothing Then
                    _libIni.AddSection("Meta")
                    sectionMeta = _libIni.Section("Meta")
                End If
                sectionMeta.IntegerValue("Version") = 1
                _libIni.Save(Settings.INILibraryPath, True)
            End If
        End Sub
        ''' <summary>
        ''' Overwrites the library INI on disk with the copy at INILibraryOriginalPath; the
        ''' already-loaded _libIni is not reread here.
        ''' </summary>
        Public Sub ResetLibraryINIFile()
            IO.File.Copy(Settings.INILibraryOriginalPath, Settings.INILibraryPath, True)
        End Sub
    End Class
End Namespace
