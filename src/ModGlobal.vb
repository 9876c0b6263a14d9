'Session values that the menu program sets after login, and the shared data and help routines
Public Module ModGlobal
    Public sComponentPath As String, sStartupPath As String
    Public sMenudesc As String, sCompName As String, sUserId As String, sAccess As String
    Public sBranCode As String, sbranlist As String, snoofbranches As Integer
    Public sDtQuery As String, sDTDefaultFMT As String
    Public dsnCompType As String, dsnCompStr As String
    Public mdatefm As Date, mdateto As Date
    Public dtbranches As DataTable

    'Runs mQuery on the connection mDsnStr; the rows come back numbered from 1 in the first column, ROWID
    Public Function getdataseq(ByVal mDsnType As String, ByVal mDsnStr As String, ByVal mQuery As String) As DataTable
        Dim dt As New DataTable
        With dt.Columns.Add("ROWID", GetType(Integer))
            .AutoIncrement = True
            .AutoIncrementSeed = 1
        End With
        Using con As New SqlConnection(mDsnStr), da As New SqlDataAdapter(mQuery, con)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    'Lists the rows of mHelpId; returns column mField of the row picked, or mDefault when none is picked
    Public Function HelpShow(ByVal mHelpId As String, ByVal mFormName As String, ByVal mDefault As String, ByVal mField As String, ByVal mBranCode As String, ByVal mFilter As String) As String
        Dim frmHelp As New HelpList, mQuery As String = ""
        Select Case mHelpId
            Case "itemcode"
                mQuery = "select itemcode,itemdesc from icitems order by itemcode"
            Case "acctcode"
                mQuery = "select acctcode,acctname from acmast order by acctcode"
        End Select
        frmHelp.DataGridView1.DataSource = getdataseq(dsnCompType, dsnCompStr, mQuery)
        HelpShow = mDefault
        If frmHelp.ShowDialog() = DialogResult.OK Then
            HelpShow = frmHelp.DataGridView1.CurrentRow.Cells(mField).Value
        End If
        frmHelp.Dispose()
    End Function
End Module
