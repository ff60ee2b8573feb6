' Maps device events (key presses, phone-call transitions, application start and exit) onto script
' read from an INI file whose section names are the event names, such as "Key_26" or
' "OnPhoneInUseStart". ProcessEvent runs every ACTION key of that section and dispatches on the
' first character: "?" for a conditional, "!" for a flag assignment, "#" for a list of control
' functions. Twenty-six integer flags A–Z keep state between events and are zeroed on every
' reload. The host answers queries and performs the functions by handling the ByRef events.
Imports System.IO
Imports System.Text.RegularExpressions
Imports NorveTec.Ini

Public Class EventManager

    Public Enum ComparisonItemTypes
        None = 0
        File
        Stream
    End Enum

    Public Enum ComparisonPlayStates
        Stopped = 0
        Playing
        Paused
    End Enum

    Public Enum ButtonActions
        Down = 0
        Up
        Press
    End Enum

    ''' <summary>
    ''' Query events: a handler writes its answer into the ByRef argument. With no handler the
    ''' caller's default stays: False, Stopped or None.
    ''' </summary>
    Public Event GetInList(ByRef inList As Boolean)
    Public Event GetCurrentPlayState(ByRef curState As ComparisonPlayStates)
    Public Event GetCurrentItemType(ByRef curType As ComparisonItemTypes)
    ''' <summary>
    ''' Asks the host to run function func with arg. A handler sets handled to True, which makes
    ''' ProcessEvent_Action stop before the remaining functions of its list.
    ''' </summary>
    Public Event ExecuteControlFunction(ByVal func As Integer, ByVal arg As Integer, ByVal pressType As ButtonActions, ByRef handled As Boolean)

#Region "Phone Status Checking"
    ''' <summary>
    ''' Last observed in-use value, so the start and end events fire only on a change and not on
    ''' every status notification.
    ''' </summary>
    Private _lastPhoneInUse As Boolean = False

    ''' <summary>
    ''' Each watcher raises Changed for its own phone property. All three feed AnyCall_Changed,
    ''' which re-reads the combined state.
    ''' </summary>
    Private WithEvents _incomingCall As Microsoft.WindowsMobile.Status.SystemState = New Microsoft.WindowsMobile.Status.SystemState(Microsoft.WindowsMobile.Status.SystemProperty.PhoneIncomingCall, True)
    Private WithEvents _activeCall As Microsoft.WindowsMobile.Status.SystemState = New Microsoft.WindowsMobile.Status.SystemState(Microsoft.WindowsMobile.Status.SystemProperty.PhoneCall, True)
    Private WithEvents _outgoingCall As Microsoft.WindowsMobile.Status.SystemState = New Microsoft.WindowsMobile.Status.SystemState(Microsoft.WindowsMobile.Status.SystemProperty.PhoneOutgoingCall, True)

    Private Sub AnyCall_Changed() Handles _incomingCall.Changed, _activeCall.Changed, _outgoingCall.Changed
        Me.ExecutePhoneInUseEvent()
    End Sub

    ''' <summary>
    ''' True while a call is ringing in, being talked on, or being dialled out.
    ''' </summary>
    Public Function IsPhoneInUse() As Boolean
        If Microsoft.WindowsMobile.Status.SystemState.PhoneIncomingCall OrElse _
            Microsoft.WindowsMobile.Status.SystemState.PhoneCallTalking OrElse _
            Microsoft.WindowsMobile.Status.SystemState.PhoneCallCalling Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Example: a call arrives (False→True) and OnPhoneInUseStart fires once. Answering it changes
    ''' another property, but bln stays True, so nothing fires. Hanging up (True→False) fires
    ''' OnPhoneInUseEnd.
    ''' </summary>
    Private Sub ExecutePhoneInUseEvent()
        Dim bln As Boolean = Me.IsPhoneInUse()
        If Me._lastPhoneInUse <> bln Then
            If bln Then
                Me.OnPhoneInUseStart()
            Else
                Me.OnPhoneInUseEnd()
            End If
        End If
        Me._lastPhoneInUse = bln
    End Sub
