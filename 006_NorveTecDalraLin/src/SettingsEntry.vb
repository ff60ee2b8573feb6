' A list item that shows one setting in a PrettyList as a bold title over a regular subtitle. It
' also carries the setting's current string or integer value, plus a SchemaSettings that holds the
' setting's type, integer limits, radio choices and section and settings keys. The brushes are
' shared by all instances, and DrawPrettyListItem calls SetColors on every draw, which rebuilds
' only the brushes whose colour differs from the last ListColors seen. The row height is measured
' once and cached in _height. OnMouseDown marks the item selected for drawing, and every other
' mouse callback clears that again.
Imports MobilePrettyGui
Imports NorveTec.DalraLin.Playlists

Public Class SettingsEntry
    Implements iPrettyListItem, IDisposable

    Private _clickRect As Rectangle = Rectangle.Empty
    ''' <summary>
    ''' These brushes are Shared, so all entries draw with the same set of brush objects no matter
    ''' how many items the list holds.
    ''' </summary>
    Private Shared sbrBg As Brush = Nothing
    Private Shared sbrBgA As Brush = Nothing
    Private Shared sbrBgS As Brush = Nothing
    Private Shared sbrFg As Brush = Nothing
    Private Shared sbrFg2 As Brush = Nothing
    Private Shared sbrHL As Brush = Nothing
    Private Shared sbrFgS As Brush = Nothing
    ''' <summary>
    ''' These are the colours the shared brushes were last built from. They are only read after the
    ''' matching brush exists, because of the OrElse tests in SetColors.
    ''' </summary>
    Private Shared slc As MobilePrettyGui.PrettyList.ListColors

    Private _isSelected As Boolean = False
    Private _text As String = ""
    Private _subtext As String = ""
    Private _key As String = ""
    ''' <summary>
    ''' Each entry owns its own SchemaSettings. The read-only Schema property hands out that same
    ''' object, so callers fill it in place.
    ''' </summary>
    Private _schema As New SchemaSettings
    Private _stringValue As String = String.Empty
    Private _intValue As Integer = 0

    Property StringValue As String
        Set(value As String)
            _stringValue = value
        End Set
        Get
            Return _stringValue
        End Get
    End Property

    Property IntValue As Integer
        Set(value As Integer)
            _intValue = value
        End Set
        Get
            Return _intValue
        End Get
    End Property

    ReadOnly Property Schema As SchemaSettings
        Get
            Return _schema
        End Get
    End Property

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            _text = value
            ' Setting -1 tells the next DrawPrettyListItemHeight call to measure again instead of
            ' returning the cached value.
            _height = -1
        End Set
    End Property

    Public Property Subtext As String
        Get
            Return _subtext
        End Get
        Set(value As String)
            _subtext = value
            _height = -1
        End Set
    End Property

    Public Property Key As String
        Get
            Return _key
        End Get
        Set(value As String)
            _key = value
        End Set
    End Property

    ''' <summary>
    ''' On the first call every brush is Nothing, so all are created. After that, only a brush whose
    ''' colour differs from slc is disposed and replaced.
    ''' </summary>
    Public Shared Sub SetColors(ByVal lc As PrettyList.ListColors)
        If sbrBg Is Nothing OrElse slc.BackgroundColor <> lc.BackgroundColor Then
            If sbrBg IsNot Nothing Then sbrBg.Dispose()
            sbrBg = New SolidBrush(lc.BackgroundColor)
        End If
        If sbrBgA Is Nothing OrElse slc.BackgroundColorAlternate <> lc.BackgroundColorAlternate Then
            If sbrBgA IsNot Nothing Then sbrBgA.Dispose()
            sbrBgA = New SolidBrush(lc.BackgroundColorAlternate)
        End If
        If sbrBgS Is Nothing OrElse slc.BackgroundColorSelected <> lc.BackgroundColorSelected Then
            If sbrBgS IsNot Nothing Then sbrBgS.Dispose()
            sbrBgS = New SolidBrush(lc.BackgroundColorSelected)
        End If
        If sbrBgS Is Nothing OrElse slc.BackgroundColorSelected <> lc.BackgroundColorSelected Then
            If sbrBgS IsNot Nothing Then sbrBgS.Dispose()
            sbrBgS = New SolidBrush(lc.BackgroundColorSelected)
        End If
        If sbrFg Is Nothing OrElse slc.TextColor1 <> lc.TextColor1 Then
            If sbrFg IsNot Nothing Then sbrFg.Dispose()
            sbrFg = New SolidBrush(lc.TextColor1)
        End If
        If sbrFg2 Is Nothing OrElse slc.TextColor2 <> lc.TextColor2 Then
            If sbrFg2 IsNot Nothing Then sbrFg2.Dispose()
            sbrFg2 = New SolidBrush(lc.TextColor2)
        End If
        If sbrHL Is Nothing OrElse slc.TextColor3 <> lc.TextColor3 Then
            If sbrHL IsNot Nothing Then sbrHL.Dispose()
            sbrHL = New SolidBrush(lc.TextColor3)
        End If
        If sbrFgS Is Nothing OrElse slc.TextcolorSelected <> lc.TextcolorSelected Then
            If sbrFgS IsNot Nothing Then sbrFgS.Dispose()
            sbrFgS = New SolidBrush(lc.TextcolorSelected)
        End If
        ' Stored after all the comparisons, so the next call compares against these colours.
        slc = lc
    End Sub

