'The list that HelpShow opens: double-click a row, or Select, to pick it
Public Class HelpList
    Inherits System.Windows.Forms.Form
    Friend WithEvents DataGridView1 As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
    Friend WithEvents cmdSelect As New Button With {.Dock = DockStyle.Bottom, .Text = "&Select"}

    Public Sub New()
        Me.Text = "Help"
        Me.Size = New Size(500, 400)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.AcceptButton = cmdSelect
        ' The grid is added before the button so the bottom-docked button is laid out first and
        ' the filling grid takes only the space left above it.
        Me.Controls.Add(DataGridView1)
        Me.Controls.Add(cmdSelect)
    End Sub

    Private Sub cmdSelect_Click(sender As Object, e As EventArgs) Handles cmdSelect.Click, DataGridView1.CellDoubleClick
        ' With no current row, as on an empty list, nothing happens and the dialog stays open;
        ' setting DialogResult is what closes the modal form and lets HelpShow read CurrentRow.
        If DataGridView1.CurrentRow IsNot Nothing Then
            Me.DialogResult = DialogResult.OK
        End If
    End Sub
End Class