#End Region

#Region "INI File Reading"
    Private _ini As NorveTec.Ini.File = Nothing
    ''' <summary>
    ''' Script flags keyed by upper-case letter. Conditionals read them with Item, which throws for
    ''' a missing key, so ResetFlags must have created all 26 first.
    ''' </summary>
    Private _flags As New Dictionary(Of Char, Integer)
#End Region

    Public Sub New()
        Me._lastPhoneInUse = Me.IsPhoneInUse()

        Me.ReloadEventsINI()
    End Sub

    ''' <summary>
    ''' Recreates every flag at zero. The Clear is needed because Add throws on a key that already
    ''' exists.
    ''' </summary>
    Private Sub ResetFlags()
        Me._flags.Clear()
        Me._flags.Add("A"c, 0)
        Me._flags.Add("B"c, 0)
        Me._flags.Add("C"c, 0)
        Me._flags.Add("D"c, 0)
        Me._flags.Add("E"c, 0)
        Me._flags.Add("F"c, 0)
        Me._flags.Add("G"c, 0)
        Me._flags.Add("H"c, 0)
        Me._flags.Add("I"c, 0)
        Me._flags.Add("J"c, 0)
        Me._flags.Add("K"c, 0)
        Me._flags.Add("L"c, 0)
        Me._flags.Add("M"c, 0)
        Me._flags.Add("N"c, 0)
        Me._flags.Add("O"c, 0)
        Me._flags.Add("P"c, 0)
        Me._flags.Add("Q"c, 0)
        Me._flags.Add("R"c, 0)
        Me._flags.Add("S"c, 0)
        Me._flags.Add("T"c, 0)
        Me._flags.Add("U"c, 0)
        Me._flags.Add("V"c, 0)
        Me._flags.Add("W"c, 0)
        Me._flags.Add("X"c, 0)
        Me._flags.Add("Y"c, 0)
        Me._flags.Add("Z"c, 0)
    End Sub

    ''' <summary>
    ''' Zeroes every flag and re-reads the script from Settings.INIEventsPath. It then resyncs the
    ''' phone state, so a call already in progress is not reported later as a new start.
    ''' </summary>
    Public Sub ReloadEventsINI()
        Me.ResetFlags()
        Me._ini = New NorveTec.Ini.File(Settings.INIEventsPath)
        Me._lastPhoneInUse = Me.IsPhoneInUse()
    End Sub

    ''' <summary>
    ''' Handles "?condition;command", for example "?FA=1;#12:3", where the part after ";" runs only
    ''' if the part before passes. Exactly one ";" is required. The three condition forms are tried
    ''' in the order flag, play state, item type, and the first whose pattern matches decides.
    ''' Returns True when an assignment ran or an action was handled. A failed test, bad syntax or
    ''' an exception returns False; errors are logged.
    ''' </summary>
    Private Function ProcessEvent_Conditional(str As String, ByVal pressType As ButtonActions) As Boolean
        Dim isTrue As Boolean = False

        Try
            Dim parts() As String = str.Split(";"c)
            If (parts.Length = 2) Then
                Dim isConditional As Boolean = False
                Dim passesConditional As Boolean = False

                ' ?FA=1
                ' flags
                Dim m As Match = Regex.Match(parts(0), "[?]F(?<F>[A-Z])\s*\=\s*(?<V>\d+)", RegexOptions.IgnoreCase)
                ' The match is not anchored, so the pattern may sit anywhere in the condition
                ' text. "?FA=1" compares flag A with 1.
                If (m.Success) Then
                    isConditional = True

                    Try
                        ' A number too large for Integer makes Parse throw. The error is logged
                        ' here and the condition counts as failed.
                        If ((Me._flags.Item(m.Groups("F").Captures(0).Value.Trim().ToUpper().Chars(0)) = Integer.Parse(m.Groups("V").Value))) Then
                            passesConditional = True
                        End If
                    Catch ex As Exception
                        ErrorLog.WriteToErrorLog("ProcessEvent :: Flag conditional comparison error..." & vbCrLf & "  " & parts(0) & vbCrLf & vbCrLf & ex.ToString())
                    End Try
                End If
                m = Nothing

                ' ?PS=state
                ' playstate
                If (Not isConditional) Then
                    m = Regex.Match(parts(0), "[?]PS\s*\=\s*(?<V>PL|PA|ST)", RegexOptions.IgnoreCase)
                    If (m.Success) Then
                        isConditional = True

                        Try
                            Dim curPS As ComparisonPlayStates = ComparisonPlayStates.Stopped
                            ' Stopped remains the answer if no handler sets one.
                            RaiseEvent GetCurrentPlayState(curPS)

                            Select Case m.Groups("V").Captures(0).Value.Trim().ToUpper()
                                Case "PL"
                                    If (curPS = ComparisonPlayStates.Playing) Then
                                        passesConditional = True
                                    End If
                                Case "PA"
                                    If (curPS = ComparisonPlayStates.Paused) Then
                                        passesConditional = True
                                    End If
                                Case "ST"
                                    If (curPS = ComparisonPlayStates.Stopped) Then
                                        passesConditional = True
                                    End If
                                Case Else
                                    ErrorLog.WriteToErrorLog("ProcessEvent :: PlayState invalid conditional comparison value..." & vbCrLf & "  " & parts(0))
                            End Select
                        Catch ex As Exception
                            ErrorLog.WriteToErrorLog("ProcessEvent :: Playstate conditional comparison error..." & vbCrLf & "  " & parts(0) & vbCrLf & vbCrLf & ex.ToString())
                        End Try
                    End If
                    m = Nothing
                End If

                ' ?IT=type
                ' item type
                If (Not isConditional) Then
                    ' Here ST means Stream, while in the play-state test it means Stopped. The ?IT
                    ' or ?PS prefix tells them apart.
                    m = Regex.Match(parts(0), "[?]IT\s*\=\s*(?<V>FI|ST|NO)", RegexOptions.IgnoreCase)
                    If (m.Success) Then
                        isConditional = True

                        Try
                            Dim curIT As ComparisonItemTypes = ComparisonItemTypes.None
                            RaiseEvent GetCurrentItemType(curIT)

                            Select Case m.Groups("V").Captures(0).Value.Trim().ToUpper()
                                Case "FI"
                                    If (curIT = ComparisonItemTypes.File) Then
                                        passesConditional = True
                                    End If
                                Case "ST"
                                    If (curIT = ComparisonItemTypes.Stream) Then
                                        passesConditional = True
                                    End If
                                Case "NO"
                                    If (curIT = ComparisonItemTypes.None) Then
                                        passesConditional = True
                                    End If
                                Case Else
                                    ErrorLog.WriteToErrorLog("ProcessEvent :: File type invalid conditional comparison value..." & vbCrLf & "  " & parts(0))
                            End Select
                        Catch ex As Exception
                            ErrorLog.WriteToErrorLog("ProcessEvent :: File type conditional comparison error..." & vbCrLf & "  " & parts(0) & vbCrLf & vbCrLf & ex.ToString())
                        End Try
                    End If
                    m = Nothing
                End If

                If (isConditional) Then
                    If (passesConditional) Then
                        Dim str2 As String = parts(1).Trim()
                        ' An empty command after ";" makes Chars(0) throw, which the outer Catch
                        ' logs.
                        If (str2.Chars(0) = "!") Then
                            ' Assignment
                            Me.ProcessEvent_Assignment(str2)

                            ' An assignment always counts as handled, even if its text failed to
                            ' parse.
                            isTrue = True
                        ElseIf (str2.Chars(0) = "#") Then
                            ' Action
                            isTrue = Me.ProcessEvent_Action(str2, pressType)
                        Else
                            ' No action type
                            ErrorLog.WriteToErrorLog("ProcessEvent :: Unknown command type after conditional expression..." & vbCrLf & "  " & str)
                        End If
                    Else
                        ' Conditional didn't pass so don't run the code below
                    End If
                Else
                    ErrorLog.WriteToErrorLog("ProcessEvent :: Invalid conditional expression..." & vbCrLf & "  " & str)
                End If
            Else
                ErrorLog.WriteToErrorLog("ProcessEvent :: Conditional expression is too short..." & vbCrLf & "  " & str)
            End If
        Catch ex As Exception
            ErrorLog.WriteToErrorLog("ProcessEvent :: Exception while processing conditional..." & vbCrLf & "  " & str & vbCrLf & vbCrLf & ex.ToString())
        End Try

        Return isTrue
    End Function

    ''' <summary>
    ''' Parses "!FX=n" and stores n in flag X; for example "!fb = 7" sets B to 7. The letter is
    ''' upper-cased and limited to A–Z, so it always hits an existing key. An overflowing number is
    ''' only logged, and no flag changes.
    ''' </summary>
    Private Sub ProcessEvent_Assignment(str As String)
        Try
            ' !FA=1

            ' Flags
            Dim r As New System.Text.RegularExpressions.Regex("[!]F(?<F>[A-Z])\s*\=\s*(?<V>\d+)", RegexOptions.IgnoreCase)
            Dim m As Match = r.Match(str)
            If (m.Success) Then
                If (m.Groups("F") IsNot Nothing AndAlso _
                    m.Groups("V") IsNot Nothing AndAlso _
                    m.Groups("F").Captures.Count > 0 AndAlso _
                    m.Groups("V").Captures.Count > 0) Then
                    Me._flags.Item(m.Groups("F").Captures(0).Value.Trim().ToUpper().Chars(0)) = Integer.Parse(m.Groups("V").Captures(0).Value)
                End If
            Else
                ErrorLog.WriteToErrorLog("ProcessEvent :: Unsuccessful regex match in assignment..." & vbCrLf & "  " & str)
            End If
            m = Nothing
        Catch ex As Exception
            ErrorLog.WriteToErrorLog("ProcessEvent :: Exception while processing assignment..." & vbCrLf & "  " & str & vbCrLf & vbCrLf & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Runs a list such as "#12:3,7". Each comma-separated part is "function:arg", or just
    ''' "function" with arg 0, and each is raised in turn. The first part a handler marks handled
    ''' returns True and skips the rest. A part that fails to parse throws, so later parts are
    ''' skipped and False is returned after logging. Text of length one or less does nothing.
    ''' </summary>
    Private Function ProcessEvent_Action(str As String, ByVal pressType As ButtonActions) As Boolean
        Try
            If (str.Length > 1) Then
                If (str.Chars(0) = "#"c) Then
                    str = str.Substring(1)
                End If
                Dim parts() As String = str.Split(","c)
                For Each part As String In parts
                    Dim action As Integer = 0
                    Dim arg As Integer = 0
                    Dim handled As Boolean = False

                    If (part.Contains(":")) Then
                        Dim sActn As String = Left(part, part.IndexOf(":"))
                        ' IndexOf is 0-based but Mid is 1-based, hence +2. For "12:3" the colon is
                        ' at index 2, Left gives "12", and Mid from position 4 gives "3".
                        Dim sArg As String = Mid(part, part.IndexOf(":") + 2)
                        action = Integer.Parse(sActn)
                        arg = Integer.Parse(sArg)
                    Else
                        action = Integer.Parse(part)
                    End If

                    If (Not handled) Then
                        RaiseEvent ExecuteControlFunction(action, arg, pressType, handled)
                    End If

                    If (handled) Then
                        Return True
                    End If
                Next
            End If
        Catch ex As Exception
            ErrorLog.WriteToErrorLog("ProcessEvent :: Exception while processing action..." & vbCrLf & "  " & str & vbCrLf & vbCrLf & ex.ToString())
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns True when the event counts as consumed, and False for a missing section. With
    ''' checkInList set and the host reporting a list on screen, the section runs only if
    ''' ActiveOnList is true. Otherwise False lets the key pass through. A repeated press in a
    ''' section without AllowRepeat returns True, which swallows it without running anything.
    ''' </summary>
    Private Function ProcessEvent(ByVal section As String, ByVal pressType As ButtonActions, Optional ByVal checkInList As Boolean = False, Optional ByVal repeatingPress As Boolean = False) As Boolean
        Dim iniSect As Section = Nothing
        Dim handled As Boolean = False

        If (Me._ini Is Nothing) Then
            Me.ReloadEventsINI()
        End If

        iniSect = Me._ini.Section(section)

        If (iniSect IsNot Nothing) Then
            If (checkInList) Then
                Dim inList As Boolean = False
                RaiseEvent GetInList(inList)

                If (inList) Then
                    If (Not iniSect.BooleanValueNoNull("ActiveOnList", False)) Then
                        Return False
                    End If
                End If
            End If

            If (repeatingPress) Then
                If (Not iniSect.BooleanValueNoNull("AllowRepeat", False)) Then
                    Return True
                End If
            End If

            ' Every key whose name starts with ACTION runs, in any case, not just the first.
            ' Values are upper-cased before parsing.
            For Each key As String In iniSect.Keys
                If (Left(key, 6).ToUpper() = "ACTION") Then
                    Dim str As String = iniSect.StringValueNoNull(key, "").Trim().ToUpper()
                    If (str.Length > 0) Then
                        Select Case str.Chars(0)
                            ' The call comes before "OrElse handled" so it still runs after an
                            ' earlier key was handled. With the operands reversed,
                            ' short-circuiting would skip it.
                            Case "?"c
                                ' Conditional
                                handled = (Me.ProcessEvent_Conditional(str, pressType) OrElse handled)

                            Case "!"c
                                ' Assignment
                                Me.ProcessEvent_Assignment(str)
                                ' An assignment marks the event handled even if its text didn't
                                ' parse.
                                handled = True

                            Case "#"c
                                ' Action
                                handled = (Me.ProcessEvent_Action(str, pressType) OrElse handled)
                        End Select
                    End If
                End If
            Next
        End If

        Return handled
    End Function

    ''' <summary>
    ''' Phone and application events pass Press and skip the list and repeat checks.
    ''' </summary>
    Private Sub OnPhoneInUseStart()
        Me.ProcessEvent("OnPhoneInUseStart", ButtonActions.Press, False, False)
    End Sub

    Private Sub OnPhoneInUseEnd()
        Me.ProcessEvent("OnPhoneInUseEnd", ButtonActions.Press, False, False)
    End Sub

    Public Sub OnApplicationStart()
        Me.ProcessEvent("OnApplicationStart", ButtonActions.Press, False, False)
    End Sub

    Public Sub OnApplicationExit()
        Me.ProcessEvent("OnApplicationExit", ButtonActions.Press, False, False)
    End Sub

    ''' <summary>
    ''' The section name is "Key_" plus the keycode in upper-case hex without padding; for example
    ''' 38 gives "Key_26" and 13 gives "Key_D".
    ''' </summary>
    Public Function OnKeyDown(ByVal keycode As Integer, Optional ByVal repeatingPress As Boolean = False) As Boolean
        Return Me.ProcessEvent("Key_" & keycode.ToString("X"), ButtonActions.Down, True, repeatingPress)
    End Function

    ''' <summary>
    ''' Key-up is never treated as a repeat, so AllowRepeat has no effect on it.
    ''' </summary>
    Public Function OnKeyUp(ByVal keycode As Integer) As Boolean
        Return Me.ProcessEvent("Key_" & keycode.ToString("X"), ButtonActions.Up, True, False)
    End Function

End Class
