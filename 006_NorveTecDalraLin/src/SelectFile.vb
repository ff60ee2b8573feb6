' A dialog form that lets the user browse the file system in a tree and pick either a folder, or a
' folder plus a file name. The tree is filled lazily: each folder node gets one empty placeholder
' child so it shows an expand box, and BeforeExpand swaps that placeholder for the real
' subfolders, plus files in FilesAndFolders mode, sorted by name. Selecting a node updates
' _folder, and selecting a file node also copies its name into TextBox1. After the dialog closes,
' the caller reads Folder, Filename and Path.
Imports System.IO

Public Class SelectFile
    ''' <summary>
    ''' These are indexes into ImageList1, and a node's ImageIndex also marks it as a file or a
    ''' folder: BeforeExpand and AfterSelect tell the two apart by checking for icoFile.
    ''' </summary>
    Const icoOpen = 0
    Const icoClose = 1
    Const icoFile = 2

    ''' <summary>
    ''' Stays empty until a node is selected, and Folder then falls back to the root "\".
    ''' </summary>
    Private _folder As String = ""
    Private _mode As Mode = Mode.FilesAndFolders

    Public Enum Mode
        FoldersOnly = 0
        FilesAndFolders = 1
    End Enum

    ''' <summary>
    ''' Chains to the default constructor first, so the controls exist before LabelTitle and
    ''' TextBox1 are set; the tree itself is built later in SelectFile_Load.
    ''' </summary>
    Public Sub New(ByVal newMode As Mode, ByVal title As String)
        Me.New()

        LabelTitle.Text = title
        _mode = newMode

        If _mode = Mode.FilesAndFolders Then
            TextBox1.Enabled = True
            TextBox1.Visible = True
        Else
            TextBox1.Enabled = False
            TextBox1.Visible = False
        End If
    End Sub

    Public Sub New()
        ' This wait cursor is reset to the default at the end of SelectFile_Load.
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        MenuItemOK.Text = GetLanguageString("OK")
        MenuItemCancel.Text = GetLanguageString("Cancel")
        ' Called directly so that PanelPushUp matches the input panel's state from the start, not
        ' only after its Enabled value first changes.
        InputPanelMain_EnabledChanged(Me, System.EventArgs.Empty)
        'Add any initialization after the InitializeComponent() call.
    End Sub

    Public Overloads Property Title() As String
        Get
            Return LabelTitle.Text
        End Get
        Set(ByVal value As String)
            LabelTitle.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Besides showing or hiding the file name box, the setter rebuilds the tree from the root, so
    ''' nodes listed under the previous mode (such as files) are dropped.
    ''' </summary>
    Public Overloads Property SelectMode() As Mode
        Get
            Return _mode
        End Get
        Set(ByVal value As Mode)
            _mode = value
            If _mode = Mode.FilesAndFolders Then
                TextBox1.Enabled = True
                TextBox1.Visible = True
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                ClearTreeView()
                System.Windows.Forms.Cursor.Current = Cursors.Default
            Else
                TextBox1.Enabled = False
                TextBox1.Visible = False
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                ClearTreeView()
                System.Windows.Forms.Cursor.Current = Cursors.Default
            End If
        End Set
    End Property

    Public ReadOnly Property Folder() As String
        Get
            ' A value that is only whitespace counts as no selection.
            If _folder.Trim.Length > 0 Then
                Return _folder.Trim
            End If
            Return "\"
        End Get
    End Property

    Public ReadOnly Property Filename() As String
        Get
            If _mode = Mode.FilesAndFolders Then
                ' Backslashes typed by the user are removed, so "a\b.txt" becomes "ab.txt" and the
                ' name cannot point into a subfolder.
                Return TextBox1.Text.Replace("\", "").Trim
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property Path() As String
        Get
            If _mode = Mode.FilesAndFolders Then
                ' At the root, Folder "\" joined with "song.mp3" gives "\\song.mp3", so the result
                ' is passed through StripExtraSlashesInPath.
                Return StripExtraSlashesInPath(Folder & "\" & Filename)
            Else
                Return Folder
            End If
        End Get
    End Property

    Private Sub SelectFile_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim scaledImages As New List(Of Image)
        Using gx As Graphics = Me.CreateGraphics()
            ' The scale is relative to 96 DPI: at 192 DPI the factor is 2 and a 16x16 image size
            ' becomes 32x32; the height is also scaled by the horizontal factor.
            Dim FactorX As Single = CSng(gx.DpiX / 96)
            If FactorX <> 1 Then
                ImageList1.ImageSize = New Size(ImageList1.ImageSize.Width * FactorX, ImageList1.ImageSize.Height * FactorX)
            End If
        End Using
        ClearTreeView()
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Resets the tree to a single root node "\" (image indexes 1 and 0 match icoClose and
    ''' icoOpen). Calling Expand fires BeforeExpand, which replaces the placeholder with the root's
    ''' contents.
    ''' </summary>
    Private Sub ClearTreeView()
        TreeView1.Nodes.Clear()
        Dim tvn As New TreeNode
        Try
            tvn.ImageIndex = 1
            tvn.SelectedImageIndex = 0
            tvn.Text = "\"
            TreeView1.Nodes.Add(tvn)
            tvn.Nodes.Add("")
            tvn.Expand()
        Catch ex As Exception
            WriteToErrorLog("SelectFile :: " & ex.ToString)
        End Try
    End Sub

    Private Sub TreeView1_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView1.BeforeExpand
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        ' File nodes are never listed.
        If e.Node.ImageIndex = icoFile Then Return
        ' Clearing first removes the placeholder or an earlier listing, so each expand reads the
        ' disk again.
        e.Node.Nodes.Clear()
        DisplayChildNodes(e.Node)
        If e.Node.GetNodeCount(False) > 0 Then
            e.Node.ImageIndex = icoClose
            e.Node.SelectedImageIndex = icoOpen
        End If
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect
        If e.Node.ImageIndex <> icoFile Then
            ' FullPath joins node texts with the tree's separator, so root "\" plus "Music" yields
            ' "\\Music"; hence the stripping.
            _folder = StripExtraSlashesInPath(e.Node.FullPath)
        Else
            ' The file name's length is cut off the end of FullPath: "\\Music\song.mp3" minus
            ' "song.mp3" leaves "\\Music\", which is then stripped and loses its trailing
            ' backslash.
            _folder = StripExtraSlashesInPath(Microsoft.VisualBasic.Left(e.Node.FullPath, e.Node.FullPath.Length - e.Node.Text.Length)).TrimEnd("\"c)
            Me.TextBox1.Text = e.Node.Text
        End If
    End Sub

    Private Sub DisplayChildNodes(ByVal parentNode As TreeNode)
        Try
            ' An I/O failure here, such as a missing or unreadable folder, is logged by the Catch
            ' below, and the node keeps whatever children were added before the failure.
            Dim folderInfo As DirectoryInfo = New DirectoryInfo(StripExtraSlashesInPath(parentNode.FullPath))
            Dim subNodes() As String
            Dim subNodeNames As New List(Of String)
            'Display directories
            For Each i As DirectoryInfo In folderInfo.GetDirectories
                subNodeNames.Add(i.Name)
            Next
            subNodes = subNodeNames.ToArray

            Array.Sort(subNodes)

            For Each name As String In subNodes
                Dim newNode As New TreeNode()

                newNode.Text = name
                newNode.ImageIndex = icoClose
                newNode.SelectedImageIndex = icoOpen
                parentNode.Nodes.Add(newNode)
                ' The placeholder gives every subfolder an expand box before it is read, even if
                ' it turns out to be empty.
                newNode.Nodes.Add("")
            Next

            'Display Files
            subNodeNames.Clear()
            If _mode = Mode.FilesAndFolders Then
                For Each i As FileInfo In folderInfo.GetFiles
                    subNodeNames.Add(i.Name)
                Next
                Dim fileList As String() = subNodeNames.ToArray

                Array.Sort(fileList)

                For Each file As String In fileList
                    Dim newNode As New TreeNode()

                    newNode.Text = file
                    newNode.ImageIndex = icoFile
                    newNode.SelectedImageIndex = icoFile
                    ' File nodes get no placeholder, so they show no expand box.
                    parentNode.Nodes.Add(newNode)
                Next
            End If
        Catch ex As Exception
            WriteToErrorLog("SelectFile :: " & ex.ToString)
        End Try
    End Sub

    Private Sub MenuItemOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemOK.Click
        ' DialogResult is set before Close so the code that called ShowDialog sees OK and can then
        ' read Path.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub MenuItemCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' PanelPushUp takes the soft input panel's height while the panel is enabled, and collapses to
    ''' zero otherwise.
    ''' </summary>
    Private Sub InputPanelMain_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InputPanelMain.EnabledChanged
        If InputPanelMain.Enabled Then
            PanelPushUp.Height = InputPanelMain.Bounds.Height
        Else
            PanelPushUp.Height = 0
        End If

    End Sub
End Class
