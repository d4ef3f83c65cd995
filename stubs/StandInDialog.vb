' Stand-in for the receiver SDK's dialogs: a plain modal form around one editor, with OK and Cancel.
Friend Module StandInDialog
    ''' <summary>Shows the editor in a modal form; True when the user pressed OK.</summary>
    Function ShowEditor(title As String, editor As Control) As Boolean
        Using dialog As New Form With {.Text = title, .Width = 420, .Height = 420, .StartPosition = FormStartPosition.CenterScreen}
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
            editor.Dock = DockStyle.Fill
            dialog.Controls.AddRange({editor, ok, cancel})
            dialog.AcceptButton = ok
            dialog.CancelButton = cancel
            Return dialog.ShowDialog() = DialogResult.OK
        End Using
    End Function
End Module
