''' <summary>
''' Holds one change reported by a library monitor: the kind of action, the affected path, the
''' earlier path for renames, and a name. CompareTo picks its sort keys from the action, and Equals
''' reuses it, so two items are equal exactly when CompareTo returns zero. Paths are compared
''' without regard to case, so C:\Music\a.mp3 and c:\music\A.MP3 count as the same item.
''' </summary>
Public Class LibraryMonitorRealtimeItem
    Implements IComparable(Of LibraryMonitorRealtimeItem)

    Public Enum ActionType
        None
        Created
        Renamed
        Deleted
        Updated
        FullScan
    End Enum

    ''' <summary>
    ''' New items start as Updated rather than None.
    ''' </summary>
    Private _action As ActionType = ActionType.Updated
    Private _oldFullPath As String = String.Empty
    Private _fullPath As String = String.Empty
    Private _name As String = String.Empty

    Public Property Action() As ActionType
        Get
            Return _action
        End Get
        Set(ByVal value As ActionType)
            _action = value
        End Set
    End Property

    Public Property OldFullPath() As String
        Get
            Return _oldFullPath
        End Get
        Set(ByVal value As String)
            _oldFullPath = value
        End Set
    End Property

    Public Property FullPath() As String
        Get
            Return _fullPath
        End Get
        Set(ByVal value As String)
            _fullPath = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    ''' <summary>
    ''' The comparison is chosen by this item's Action only, not the other item's. None and FullScan
    ''' compare equal only to an item with the same action and otherwise fall through to -1.
    ''' Created, Deleted and Updated compare FullPath alone. Renamed compares OldFullPath first and
    ''' uses FullPath only to break a tie.
    ''' </summary>
    Public Function CompareTo(ByVal other As LibraryMonitorRealtimeItem) As Integer Implements IComparable(Of LibraryMonitorRealtimeItem).CompareTo
        Select Case Action
            Case ActionType.None, ActionType.FullScan
                If other.Action = Action Then Return 0
            Case ActionType.Created, ActionType.Deleted, ActionType.Updated
                Return String.Compare(FullPath, other.FullPath, True)
            Case ActionType.Renamed
                Dim iRes As Integer = String.Compare(OldFullPath, other.OldFullPath, True)
                If iRes = 0 Then
                    Return String.Compare(FullPath, other.FullPath, True)
                Else
                    Return iRes
                End If
        End Select
        Return -1
    End Function

    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        ' The exact type check means an instance of a derived class is never equal to a plain
        ' item.
        Return (obj.GetType() Is GetType(LibraryMonitorRealtimeItem)) AndAlso CompareTo(DirectCast(obj, LibraryMonitorRealtimeItem)) = 0
    End Function

End Class
