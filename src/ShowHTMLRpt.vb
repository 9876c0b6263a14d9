'The report preview dialog: shows the HTML handed to WebBrowser1
Public Class ShowHTMLRpt
    Inherits System.Windows.Forms.Form
    Friend WithEvents WebBrowser1 As New WebBrowser With {.Dock = DockStyle.Fill}

    Public Sub New()
        Me.Text = "Preview"
        Me.WindowState = FormWindowState.Maximized
        Me.Controls.Add(WebBrowser1)
    End Sub
End Class
