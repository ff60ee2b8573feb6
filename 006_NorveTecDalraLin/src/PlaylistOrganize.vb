' A dialog for reordering and pruning a playlist: the caller fills it with SetListItemFromAVPL,
' the user checks rows and moves them up or down or removes them, and afterwards the caller reads
' ListItemHashes to learn which entries remain and in what order. Each row keeps its entry's hash
' code in a second column, which is the only link from a row back to its entry. The ItemCheck
' handler keeps the Up, Down and Remove buttons enabled only while some row is checked.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Playlists = NorveTec.DalraLin.Playlists
Imports MobilePrettyGui
Imports System.Drawing

Public Class PlaylistOrganize

    Public Sub New()
        InitializeComponent()

        'Translate
        WP7ButtonUp.Text = Language.GetLanguageString("Up")
        WP7ButtonDown.Text = Language.GetLanguageString("Down")
        WP7ButtonRemove.Text = Language.GetLanguageString("Remove")
        MenuItemOK.Text = Language.GetLanguageString("OK")
        MenuItemMenu.Text = Language.GetLanguageString("Menu")
        MenuItemCancel.Text = Language.GetLanguageString("Cancel")
        MenuItemSelectAll.Text = Language.GetLanguageString("SelectAll")
        MenuItemSelectNone.Text = Language.GetLanguageString("SelectNone")
        MenuItemInvertSelection.Text = Language.GetLanguageString("InvertSelection")

        ' Called once here so the spacer matches the input panel's state at startup, because the
        ' event only fires on a later change.
        InputPanelMain_EnabledChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' ifg is the text color the buttons use when disabled. Existing rows are recolored here, and
    ''' rows added later copy the form's colors, so SetColors may be called before or after loading.
    ''' </summary>
    Public Sub SetColors(ByVal bg As Color, ByVal fg As Color, ByVal ifg As Color)
        Me.BackColor = bg
        Me.ForeColor = fg

        WP7ButtonDown.BackColor = bg
        WP7ButtonDown.ForeColor = fg
        WP7ButtonDown.InactiveForeColor = ifg

        WP7ButtonUp.BackColor = bg
        WP7ButtonUp.ForeColor = fg
        WP7ButtonUp.InactiveForeColor = ifg

        WP7ButtonRemove.BackColor = bg
        WP7ButtonRemove.ForeColor = fg
        WP7ButtonRemove.InactiveForeColor = ifg

        ListViewPlaylist.BackColor = bg
        ListViewPlaylist.ForeColor = fg

        Dim item As ListViewItem
        For Each item In ListViewPlaylist.Items
            item.BackColor = bg
            item.ForeColor = fg
        Next
    End Sub

    Public Sub SetListItemFromAVPL(ByVal avpl As Playlists.AVPLPlaylist)
        Try
            ' Always cleared first, so passing Nothing leaves an empty list.
            ListViewPlaylist.Items.Clear()

            If Not avpl Is Nothing Then

                Cursor.Current = Cursors.WaitCursor

                Dim e As Playlists.AVPLPlaylistEntry
                For Each e In avpl
                    ' create a new ListViewItem and set 
                    ' default values.
                    Dim listItem As New ListViewItem

                    listItem.BackColor = Me.BackColor
                    listItem.ForeColor = Me.ForeColor

                    ' set the text of the ListViewItem.
                    If e.Text.Length > 0 Then
                        If e.Subtext.Length > 0 Then
                            listItem.Text = e.Text + " / " + e.Subtext
                        Else
                            listItem.Text = e.Text
                        End If
                    Else
                        listItem.Text = e.Subtext
                    End If
                    ' Hidden key column that ListItemHashes parses back. Entries with equal hash
                    ' codes cannot be told apart by the caller.
                    listItem.SubItems.Add(CStr(e.GetHashCode))

                    ' add the newly created item to the
                    ' ListView control
                    ListViewPlaylist.Items.Add(listItem)
                Next
            End If
        Finally
            ' Runs even if enumeration throws, so the wait cursor never stays on.
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Hash codes in current display order, reflecting every move and removal. Empty if there are
    ''' no rows.
    ''' </summary>
    Public ReadOnly Property ListItemHashes() As List(Of Integer)
        Get
            Dim l As New List(Of Integer)
            Dim item As ListViewItem
            For Each item In ListViewPlaylist.Items
                l.Add(Integer.Parse(item.SubItems(1).Text))
            Next
            Return l
        End Get
    End Property

    Private Sub MenuItemOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItemOK.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub MenuItemCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItemCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub WP7ButtonUp_Click(ByVal sender As Object, ByVal e As MouseEventArgs) Handles WP7ButtonUp.MouseUp
        ' This still sucks, but it's better than it was.

        ' Make a list of indexes to move first
        ' Start at the top of the list and down
        ' When we hit the point at which it can
        '   just move up no further, stop building
        '   the list.
        Dim l1 As New List(Of Integer)
        Dim last As Integer = 0
        Dim i, i1 As Integer
        Dim i1item As ListViewItem

        ' last counts checked rows already packed at the top, which cannot move. With rows 0, 1
        ' and 3 checked: row 0 is not above 0 so last becomes 1, row 1 is not above 1 so last
        ' becomes 2, and only row 3 is queued.
        For i1 = 0 To ListViewPlaylist.Items.Count - 1
            i1item = ListViewPlaylist.Items(i1)

            If i1item.Checked Then
                If i1item.Index > last Then
                    l1.Add(i1item.Index)
                Else
                    last += 1
                End If
            End If
        Next

        ' Do it
        For Each i In l1
            i1item = ListViewPlaylist.Items(i)
            ListViewPlaylist.Items.RemoveAt(i)
            ListViewPlaylist.Items.Insert(i - 1, i1item)
        Next
    End Sub


    Private Sub WP7ButtonDown_Click(ByVal sender As Object, ByVal e As MouseEventArgs) Handles WP7ButtonDown.MouseUp
        ' Make a list of indexes to move first
        ' Start at the bottom of the list and go up
        ' When we hit the point at which it can
        '   just move down no further, stop building
        '   the list.
        Dim l1 As New List(Of Integer)
        ' Mirror of Up: last marks the lowest slot not yet taken by checked rows packed at the
        ' bottom.
        Dim last As Integer = ListViewPlaylist.Items.Count - 1

        Dim i, i1 As Integer
        Dim i1item As ListViewItem

        For i1 = ListViewPlaylist.Items.Count - 1 To 0 Step -1
            i1item = ListViewPlaylist.Items(i1)

            If i1item.Checked Then
                If i1item.Index < last Then
                    l1.Add(i1item.Index)
                Else
                    last -= 1
                End If
            End If
        Next

        ' Do it
        For Each i In l1
            i1item = ListViewPlaylist.Items(i)
            ListViewPlaylist.Items.RemoveAt(i)
            ListViewPlaylist.Items.Insert(i + 1, i1item)
        Next
    End Sub

    Private Sub WP7ButtonRemove_Click(ByVal sender As Object, ByVal e As MouseEventArgs) Handles WP7ButtonRemove.MouseUp
        ' Checked rows are gathered first because removing from Items while enumerating it would
        ' break the loop.
        Dim l As New List(Of ListViewItem)
        Dim i As ListViewItem
        For Each i In ListViewPlaylist.Items
            If i.Checked Then
                l.Add(i)
            End If
        Next

        For Each i In l
            ListViewPlaylist.Items.Remove(i)
        Next
    End Sub

    ''' <summary>
    ''' ItemCheck fires before Checked changes, so the row being unchecked still reads as checked.
    ''' It is skipped by index and the other rows are scanned.
    ''' </summary>
    Public Sub ListViewPlaylist_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles ListViewPlaylist.ItemCheck
        Dim b As Boolean = False
        ' Any state other than Unchecked (zero) counts as checked.
        If e.NewValue <> 0 Then
            b = True
        Else
            For Each i As ListViewItem In ListViewPlaylist.Items
                If i.Index <> e.Index AndAlso i.Checked = True Then
                    b = True
                    Exit For
                End If
            Next
        End If
        WP7ButtonDown.Enabled = b
        WP7ButtonUp.Enabled = b
        WP7ButtonRemove.Enabled = b
    End Sub

    Private Sub MenuItemSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItemSelectAll.Click
        Dim i As ListViewItem
        For Each i In ListViewPlaylist.Items
            ' Each change raises ItemCheck, which updates the buttons.
            i.Checked = True
        Next
    End Sub

    Private Sub MenuItemSelectNone_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItemSelectNone.Click
        Dim i As ListViewItem
        For Each i In ListViewPlaylist.Items
            i.Checked = False
        Next
    End Sub

    Private Sub MenuItemInvertSelection_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItemInvertSelection.Click
        Dim i As ListViewItem
        For Each i In ListViewPlaylist.Items
            i.Checked = Not i.Checked
        Next
    End Sub

    Private Sub InputPanelMain_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InputPanelMain.EnabledChanged
        If InputPanelMain.Enabled Then
            ' While the input panel is enabled, the spacer takes its height. Otherwise the spacer
            ' collapses to zero.
            PanelPushUp.Height = InputPanelMain.Bounds.Height
        Else
            PanelPushUp.Height = 0
        End If
    End Sub
End Class
