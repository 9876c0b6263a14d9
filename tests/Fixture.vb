<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'Opens POPurcItmw as the example host does, against the SQL Server stand-in with the schema and sample data
Public Module Fixture
    Private started As Boolean

    Public Function OpenScreen(Optional startupPath As String = Nothing, Optional show As Boolean = True) As POPurcItmw
        Dim root = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..")
        If Not started Then
            SqlServer.Server.Start({"14330", Path.Combine(root, "src", "schema.sql"), Path.Combine(root, "stubs", "SqlServer", "sample.sql")})
            started = True
        End If
        If startupPath Is Nothing Then startupPath = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Example.Menu.Login(New NameValueCollection From {
            {"connection", "Data Source=127.0.0.1,14330;User ID=sa;Password=sa"}, {"company", "Sample Company Ltd"},
            {"user", "ADMIN"}, {"branch", "1"}, {"access", "1111"}, {"menutext", "Item wise Purchases"}}, startupPath)
        Dim frm As New POPurcItmw
        If show Then frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    'Sets the date range to December 2026 and clicks Show
    Public Sub ShowDecember(frm As POPurcItmw)
        frm.datefm.Value = #12/1/2026#
        frm.dateto.Value = #12/31/2026#
        frm.cmdShowReport.PerformClick()
    End Sub

    'Purchased, returned, net and last rate of the item in the grid, or Nothing when it is not there
    Public Function Totals(frm As POPurcItmw, itemcode As String) As String
        For Each row As DataGridViewRow In frm.DataGridView1.Rows
            If row.Cells(1).Value = itemcode Then Return String.Join(" ", row.Cells(3).Value, row.Cells(4).Value, row.Cells(5).Value, row.Cells(6).Value)
        Next
        Return Nothing
    End Function

    'Runs action; the dialog that it opens goes to handle, which closes it
    Public Sub OnDialog(action As Action, handle As Action(Of Form))
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms
                                       If Not TypeOf f Is POPurcItmw Then
                                           timer.Stop()
                                           handle(f)
                                           Return
                                       End If
                                   Next
                               End Sub
        timer.Start()
        action()
        timer.Dispose()
    End Sub

    'The text of the message box that action shows
    Public Function MessageOf(action As Action) As String
        Dim text As String = Nothing
        OnDialog(action, Sub(f)
                             text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                             f.Close()
                         End Sub)
        Return text
    End Function

    'Picks the second row of the lookup list that action opens
    Public Sub PickSecond(action As Action)
        OnDialog(action, Sub(f)
                             Dim help = CType(f, HelpList)
                             help.DataGridView1.CurrentCell = help.DataGridView1.Rows(1).Cells(1)
                             help.cmdSelect.PerformClick()
                         End Sub)
    End Sub
End Module
