'The rules and messages that the jobs rest on, against the sample data
Public Class RuleTests
    <Fact>
    Public Sub OpenTakesSavedDatesAndHidesSingleBranch()
        ' The parameters folder is created inside a fresh folder, and Parent gives that folder as
        ' the startup path Login expects.
        Dim startup = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName(), "parameters")).Parent.FullName
        File.WriteAllText(Path.Combine(startup, "parameters", "datefm.txt"), "2026-11-01")
        File.WriteAllText(Path.Combine(startup, "parameters", "dateto.txt"), "2026-11-30")
        Using frm = OpenScreen(startup, show:=False)
            ' The branch data changes after Login but before Show, so the test expects the screen
            ' to read dtbranches and snoofbranches only when it is shown; with one branch, the
            ' list and both buttons are hidden.
            dtbranches.Rows.RemoveAt(1)
            snoofbranches = 1
            frm.Show()
            Assert.Equal(#11/1/2026#, frm.datefm.Value)
            Assert.Equal(#11/30/2026#, frm.dateto.Value)
            Assert.False(frm.BranchList.Visible Or frm.BranAll.Visible Or frm.BranDefault.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ShowLeavesOutCancelledAndOutOfRangeAndTakesHighestVoucherRate()
        Using frm = OpenScreen()
            frm.BranAll.PerformClick()
            ShowDecember(frm)
            'I002: November's PUR 1 (3 at 25) is out of range; the last rate is PUR 2's, the highest PUR voucher
            Assert.Equal("4 0 4 20", Totals(frm, "I002"))
            'I003 has only a cancelled voucher; I001's cancelled PUR 5 (50 at 9) counts neither in qty nor rate
            Assert.Null(Totals(frm, "I003"))
            Assert.Equal("16 2 14 5.5", Totals(frm, "I001"))
        End Using
    End Sub

    <Fact>
    Public Sub ShowKeepsToTickedBranchesPartyAndItem()
        Using frm = OpenScreen()
            ' With only branch 2 ticked, I001 totals 6 purchased and nothing returned, and I002
            ' does not appear at all.
            frm.BranchList.SetItemChecked(0, False)
            frm.BranchList.SetItemChecked(1, True)
            ShowDecember(frm)
            Assert.Equal("6 0 6 5.5", Totals(frm, "I001"))
            Assert.Null(Totals(frm, "I002"))
            frm.BranAll.PerformClick()
            frm.acctcode.Text = "P001"
            ShowDecember(frm)
            ' With both branches ticked but only party P001, I001 comes to 10 purchased and 2
            ' returned, so 8 net.
            Assert.Equal("10 2 8 5.5", Totals(frm, "I001"))
            Assert.Equal("4 0 4 20", Totals(frm, "I002"))
            frm.acctcode.Text = ""
            frm.itemcode.Text = "I002"
            ShowDecember(frm)
            Assert.Equal(1, frm.DataGridView1.RowCount)
            Assert.Equal("4 0 4 20", Totals(frm, "I002"))
        End Using
    End Sub

    <Fact>
    Public Sub MessagesWhenNoBranchNoRecordOrNoData()
        Using frm = OpenScreen()
            frm.BranchList.SetItemChecked(0, False)
            ' Unticking the only ticked branch leaves no branch selected, which the screen rejects
            ' before it queries.
            Assert.Equal("Invalid Branch Selection!", MessageOf(Sub() ShowDecember(frm)))
            frm.BranAll.PerformClick()
            frm.itemcode.Text = "NONE"
            Assert.Equal("No record could be extracted, please check criteria!", MessageOf(Sub() ShowDecember(frm)))
            ' After the empty result, Preview shows its own message instead of opening the report.
            Assert.Equal("Data not exist for selected criteria", MessageOf(AddressOf frm.cmdPrvw.PerformClick))
        End Using
    End Sub

    <Fact>
    Public Sub LookupClosedWithoutPickKeepsValue()
        Using frm = OpenScreen()
            frm.itemcode.Text = "I003"
            ' Closing the list without Select leaves HelpShow returning its default, and the field
            ' keeps its earlier value, I003.
            OnDialog(AddressOf frm.h_itemcode.PerformClick, Sub(f) f.Close())
            Assert.Equal("I003", frm.itemcode.Text)
        End Using
    End Sub
End Class