#Region "Draw"
    ''' <summary>
    ''' Each entry creates its own fonts, which Dispose releases.
    ''' </summary>
    Private _rf As New Font("Tahoma", 9, FontStyle.Regular)
    Private _bf As New Font("Tahoma", 10, FontStyle.Bold)

    Private _height As Integer = -1
    Public Property ClickRectangle As Rectangle Implements MobilePrettyGui.iPrettyListItem.ClickRectangle
        Get
            Return _clickRect
        End Get
        Set(ByVal value As Rectangle)
            _clickRect = value
        End Set
    End Property

    ''' <summary>
    ''' When the item is selected, the selected background is used for normal and alternate rows
    ''' alike, and all text, including highlights, uses the selected text brush.
    ''' </summary>
    Public Sub DrawPrettyListItem(ByVal g As Graphics, ByVal dpiFactor As Single, ByVal colors As PrettyList.ListColors, ByVal rect As Rectangle, ByVal isAlternate As Boolean) Implements MobilePrettyGui.iPrettyListItem.DrawPrettyListItem
        SetColors(colors)
        Dim bg As Brush
        Dim bgAlternate As Brush
        Dim fg As Brush
        Dim fg2 As Brush
        Dim hl As Brush
        If _isSelected Then
            bg = sbrBgS
            bgAlternate = sbrBgS
            fg = sbrFgS
            fg2 = sbrFgS
            hl = sbrFgS
        Else
            bg = sbrBg
            bgAlternate = sbrBgA
            fg = sbrFg
            fg2 = sbrFg2
            hl = sbrHL
        End If
        Dim cSize As SizeF = g.MeasureString(_text, _bf)
        Dim dSize As SizeF = g.MeasureString(_subtext, _rf)
        ' This centres both lines vertically. For example, a 40-pixel row with a 16-pixel title, a
        ' 14-pixel subtitle and dpiFactor 1 gives (40 - 32) / 2 = 4.
        Dim offset As Integer = (rect.Height - (cSize.Height + dSize.Height + 2 * dpiFactor)) / 2

        g.FillRectangle(CType(IIf(isAlternate, bgAlternate, bg), Brush), rect)
        ' While a search term is set, both lines are drawn through
        ' AVPLPlaylistEntry.DrawHighlight, which receives the hl brush as well as the normal text
        ' brush.
        If (AVPLPlaylistEntry.SearchTerm.Length > 0) Then
            AVPLPlaylistEntry.DrawHighlight(_text, _bf, fg, hl, g, rect.X, rect.Y + offset)
            AVPLPlaylistEntry.DrawHighlight(_subtext, _rf, fg2, hl, g, rect.X, rect.Y + offset + cSize.Height + 2 * dpiFactor)
        Else
            g.DrawString(_text, _bf, fg, rect.X, rect.Y + offset)
            g.DrawString(_subtext, _rf, fg2, rect.X, rect.Y + offset + cSize.Height + 2 * dpiFactor)
        End If
    End Sub

    Public Function DrawPrettyListItemHeight(ByVal g As System.Drawing.Graphics, ByVal dpiFactor As Single) As Integer Implements MobilePrettyGui.iPrettyListItem.DrawPrettyListItemHeight
        If _height < 0 Then
            ' The height is measured from the sample "Pp" rather than the entry's text, so every
            ' entry gets the same height. The 6 * dpiFactor adds padding, of which the draw method
            ' uses 2 * dpiFactor between the two lines.
            Dim cSize As SizeF = g.MeasureString("Pp", _bf)
            Dim dSize As SizeF = g.MeasureString("Pp", _rf)
            _height = cSize.Height + dSize.Height + 6 * dpiFactor
        End If
        Return _height
    End Function

    Public ReadOnly Property FilterIsIncluded(ByVal filter As String) As Boolean Implements MobilePrettyGui.iPrettyListItem.FilterIsIncluded
        Get
            ' Only the entry's strings are upper-cased, so the match ignores case only when the
            ' filter is passed in already upper case.
            If _text.ToUpper.Contains(filter) Then Return True
            If _subtext.ToUpper.Contains(filter) Then Return True
            Return False
        End Get
    End Property

    Public Property IsSelected As Boolean Implements MobilePrettyGui.iPrettyListItem.IsSelected
        Get
            Return _isSelected
        End Get
        Set(ByVal value As Boolean)
            _isSelected = value
        End Set
    End Property

    Public Sub OnMouseClick() Implements MobilePrettyGui.iPrettyListItem.OnMouseClick
        _isSelected = False
    End Sub

    Public Sub OnMouseLongClick() Implements MobilePrettyGui.iPrettyListItem.OnMouseLongClick
        _isSelected = False
    End Sub

    ''' <summary>
    ''' The selected look lasts only while the item is pressed, because the click, long-click,
    ''' scroll and mouse-up callbacks all clear it.
    ''' </summary>
    Public Sub OnMouseDown() Implements MobilePrettyGui.iPrettyListItem.OnMouseDown
        _isSelected = True
    End Sub

    Public Sub OnMouseScroll() Implements MobilePrettyGui.iPrettyListItem.OnMouseScroll
        _isSelected = False
    End Sub

    Public Sub OnMouseUp() Implements MobilePrettyGui.iPrettyListItem.OnMouseUp
        _isSelected = False
    End Sub
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False    'To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue makes repeated calls harmless. Only this instance's fonts are released
        ' here; the shared brushes stay alive for the other entries.
        If Not Me.disposedValue Then
            If disposing Then
                _rf.Dispose()
                _bf.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Holds how a setting is described and stored: its type, whether a restart is needed, its
    ''' integer limits and step, its radio choices, and its section and settings keys.
    ''' </summary>
    Public Class SchemaSettings
        Property RestartRequired() As Boolean = False
        Property SchemaType() As SchemaTypeEnum = SchemaTypeEnum.BOOL
#Region "Int Settings"
        ''' <summary>
        ''' By default the whole Integer range is allowed, with a step of 1.
        ''' </summary>
        Property IntMinimum() As Integer = Integer.MinValue
        Property IntMaximum() As Integer = Integer.MaxValue
        Property IntStep() As Integer = 1
#End Region
#Region "Radio Settings"
        Public Class RadioEntry
            Property Value As String = String.Empty
            Property LanguageString As String = String.Empty
            ''' <summary>
            ''' Returning LanguageString means a control that shows these entries displays the
            ''' label, not the stored Value.
            ''' </summary>
            Overrides Function ToString() As String
                Return LanguageString
            End Function
        End Class
        Public Enum SchemaTypeEnum
            BOOL
            INT
            FILE
            FOLDERS
            LANGUAGE
            SKIN
            RADIO
            STRING_LIST
            REGEX_PATH
            CONTROL_EDITOR
            STREAMREGEX_EDITOR
            SUBSCRIPTION_EDITOR
        End Enum
        ''' <summary>
        ''' The list is created along with each SchemaSettings, and RadioButtons returns this same
        ''' list, so choices are added to it directly.
        ''' </summary>
        Private _radioButtons As New List(Of RadioEntry)
        ReadOnly Property RadioButtons As List(Of RadioEntry)
            Get
                Return _radioButtons
            End Get
        End Property
#End Region

        Property SectionKey() As String = ""
        Property SettingsKey() As String = ""

    End Class
End Class
