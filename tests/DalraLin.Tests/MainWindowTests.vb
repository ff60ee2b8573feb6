Imports System.Reflection
Imports System.Windows.Forms
Imports NorveTec.DalraLin

''' <summary>
''' The program's own start (Main.ch): the main window with its engine, its tabs and menus, and
''' the way out through the Exit item.
''' </summary>
Public Class MainWindowTests

    ''' <summary>Every text of a menu and its submenus.</summary>
    Private Shared Iterator Function Texts(ByVal items As Menu.MenuItemCollection) As IEnumerable(Of String)
        For Each mi As MenuItem In items
            Yield mi.Text
            For Each t As String In Texts(mi.MenuItems)
                Yield t
            Next
        Next
    End Function

    <Fact>
    Public Sub StartsToTheMainWindowSwitchesTabsByTheStripAndExits()
        Dim mainModule As Type = GetType(DalraLinMain).Assembly.GetType("NorveTec.DalraLin.Main")
        System.IO.File.Delete(Settings.ErrorLogPath)
        Dim shown As New List(Of String)
        Dim failure As Exception = Nothing
        Dim tmr As New Timer With {.Interval = 200}
        Dim stripItems As List(Of BottomStripButton) = Nothing
        AddHandler tmr.Tick,
            Sub()
                Dim f As DalraLinMain = CType(mainModule.GetProperty("MainFormReference").GetValue(Nothing, Nothing), DalraLinMain)
                If f Is Nothing OrElse Not f.Visible OrElse Not CBool(Member(f, "_isFinishedLoading")) Then Return
                Try
                    ' One tab a tick, so the list shows once the tab's floating name has gone.
                    Dim list As MobilePrettyGui.PrettyList = CType(Member(f, "PrettyListMiddle"), MobilePrettyGui.PrettyList)
                    If stripItems Is Nothing Then
                        stripItems = CType(Member(f, "_buttonStripItems"), IEnumerable).Cast(Of BottomStripButton).ToList
                        tmr.Interval = 1500
                    Else
                        shown.Add(stripItems(shown.Count).Name & ":" & list.Visible)
                    End If
                    If shown.Count < stripItems.Count Then
                        Dim b As BottomStripButton = stripItems(shown.Count)
                        b.OnItemSelected()
                        Assert.Equal(b.ViewIndexIndex, CInt(Member(f, "_currentIndex")))
                        Dim menuTexts As String() = Texts(CType(Member(f, "MenuItemRight"), MenuItem).MenuItems).ToArray
                        Assert.NotEmpty(menuTexts)
                        Assert.DoesNotContain(menuTexts, Function(t) t.StartsWith("<Missing"))
                        Return
                    End If
                    Assert.Same(CType(Member(f, "_smb"), SettingsMenuBuilder).Items, list.Items)
                Catch ex As Exception
                    failure = ex
                End Try
                tmr.Stop()
                CType(Member(f, "_menuItemExit"), MenuItem).PerformClick()
            End Sub
        tmr.Start()

        mainModule.GetMethod("ch").Invoke(Nothing, Nothing)
        ' Main ends with Application.Exit, whose quit message the program's process never reads; read
        ' here, it can't end the next test's dialog the moment it opens.
        Application.DoEvents()

        If failure IsNot Nothing Then Throw failure
        Assert.Equal(New String() {"Music:False", "Podcasts:False", "Radio:False", "Library:True", "Editor:True", "Settings:True"}, shown.ToArray)
        Dim log As String = System.IO.File.ReadAllText(Settings.ErrorLogPath)
        Assert.Contains("Application+Start", log)
        log = log.Substring(log.LastIndexOf("Application+Start"))
        Assert.Contains("Application+End", log)
        Assert.DoesNotContain("CRASH", log)
    End Sub
End Class
