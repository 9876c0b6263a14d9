'One test a job of the Item wise Purchases screen
Public Class JobTests
    <Fact>
    Public Sub OpenShowsTitleSessionDatesAndBranches()
        Using frm = OpenScreen()
            ' The title joins the menu text, the company and the user in parentheses, all taken
            ' from the settings that the fixture passes to Login.
            Assert.Equal("Item wise Purchases @ Sample Company Ltd (ADMIN) Rel. 1.0.0.0", frm.Text)
            ' The fresh startup folder holds no saved dates, so the pickers take the session range
            ' that Login sets: the first of this month to today.
            Assert.Equal(mdatefm, frm.datefm.Value)
            Assert.Equal(mdateto, frm.dateto.Value)
            Assert.Equal({"1 - Head Office", "2 - Branch Two"}, frm.BranchList.Items.Cast(Of String)())
            ' Only the session branch, "1", starts ticked; the other branch is listed but left
            ' unticked.
            Assert.Equal({"1 - Head Office"}, frm.BranchList.CheckedItems.Cast(Of String)())
            Assert.True(frm.BranchList.Visible AndAlso frm.BranAll.Visible AndAlso frm.BranDefault.Visible)
            ' After the width changes, the test expects the form to be centred again in the
            ' working area, allowing one pixel either way for rounding.
            frm.Width = 600
            Dim area = Screen.FromControl(frm).WorkingArea
            Assert.InRange(frm.Left + frm.Width / 2 - (area.Left + area.Width / 2), -1, 1)
        End Using
    End Sub

    <Fact>
    Public Sub ShowFillsGridAndSavesDateRange()
        Using frm = OpenScreen()
            ' Ticking both branches makes the totals cover all the sample data.
            frm.BranAll.PerformClick()
            ShowDecember(frm)
            Assert.Equal("S.No.", frm.DataGridView1.Columns(0).HeaderText)
            Assert.Equal(1, frm.DataGridView1.Rows(0).Cells(0).Value)
            ' The net figure is purchased minus returned: 16 - 2 = 14, followed by the last rate,
            ' 5.5.
            Assert.Equal("16 2 14 5.5", Totals(frm, "I001"))
            ' Show saves the range in the yyyy-MM-dd query format; RuleTests writes files in this
            ' same form to check that the screen reads them back on opening.
            Assert.Equal("2026-12-01", File.ReadAllText(Path.Combine(sStartupPath, "parameters", "datefm.txt")))
            Assert.Equal("2026-12-31", File.ReadAllText(Path.Combine(sStartupPath, "parameters", "dateto.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub PreviewOpensReportOfGrid()
        Using frm = OpenScreen()
            frm.BranAll.PerformClick()
            ShowDecember(frm)
            Dim shown As Form = Nothing
            ' The preview must be closed from the timer, because the test expects PerformClick to
            ' return only after the dialog has closed.
            OnDialog(AddressOf frm.cmdPrvw.PerformClick, Sub(f)
                                                             shown = f
                                                             f.Close()
                                                         End Sub)
            Assert.IsType(Of ShowHTMLRpt)(shown)
            ' ConvertToHtmlFile is private, so it is called through reflection; the period in its
            ' output uses the dd/MM/yyyy display format.
            Dim html = frm.GetType().GetMethod("ConvertToHtmlFile", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, Nothing)
            Assert.Contains("<h1>Sample Company Ltd", html)
            Assert.Contains("For the Period : 01/12/2026 - 31/12/2026", html)
            Assert.Contains(">Steel Bolt<", html)
        End Using
    End Sub

    <Fact>
    Public Sub ItemLookupFillsItemCode()
        Using frm = OpenScreen()
            ' PickSecond selects row index 1 of the lookup, the second code in code order.
            PickSecond(AddressOf frm.h_itemcode.PerformClick)
            Assert.Equal("I002", frm.itemcode.Text)
        End Using
    End Sub

    <Fact>
    Public Sub PartyLookupOnF2FillsPartyId()
        Using frm = OpenScreen()
            ' OnKeyDown is protected, so reflection raises F2 on the party field directly, without
            ' needing focus.
            Dim onKeyDown = GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance)
            PickSecond(Sub() onKeyDown.Invoke(frm.acctcode, {New KeyEventArgs(Keys.F2)}))
            Assert.Equal("P002", frm.acctcode.Text)
        End Using
    End Sub

    <Fact>
    Public Sub BranchButtonsTickAllOrDefault()
        Using frm = OpenScreen()
            frm.BranAll.PerformClick()
            Assert.Equal(2, frm.BranchList.CheckedItems.Count)
            ' BranDefault goes back to ticking only the session branch.
            frm.BranDefault.PerformClick()
            Assert.Equal({"1 - Head Office"}, frm.BranchList.CheckedItems.Cast(Of String)())
        End Using
    End Sub

    <Fact>
    Public Sub EnterMovesToNextField()
        'keys go through the screen's own modal loop, to the window that the window manager activated
        Using frm = OpenScreen(show:=False), timer As New Timer With {.Interval = 300}
            Dim steps = 0, reached As New List(Of Control)
            AddHandler timer.Tick, Sub()
                                       steps += 1
                                       If steps = 1 Then frm.Activate()
                                       If steps = 2 Then frm.ActiveControl = frm.itemcode
                                       ' The controls are recorded on ticks 4 and 5, after the
                                       ' Enter sent on ticks 3 and 4 has been handled, so the
                                       ' focus is expected to move from itemcode to datefm and
                                       ' then to dateto.
                                       If steps > 3 Then reached.Add(frm.ActiveControl)
                                       If steps = 3 Or steps = 4 Then SendKeys.Send("{ENTER}")
                                       If steps = 5 Then frm.Close()
                                   End Sub
            timer.Start()
            frm.ShowDialog()
            Assert.Equal({frm.datefm, frm.dateto}, reached)
        End Using
    End Sub

    <Fact>
    Public Sub CloseClosesScreen()
        Dim frm = OpenScreen()
        frm.cmdExt.PerformClick()
        ' No Using block is needed, because the test expects Close to dispose the form.
        Assert.True(frm.IsDisposed)
    End Sub
End Class
