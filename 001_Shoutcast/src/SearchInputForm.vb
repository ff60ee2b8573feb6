''' <summary>
''' Modal search prompt whose Search and Cancel menu items set DialogResult to OK or Cancel and
''' close the form; a carriage return typed in the text box takes the Search path.
''' </summary>
Public Class SearchInputForm

    Private Sub MenuItemCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


    Private Sub MenuItemSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemSearch.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Pressing Enter submits the search, the same as choosing the Search menu item.
    ''' </summary>
    Private Sub TextBoxSearch_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBoxSearch.KeyPress
        If e.KeyChar = vbCr Then
            ' EventArgs.Empty is passed because the Search handler ignores both of its arguments.
            MenuItemSearch_Click(sender, System.EventArgs.Empty)
        End If
    End Sub
End Class
