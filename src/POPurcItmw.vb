Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text
Imports MySql.Data.MySqlClient
Imports System.Reflection

Public Class POPurcItmw

    Dim ActiInit As Integer = 0
    
    Dim misErrors As VariantType
    Dim mQuery As String
    Dim mErrMessage As String
    Dim AlowAdd As Boolean
    Dim AlowEdt As Boolean
    Dim AlowDel As Boolean
    Dim AlowPrnt As Boolean
    ''' <summary>
    ''' Holds the result of the last report query; the grid is bound to its DefaultView, so the grid
    ''' and the HTML export both read this table until the next run replaces it.
    ''' </summary>
    Private dtTable As DataTable
    ''' <summary>
    ''' Turns Enter into Tab for text boxes, combo boxes and date pickers, so Enter moves focus to
    ''' the next field; returning True stops the Enter from reaching the control.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Dim keyCode As System.Windows.Forms.Keys = CType(msg.WParam.ToInt32(), System.Windows.Forms.Keys)
        Select Case keyCode
            Case Keys.Enter
                ' The test uses the exact runtime type name, so a control derived from TextBox
                ' under another class name does not match and keeps normal Enter handling.
                Dim controlType As String = Me.ActiveControl.GetType().Name.ToUpper()
                If controlType = "TextBox".ToUpper() Then
                    System.Windows.Forms.SendKeys.Send("{tab}")
                    Return True
                ElseIf controlType = "ComboBox".ToUpper() Then
                    System.Windows.Forms.SendKeys.Send("{tab}")
                    Return True
                ElseIf controlType = "DateTimePicker".ToUpper() Then
                    System.Windows.Forms.SendKeys.Send("{tab}")
                    Return True
                End If
            Case Else
        End Select
        ' Every other key, including Enter on buttons or the grid, gets the default form handling.
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Centres the form on the working area of its current screen after every resize; for a
    ''' 1920x1040 area at 0,0 and an 800x600 form, Top becomes 220 and Left 560.
    ''' </summary>
    Private Sub POPurcItmw_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Dim NewLeft As Integer, NewTop As Integer
        Dim rcScreen As Rectangle = Screen.FromControl(Me).WorkingArea
        NewTop = rcScreen.Top + CInt(rcScreen.Height / 2 - Me.Height / 2)
        NewLeft = rcScreen.Left + CInt(rcScreen.Width / 2 - Me.Width / 2)
        Top = NewTop
        Left = NewLeft
    End Sub

    ''' <summary>
    ''' Sets the title bar, reads the access flags, restores the last report dates and fills the
    ''' branch list before the form is shown.
    ''' </summary>
    Private Sub POPurcItmw_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim RelVer As String = "", mAppln As String
        mAppln = Me.GetType.Assembly.GetName.Name
        mAppln = mAppln + ".dll"
        ' The release number comes from the file version of the DLL in sComponentPath named after
        ' this assembly; if that file is absent, the title shows an empty release.
        If File.Exists(sComponentPath + "\" + mAppln) Then
            Dim versionInfo = FileVersionInfo.GetVersionInfo(sComponentPath + "\" + mAppln)
            RelVer = versionInfo.FileVersion
        End If


        Me.Text = sMenudesc & " @ " & sCompName & " (" & sUserId & ") Rel. " & RelVer
        ' Each of the first four characters of sAccess is a yes/no flag; "1101" allows add, edit
        ' and print but not delete, and a shorter string leaves the missing flags False.
        AlowAdd = Mid(sAccess, 1, 1) = "1"
        AlowEdt = Mid(sAccess, 2, 1) = "1"
        AlowDel = Mid(sAccess, 3, 1) = "1"
        AlowPrnt = Mid(sAccess, 4, 1) = "1"
        ' Read errors on the saved date files are ignored, so mdatefm and mdateto keep whatever
        ' values they already held.
        On Error Resume Next
        If File.Exists(sStartupPath & "\parameters\datefm.txt") Then
            mdatefm = File.ReadAllText(sStartupPath & "\parameters\datefm.txt")
        End If
        If File.Exists(sStartupPath & "\parameters\dateto.txt") Then
            mdateto = File.ReadAllText(sStartupPath & "\parameters\dateto.txt")
        End If
        On Error GoTo 0
        datefm.Value = mdatefm
        dateto.Value = mdateto
        BranchList.Enabled = True
        Dim i As Integer
        BranchList.Items.Clear()
        ' Items are written as "code - description" in dtbranches row order, so item index i
        ' matches row i; only the user's current branch starts checked.
        With dtbranches
            For i = 0 To .Rows.Count - 1
                BranchList.Items.Add(.Rows(i).Item("brancode") & " - " & .Rows(i).Item("brandesc"))
                If .Rows(i).Item("brancode") = sBranCode Then
                    BranchList.SetItemCheckState(i, CheckState.Checked)
                End If
            Next
        End With
        ' With a single branch, the list and its two buttons are hidden, and the one pre-checked
        ' branch is used silently.
        BranchList.Visible = snoofbranches > 1
        BranAll.Visible = snoofbranches > 1
        BranDefault.Visible = snoofbranches > 1
    End Sub

    ''' <summary>
    ''' HelpShow opens the item lookup seeded with the current text, and its return value replaces
    ''' the field.
    ''' </summary>
    Private Sub h_itemcode_Click(sender As Object, e As EventArgs) Handles h_itemcode.Click
        itemcode.Text = HelpShow("itemcode", Me.Name, itemcode.Text, "itemcode", sBranCode, "")
        itemcode.Focus()
    End Sub

    Private Sub h_acctcode_Click(sender As Object, e As EventArgs) Handles h_acctcode.Click
        acctcode.Text = HelpShow("acctcode", Me.Name, acctcode.Text, "acctcode", sBranCode, "")
        acctcode.Focus()
    End Sub

    ''' <summary>
    ''' F2 opens the same lookup as the help button beside the field.
    ''' </summary>
    Private Sub itemcode_KeyDown(sender As Object, e As KeyEventArgs) Handles itemcode.KeyDown
        If e.KeyCode = Keys.F2 Then
            itemcode.Text = HelpShow("itemcode", Me.Name, itemcode.Text, "itemcode", sBranCode, "")
            itemcode.Focus()
        End If
    End Sub

    Private Sub acctcode_KeyDown(sender As Object, e As KeyEventArgs) Handles acctcode.KeyDown
        If e.KeyCode = Keys.F2 Then
            acctcode.Text = HelpShow("acctcode", Me.Name, acctcode.Text, "acctcode", sBranCode, "")
            acctcode.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Checks every branch; ClearSelected only removes the highlight and leaves check states alone.
    ''' </summary>
    Private Sub BranAll_Click(sender As Object, e As System.EventArgs) Handles BranAll.Click
        Dim x As Integer
        BranchList.ClearSelected()
        For x = 0 To BranchList.Items.Count - 1
            BranchList.SetItemCheckState(x, CheckState.Checked)
        Next
    End Sub
    ''' <summary>
    ''' Leaves only the branches whose item text starts with a character whose Val equals sBranCode
    ''' checked, and unchecks the rest.
    ''' </summary>
    Private Sub BranDefault_Click(sender As Object, e As System.EventArgs) Handles BranDefault.Click
        Dim x As Integer
        BranchList.ClearSelected()
        For x = 0 To BranchList.Items.Count - 1
            BranchList.SelectedItem = x
            If Val(Microsoft.VisualBasic.Left(UCase(BranchList.Items.Item(x).ToString), 1)) = sBranCode Then
                BranchList.SetItemCheckState(x, CheckState.Checked)
            Else
                BranchList.SetItemCheckState(x, CheckState.Unchecked)
            End If
        Next
    End Sub

    Private Sub cmdShowReport_Click(sender As Object, e As EventArgs) Handles cmdShowReport.Click
        Dim x As Object
        ' The picked dates are saved to the parameter files in sDtQuery format, so the next Load
        ' restores them; write errors are ignored.
        mdatefm = datefm.Value
        mdateto = dateto.Value
        On Error Resume Next
        File.WriteAllText(sStartupPath & "\parameters\datefm.txt", Format(mdatefm, sDtQuery))
        File.WriteAllText(sStartupPath & "\parameters\dateto.txt", Format(mdateto, sDtQuery))
        On Error GoTo 0
        ' Builds a comma list from the first character of each checked item; checking "1 - ..."
        ' and "3 - ..." gives 1,3, which goes unquoted into the IN clause.
        sbranlist = ""
        For Each x In BranchList.CheckedItems
            If Len(Trim(sbranlist)) <> 0 Then
                sbranlist = sbranlist & ","
            End If
            sbranlist = sbranlist & (Microsoft.VisualBasic.Left(UCase(x.ToString), 1))
        Next
        ' At least one branch must be checked before any query runs.
        If Len(Trim(sbranlist)) <= 0 Then
            MsgBox("Invalid Branch Selection!")
            Exit Sub
        End If
        misErrors = Nothing
        If misErrors > 0 Then
            Exit Sub
        End If

        Me.Cursor = System.Windows.Forms.Cursors.Arrow
        ' The per-item result has columns itemcode, itemdesc, purqty, prtqty, netpur and
        ' lastpurrate, built from a union of purchase and return totals.
        mQuery = "select dt.itemcode,y.itemdesc,"
        mQuery = mQuery & "sum(isnull(dt.purqty,0)) as purqty,sum(isnull(dt.prtqty,0)) as prtqty,"
        mQuery = mQuery & "sum(isnull(dt.netpur,0)) as netpur,"
        ' The last purchase rate is the rate on a non-cancelled PUR row for the item with the
        ' highest vochno; it ignores the date range, branch and account filters, and top 1 keeps
        ' one row when several share that vochno.
        mQuery = mQuery & "(select top 1 isnull(x.rate,0) as lastpurrate from ictran x "
        mQuery = mQuery & "where isnull(x.iscancel,0)<=0 and x.vochtype='PUR' and x.itemcode=dt.itemcode "
        mQuery = mQuery & "and x.vochno=(select max(z.vochno) from ictran z where isnull(z.iscancel,0)<=0 and z.vochtype='PUR' and z.itemcode=dt.itemcode"
        mQuery = mQuery & ")"
        mQuery = mQuery & ") as lastpurrate "
        mQuery = mQuery & "from ("
        ' Purchase branch: each PUR quantity counts as purchased and as positive net, with returns
        ' set to 0.
        mQuery = mQuery & "select a.itemcode,sum(isnull(a.qty,0)) as purqty,0 as prtqty,sum(isnull(a.qty,0)) as netpur "
        ' glmast is left-joined only so the account filter can test b.corrcode; without an account
        ' code the join does not affect which rows are summed.
        mQuery = mQuery & "from (ictran a left join glmast b on b.brancode=a.brancode and b.vochtype=a.vochtype and b.vochno=a.vochno) "
        ' A null iscancel counts as not cancelled, because isnull turns it into 0.
        mQuery = mQuery & "where isnull(a.iscancel,0)<=0 and a.vochtype='PUR' "
        ' between includes both end dates, formatted with sDtQuery like the saved parameter files.
        mQuery = mQuery & "and a.vochdate between '" & Format(mdatefm, sDtQuery) & "' and " & "'" & Format(mdateto, sDtQuery) & "' "
        If Len(Trim(sbranlist)) > 0 Then
            mQuery = mQuery & "and a.brancode in(" & sbranlist & ") "
        End If
        If Len(Trim(itemcode.Text)) <> 0 Then
            ' Doubling single quotes keeps the code inside the SQL literal; AB'C becomes 'AB''C'.
            mQuery = mQuery & "and a.itemcode='" & itemcode.Text.Replace("'", "''") & "' "
        End If
        If Len(Trim(acctcode.Text)) <> 0 Then
            mQuery = mQuery & "and b.corrcode='" & acctcode.Text.Replace("'", "''") & "' "
        End If
        mQuery = mQuery & "group by a.itemcode "
        mQuery = mQuery & "union all "
        ' Return branch: each PRT quantity counts as returned and as negative net; the column
        ' positions line up with the purchase branch's names, since union all takes names from the
        ' first select.
        mQuery = mQuery & "select a.itemcode,0,sum(isnull(a.qty,0)),sum(isnull(a.qty*-1,0)) "
        mQuery = mQuery & "from (ictran a left join glmast b on b.brancode=a.brancode and b.vochtype=a.vochtype and b.vochno=a.vochno) "
        mQuery = mQuery & "where isnull(a.iscancel,0)<=0 and a.vochtype='PRT' "
        mQuery = mQuery & "and a.vochdate between '" & Format(mdatefm, sDtQuery) & "' and " & "'" & Format(mdateto, sDtQuery) & "' "
        If Len(Trim(sbranlist)) > 0 Then
            mQuery = mQuery & "and a.brancode in(" & sbranlist & ") "
        End If
        If Len(Trim(itemcode.Text)) <> 0 Then
            mQuery = mQuery & "and a.itemcode='" & itemcode.Text.Replace("'", "''") & "'  "
        End If
        If Len(Trim(acctcode.Text)) <> 0 Then
            mQuery = mQuery & "and b.corrcode='" & acctcode.Text.Replace("'", "''") & "' "
        End If
        mQuery = mQuery & "group by a.itemcode "
        ' The outer query sums both branches per item; 10 purchased and 3 returned give the rows
        ' (10,0,10) and (0,3,-3), which total to 10, 3 and 7.
        mQuery = mQuery & ") dt "
        mQuery = mQuery & "left join icitems y on y.itemcode=dt.itemcode "
        mQuery = mQuery & "group by dt.itemcode,y.itemdesc "

        ' getdataseq runs the query on the company connection given by dsnCompType and dsnCompStr.
        dtTable = getdataseq(dsnCompType, dsnCompStr, mQuery)
        DataGridView1.DataSource = dtTable.DefaultView

        DataGridView1.SelectionMode = DataGridViewSelectionMode.CellSelect
        DataGridView1.ReadOnly = True
        With DataGridView1
            ' Headers, widths and alignment are assigned by column position, so changing the
            ' select order changes which header each value gets.
            .Columns(0).HeaderText = "S.No."
            .Columns(0).Width = 50
            .Columns(0).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            .Columns(1).HeaderText = "ItemCode"
            .Columns(1).Width = 80
            .Columns(2).HeaderText = "ItemDescription"
            .Columns(2).Width = 200
            .Columns(3).HeaderText = "Purchase_Qty"
            .Columns(3).Width = 90
            .Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            .Columns(4).HeaderText = "P-Returns"
            .Columns(4).Width = 90
            .Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            .Columns(5).HeaderText = "Net-Purchases"
            .Columns(5).Width = 90
            .Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            .Columns(6).HeaderText = "Last PurchaseRate"
            .Columns(6).Width = 90
            .Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End With
        Me.Cursor = System.Windows.Forms.Cursors.Default
        ' An empty result keeps the preview button in its current state and only shows a message.
        If DataGridView1.RowCount <= 0 Then
            MsgBox("No record could be extracted, please check criteria!")
            Exit Sub
        End If
        If DataGridView1.RowCount > 0 Then
            cmdPrvw.Enabled = True
        Else
            cmdPrvw.Enabled = False
        End If
    End Sub
    Private Sub cmdPrvw_Click(sender As Object, e As EventArgs)
        RefrPrnt(1)
    End Sub
    ''' <summary>
    ''' The preview button's click goes through here and calls RefrPrnt with 2.
    ''' </summary>
    Private Sub cmdPrnt_Click(sender As Object, e As EventArgs) Handles cmdPrvw.Click
        RefrPrnt(2)
    End Sub
    ''' <summary>
    ''' Rebuilds the report from the grid as HTML and shows it in a modal ShowHTMLRpt window.
    ''' </summary>
    Private Sub RefrPrnt(destout As Integer)
        misErrors = Nothing
        If misErrors > 0 Then
            Exit Sub
        End If
        If DataGridView1.Rows.Count <= 0 Then
            Me.Cursor = System.Windows.Forms.Cursors.Default
            MsgBox("Data not exist for selected criteria")
            Exit Sub
        End If
        ' Destinations 1 and 2 lead to the same HTML view; any other value does nothing after the
        ' row check.
        If destout = 1 Or destout = 2 Then
            Me.Cursor = System.Windows.Forms.Cursors.Default
            Dim body As String = ConvertToHtmlFile()
            Me.Cursor = System.Windows.Forms.Cursors.Default
            Dim frmShow As New ShowHTMLRpt
            With frmShow
                .WebBrowser1.DocumentText = body
                .ShowDialog()
            End With
        End If
    End Sub

    ''' <summary>
    ''' Builds the report as one HTML string from the grid's current rows, with a company title, the
    ''' period and a bordered table.
    ''' </summary>
    Private Function ConvertToHtmlFile() As String
        Dim htmlTable As StringBuilder = New StringBuilder()
        Dim i As Integer, x As Integer
        htmlTable.Append("<html xmlns='http://www.w3.org/1999/xhtml'>")
        htmlTable.Append("<head>")
        htmlTable.Append("<title>")
        htmlTable.Append("</title>")
        htmlTable.Append("<style>")
        htmlTable.Append("p.ex1 {")
        htmlTable.Append("padding-bottom: 25px;")
        htmlTable.Append("}")
        htmlTable.Append("</style>")
        htmlTable.Append("</head>")
        htmlTable.Append("<body>")
        htmlTable.Append("<br />")
        htmlTable.Append("<center><h1>" & sCompName & "</center></h1>")
        htmlTable.Append("<center><h3>Item wise Purchases</center></h3>")
        ' The period uses sDTDefaultFMT for display, not the sDtQuery format used in the SQL.
        htmlTable.Append("<center><h3>For the Period : " & Format(datefm.Value, sDTDefaultFMT) & " - " & Format(dateto.Value, sDTDefaultFMT) & "</center></h3>")
        htmlTable.Append("<br />")
        Dim allowColumns As String = "ROWID,ITEMCODE,ITEMDESC,PURQTY,PRTQTY,NETPUR,LASTPURRATE"
        Dim NumericColumns As String = "ROWID,PURQTY,PRTQTY,NETPUR,LASTPURRATE"
        htmlTable.Append("<p class='ex1'>")
        htmlTable.Append("<table width='100%' align='center' border='1px' cellpadding='5' cellspacing='0' ")
        htmlTable.Append("style='border: solid 1px blue; font-size: x-small;'>")
        htmlTable.Append("<tr align='center' valign='top'>")
        For i = 0 To DataGridView1.Columns.Count - 1
            ' Contains is a substring test on the comma list, so a column is kept when its
            ' uppercased name appears anywhere in allowColumns.
            If allowColumns.Contains(DataGridView1.Columns(i).Name.ToUpper()) Then
                htmlTable.Append("<td align='center' valign='top' style='border: solid 1px blue;'>")
                htmlTable.Append(DataGridView1.Columns(i).HeaderText)
                htmlTable.Append("</td>")
            End If
        Next
        htmlTable.Append("</tr>")
        For i = 0 To DataGridView1.Rows.Count - 1
            htmlTable.Append("<tr align='left' valign='top'>")
            For x = 0 To DataGridView1.Columns.Count - 1
                If allowColumns.Contains(DataGridView1.Columns(x).Name.ToUpper()) Then
                    ' Numeric columns are right-aligned; null or blank cells become a non-breaking
                    ' space so empty cells still draw their borders.
                    If NumericColumns.Contains(DataGridView1.Columns(x).Name.ToUpper()) Then
                        htmlTable.Append("<td align='right' valign='top' style='border: solid 1px blue;'>")
                        If IsDBNull(DataGridView1.Rows(i).Cells(x).Value) Then
                            htmlTable.Append("&nbsp")
                        Else
                            If Len(Trim(DataGridView1.Rows(i).Cells(x).Value)) <= 0 Then
                                htmlTable.Append("&nbsp")
                            Else
                                'For numeric fields
                                If DataGridView1.Columns(x).Name.ToUpper() = "ROWID" Then
                                    ' "#00" always shows at least two digits, so 7 prints as 07.
                                    htmlTable.Append(Format(Val(DataGridView1.Rows(i).Cells(x).Value), "#00"))
                                Else
                                    ' "#,#00.00" groups thousands and keeps two decimals with at
                                    ' least two integer digits: 1234.5 prints as 1,234.50 and 5
                                    ' prints as 05.00.
                                    htmlTable.Append(Format(Val(DataGridView1.Rows(i).Cells(x).Value), "#,#00.00"))
                                End If
                            End If
                        End If
                        htmlTable.Append("</td>")
                    Else
                        htmlTable.Append("<td align='left' valign='top' style='border: solid 1px blue;'>")
                        If IsDBNull(DataGridView1.Rows(i).Cells(x).Value) Then
                            htmlTable.Append("&nbsp")
                        Else
                            If Len(Trim(DataGridView1.Rows(i).Cells(x).Value)) <= 0 Then
                                htmlTable.Append("&nbsp")
                            Else
                                ' Text cells are appended as they are, without HTML encoding.
                                htmlTable.Append(DataGridView1.Rows(i).Cells(x).Value)
                            End If
                        End If
                        htmlTable.Append("</td>")
                    End If
                End If
            Next
            htmlTable.Append("</tr>")
        Next
        htmlTable.Append("</table>")
        htmlTable.Append("</p>")
        htmlTable.Append("</body>")
        htmlTable.Append("</html>")
        Return htmlTable.ToString()
    End Function

    ''' <summary>
    ''' Resets the cursor when the form is disposed.
    ''' </summary>
    Private Sub POPurcItmw_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Me.Cursor = System.Windows.Forms.Cursors.Default
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdExt.Click
        Me.Close()
    End Sub
End Class
