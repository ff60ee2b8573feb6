' Loads and saves the layout of three control surfaces, each holding scenes made of rows of
' buttons, from and to the INI file at Settings.INIControlsPath. LoadControlsFromINI empties the
' list and creates the three surfaces. It then reads a MAIN section holding a scene count per
' surface, and one section per scene named like C1S0. A scene section's keys give its row count,
' each row's button count and each button's "index" or "index:parameter" string.
' SaveSurfacesCollectionToINI writes the same layout from any three-surface list, taking each
' button's string from ControlButton.FunctionString, so a saved file reads back into the same
' structure.
Option Strict On
Option Explicit On

Imports NorveTec.Ini


Public Class Configuration
    Private _surfaces As New List(Of ControlSurface)
    ''' <summary>
    ''' Next index handed out by CreateSurface. Clear does not reset it, so a second load numbers
    ''' the surfaces 3, 4 and 5 instead of 0, 1 and 2.
    ''' </summary>
    Private _nextSceneColIndex As Integer = 0

    ''' <summary>
    ''' Kept and returned unchanged by ActualScaleFactor. It stays 0 until a caller sets it, and
    ''' nothing else in this class reads it.
    ''' </summary>
    Private _dpiFactor As Single = 0

    Public Property ActualScaleFactor() As Single
        Get
            Return _dpiFactor
        End Get
        Set
            _dpiFactor = Value
        End Set
    End Property

    Public ReadOnly Property Surfaces() As List(Of ControlSurface)
        Get
            Return _surfaces
        End Get
    End Property

    ''' <summary>
    ''' Appends a new surface with the next index and returns that index. LoadControlsFromINI
    ''' ignores the return value and relies on the surfaces landing at positions 0, 1 and 2 of the
    ''' emptied list.
    ''' </summary>
    Private Function CreateSurface() As Integer
        Dim tColumn As New ControlSurface
        tColumn.Index = _nextSceneColIndex
        _nextSceneColIndex += 1
        _surfaces.Add(tColumn)
        Return tColumn.Index
    End Function

    Private Sub Clear()
        For Each tSurface As ControlSurface In _surfaces
            tSurface.Clear()
        Next
        _surfaces.Clear()
    End Sub

    Public Sub LoadControlsFromINI()
        ' Nothing below is rolled back, so any exception leaves the surfaces, scenes and rows
        ' built so far in the list.
        Clear()

        CreateSurface()
        CreateSurface()
        CreateSurface()

        Dim INI As New File()
        INI.LoadFile(Settings.INIControlsPath)

        Dim tMain As Section
        tMain = INI.Section("MAIN")
        If Not tMain Is Nothing Then
            ' A missing count key reads as 0, which gives a surface with no scenes. Each value is
            ' turned to text and parsed back to Integer.
            Dim tSurfaceCount(2) As Integer
            tSurfaceCount(0) = Integer.Parse(CStr(tMain.IntegerValueNoNull("C0L", 0)))
            tSurfaceCount(1) = Integer.Parse(CStr(tMain.IntegerValueNoNull("C1L", 0)))
            tSurfaceCount(2) = Integer.Parse(CStr(tMain.IntegerValueNoNull("C2L", 0)))

            For tSurfaceCol As Integer = 0 To 2
                For tSceneCol As Integer = 0 To tSurfaceCount(tSurfaceCol) - 1
                    ' The scene is added before its section is looked up, so a missing section
                    ' throws after the empty scene is already in the list.
                    _surfaces(tSurfaceCol).Scenes.Add(New ControlScene)

                    Dim tSection As Section
                    ' Section names join the surface and scene positions, e.g. surface 1, scene 0
                    ' reads section C1S0.
                    tSection = INI.Section("C" & CStr(tSurfaceCol) & "S" & CStr(tSceneCol))

                    If Not tSection Is Nothing Then
                        Dim tRowCount As Integer
                        Dim tButtonCount As Integer
                        tRowCount = Integer.Parse(CStr(tSection.IntegerValueNoNull("SL", 0)))
                        For tRowPos As Integer = 0 To tRowCount - 1
                            _surfaces(tSurfaceCol).Scenes(tSceneCol).Rows.Add(New ControlRow)

                            ' Row keys follow the same pattern: R2L holds the button count of row
                            ' 2, and R2B0 holds its first button.
                            tButtonCount = Integer.Parse(CStr(tSection.IntegerValueNoNull("R" & CStr(tRowPos) & "L", 0)))
                            For tColPos As Integer = 0 To tButtonCount - 1
                                Dim tKeyStr As String
                                tKeyStr = tSection.StringValue("R" & CStr(tRowPos) & "B" & CStr(tColPos))
                                If Not tKeyStr Is Nothing Then
                                    Dim tKeyArr() As String

                                    Dim tFunctionIndex As Integer = 0
                                    Dim tFunctionParameter As Integer = 0
                                    ' A value "12:5" splits into function 12 with parameter 5, and
                                    ' "12" into function 12 with parameter 0. Three or more parts
                                    ' throw, and a non-numeric part makes Integer.Parse throw.
                                    tKeyArr = tKeyStr.Split(CChar(":"))
                                    If tKeyArr.Length = 1 Then
                                        tFunctionIndex = Integer.Parse(tKeyArr(0))
                                    ElseIf (tKeyArr.Length = 2) Then
                                        tFunctionIndex = Integer.Parse(tKeyArr(0))
                                        tFunctionParameter = Integer.Parse(tKeyArr(1))
                                    Else
                                        Throw New Exception("CONTROL " & _
                                            "R" & CStr(tRowPos) & "B" & CStr(tColPos) & _
                                            " is invalid format.")
                                    End If

                                    ' A function index of 0 or below becomes an empty button, and
                                    ' its parameter is dropped.
                                    If tFunctionIndex > 0 Then
                                        _surfaces(tSurfaceCol).Scenes(tSceneCol).Rows(tRowPos).Buttons.Add(New ControlButton(tFunctionIndex, tFunctionParameter))
                                    Else
                                        _surfaces(tSurfaceCol).Scenes(tSceneCol).Rows(tRowPos).Buttons.Add(New ControlButton(0, 0))
                                    End If
                                Else
                                    Throw New Exception("CONTROL NOT FOUND : " & _
                                        "R" & CStr(tRowPos) & "B" & CStr(tColPos))
                                End If
                            Next
                        Next
                    Else
                        Throw New Exception("SURFACE SECTION NOT FOUND : " & _
                            "C" & CStr(tSurfaceCol) & "S" & CStr(tSceneCol))
                    End If

                Next
                ' Each surface starts on its first scene; this is set even when the surface has no
                ' scenes.
                _surfaces(tSurfaceCol).CurrentSceneIndex = 0
            Next
        Else
            Throw New Exception("MAIN SECTION NOT FOUND")
        End If
    End Sub

    Public Sub SaveControlsToINI()
        Configuration.SaveSurfacesCollectionToINI(_surfaces, Settings.INIControlsPath)
    End Sub

    ''' <summary>
    ''' Saves a List(ControlSurface) to a file.
    ''' </summary>
    ''' <param name="surfaces">List(ControlSurface) to write to file.</param>
    ''' <param name="iniFile">File the list is written to.</param>
    Public Shared Sub SaveSurfacesCollectionToINI(ByVal surfaces As List(Of ControlSurface), ByVal iniFile As String)

        Dim newFile As New File

        ' The MAIN keys cover exactly three surfaces, so any other count is refused before
        ' anything is written.
        If surfaces.Count <> 3 Then
            Throw New InvalidSurfaceCountException()
        End If

        newFile.AddSection("Main")

        With newFile.Section("Main")
            .IntegerValue("C0L") = surfaces(0).Scenes.Count
            .IntegerValue("C1L") = surfaces(1).Scenes.Count
            .IntegerValue("C2L") = surfaces(2).Scenes.Count
        End With

        ' Writes one section per scene, with the same names and keys that LoadControlsFromINI
        ' reads back.
        For tColPos As Integer = 0 To surfaces.Count - 1
            For tScenePos As Integer = 0 To surfaces(tColPos).Scenes.Count - 1
                newFile.AddSection("C" & tColPos.ToString & "S" & tScenePos.ToString)
                With newFile.Section("C" & tColPos.ToString & "S" & tScenePos.ToString)

                    .IntegerValue("SL") = surfaces(tColPos).Scenes(tScenePos).Rows.Count
                    For tRowPos As Integer = 0 To surfaces(tColPos).Scenes(tScenePos).Rows.Count - 1
                        .IntegerValue("R" & tRowPos.ToString & "L") = surfaces(tColPos).Scenes(tScenePos).Rows(tRowPos).Buttons.Count

                        For tBtnPos As Integer = 0 To surfaces(tColPos).Scenes(tScenePos).Rows(tRowPos).Buttons.Count - 1
                            ' The value is "index" or "index:parameter", as FunctionString builds
                            ' it, which the loader splits on the colon.
                            .StringValue("R" & tRowPos.ToString & "B" & tBtnPos.ToString) = _
                                surfaces(tColPos).Scenes(tScenePos).Rows(tRowPos).Buttons(tBtnPos).FunctionString
                        Next
                    Next
                End With
            Next
        Next

        newFile.Save(iniFile, True)
    End Sub


    Public Class InvalidSurfaceCountException
        Inherits Exception

    End Class

End Class
