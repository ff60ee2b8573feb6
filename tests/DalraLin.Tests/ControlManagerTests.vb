Imports System.Reflection
Imports System.Drawing
Imports System.Windows.Forms
Imports NorveTec.DalraLin
Imports NorveTec.DalraLin.ControlManager

''' <summary>The control manager (004): Controls.ini, pressing and dragging drawn buttons, the editor.</summary>
Public Class ControlManagerTests

    ''' <summary>Opens the container's mouse handlers to the tests.</summary>
    Private Class PressableContainer
        Inherits ControlContainer
        ''' <summary>
        ''' Calls the container's protected mouse handlers directly, so no window or message loop is
        ''' needed. Each event is a single left click at (x, y) with no wheel delta, and any kind
        ''' other than "down" or "move" is treated as a release.
        ''' </summary>
        Public Sub Mouse(ByVal kind As String, ByVal x As Integer, ByVal y As Integer)
            Dim e As New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
            Select Case kind
                Case "down" : OnMouseDown(e)
                Case "move" : OnMouseMove(e)
                Case Else : OnMouseUp(e)
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' Path to the shipped Controls.ini, four folders above the application path. Each constructor
    ''' copies it into place, and the round-trip test compares the saved file against it.
    ''' </summary>
    Private ReadOnly _shipped As String = Path.GetFullPath(Path.Combine(Settings.ApplicationPath, "..", "..", "..", "..", "006_NorveTecDalraLin", "INI", "Original", "Controls.ini"))

    ''' <summary>Each test starts from the shipped Controls.ini where the program reads it.</summary>
    Public Sub New()
        ' The constructor runs before each test, so this setup is repeated for every test.
        ErrorLog.LogPath = Path.Combine(Path.GetTempPath(), "dalralin-controls-tests.log")
        ' File.Copy fails if the target folder is missing. CreateDirectory does nothing when the
        ' folder already exists.
        Directory.CreateDirectory(Path.GetDirectoryName(Settings.INIControlsPath))
        ' Overwrite is on, so a Controls.ini saved by an earlier test, such as the one with the
        ' editor's added row, is replaced.
        System.IO.File.Copy(_shipped, Settings.INIControlsPath, True)
    End Sub

    ''' <summary>
    ''' Draws the container once onto a throwaway 240×160 bitmap before returning it. The press and
    ''' drag tests then read button rectangles from it. The caller disposes the container.
    ''' </summary>
    Private Shared Function DrawnContainer() As PressableContainer
        Dim c As New PressableContainer With {.Size = New Size(240, 160)}
        Using bmp As New Bitmap(240, 160)
            c.DrawToBitmap(bmp, New Rectangle(0, 0, 240, 160))
        End Using
        Return c
    End Function

    ''' <summary>
    ''' Uses integer division: for Rectangle(10, 20, 31, 11) the result is (10 + 15, 20 + 5) = (25,
    ''' 25).
    ''' </summary>
    Private Shared Function Centre(ByVal r As Rectangle) As Point
        Return New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
    End Function

    <Fact>
    Public Sub ControlsIniIsReadAndWrittenBackUnchanged()
        Dim config As New Configuration
        config.LoadControlsFromINI()
        Assert.Equal(3, config.Surfaces.Count)
        Assert.Equal(CInt(ControlFunctions.Functions.ExecuteMultiFunction), config.Surfaces(0).CurrentScene.Rows(0).Buttons(1).FunctionIndex)
        Assert.Equal(30, config.Surfaces(1).CurrentScene.Rows(0).Buttons(0).FunctionParameter)
        ' Saving must reproduce the shipped file exactly, with the same text, order and
        ' formatting, so reading and writing lose nothing.
        config.SaveControlsToINI()
        Assert.Equal(System.IO.File.ReadAllText(_shipped), System.IO.File.ReadAllText(Settings.INIControlsPath))
    End Sub

    <Fact>
    Public Sub HiddenButtonsShowTwoFloatingMessagesAndAreHiddenAgain()
        ' Hidden at first, shown by two messages, then hidden again by a single
        ' HideFloatingMessage call.
        Dim c As New ControlContainer With {.Visible = False}
        c.ShowFloatingMessage(-1, "Library")
        c.ShowFloatingMessage(-1, "Editor")
        Assert.True(c.Visible)
        c.HideFloatingMessage()
        Assert.False(c.Visible)
    End Sub

    <Fact>
    Public Sub PressOnActiveButtonRaisesButtonDownAndInactiveNone()
        Dim c As PressableContainer = DrawnContainer()
        Dim downs As New List(Of Integer)
        AddHandler c.ButtonDown, Sub(func As Integer, param As Integer) downs.Add(func)
        ' Stopped with a file loaded: previous is active, the track slider is not.
        c.PlayStateCallback(True, True, False, False, False, False, 3)
        Dim row0 As ControlRow = c.Surfaces(0).CurrentScene.Rows(0), slider As ControlButton = c.Surfaces(0).CurrentScene.Rows(1).Buttons(0)
        Dim p As Point = Centre(slider.HitRectangle)
        ' The slider is inactive in this play state, so a full press and release on it must raise
        ' no ButtonDown.
        c.Mouse("down", p.X, p.Y) : c.Mouse("up", p.X, p.Y)
        Assert.Empty(downs)
        p = Centre(row0.Buttons(0).ButtonRectangle)
        ' The handler records only the function index, so the list should hold exactly one
        ' Previous.
        c.Mouse("down", p.X, p.Y) : c.Mouse("up", p.X, p.Y)
        Assert.Equal(New Integer() {CInt(ControlFunctions.Functions.Previous)}, downs.ToArray)
        c.Dispose()
    End Sub

    <Fact>
    Public Sub SliderDragGivesPositionWithinItsRange()
        ' These are Shared values, so this test sets them and resets them at the end. A maximum of
        ' 200 defines the slider's range.
        ControlButton.TrackSliderMax = 200 : ControlButton.TrackSliderPosition = 0
        Dim c As PressableContainer = DrawnContainer()
        Dim drags As New List(Of Integer)
        ' Records the slider position at each ButtonDrag event, not the event's arguments.
        AddHandler c.ButtonDrag, Sub(func As Integer, param As Integer) drags.Add(ControlButton.TrackSliderPosition)
        ' Differs from the press test's call only in its fourth argument, and the drag below
        ' expects ButtonDrag events.
        c.PlayStateCallback(True, True, False, True, False, False, 3)
        Dim slider As ControlButton = c.Surfaces(0).CurrentScene.Rows(1).Buttons(0)
        Dim p As Point = Centre(slider.HitRectangle)
        c.Mouse("down", p.X, p.Y)
        ' Dragging to x = -50 and then x = 500 should clamp the position to 0 and 200. Returning
        ' to the slider's centre should give about half of 200, and the 90–110 range allows for
        ' rounding.
        c.Mouse("move", -50, p.Y)
        c.Mouse("move", 500, p.Y)
        c.Mouse("move", Centre(slider.ButtonRectangle).X, p.Y)
        c.Mouse("up", Centre(slider.ButtonRectangle).X, p.Y)
        Assert.Equal(New Integer() {0, 200}, drags.Take(2).ToArray)
        Assert.InRange(drags(2), 90, 110)
        Assert.InRange(ControlButton.TrackSliderPosition, 90, 110)
        ControlButton.TrackSliderMax = 0 : ControlButton.TrackSliderPosition = 0
        c.Dispose()
    End Sub

    <Fact>
    Public Sub EditorAddedRowIsSavedAndReadBack()
        Dim config As New Configuration
        config.LoadControlsFromINI()
        Dim editor As New ControlEditor
        editor.Surfaces = config.Surfaces
        ' The surface's only scene can't be removed.
        Assert.False(editor.Controls.Find("WP7ButtonRemoveScene", True)(0).Enabled)
        ' Add row, pick two buttons, OK to add it, then OK to save.
        Dim addRow As Control = editor.Controls.Find("WP7ButtonAddRow", True)(0)
        ' OnMouseUp is protected, so it is called through reflection. Invoke still reaches the
        ' button's own override.
        GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(addRow, {New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0)})
        CType(editor.Controls.Find("ComboBoxButtons", True)(0), ComboBox).SelectedIndex = 1
        editor.Menu.MenuItems(0).PerformClick()
        editor.Menu.MenuItems(0).PerformClick()
        Assert.Equal(DialogResult.OK, editor.DialogResult)
        ' A fresh Configuration read from the file shows that the editor's OK actually saved: a
        ' third row with two buttons set to function 0, while row 1 keeps its SeekSet.
        Dim again As New Configuration
        again.LoadControlsFromINI()
        Dim rows As List(Of ControlRow) = again.Surfaces(0).CurrentScene.Rows
        Assert.Equal(3, rows.Count)
        Assert.Equal(New Integer() {0, 0}, rows(2).Buttons.Select(Function(b) b.FunctionIndex).ToArray)
        Assert.Equal(CInt(ControlFunctions.Functions.SeekSet), rows(1).Buttons(0).FunctionIndex)
        editor.Dispose()
    End Sub

End Class
