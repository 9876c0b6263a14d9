'Example host: does the part of the application's menu program that the Item wise Purchases
'component needs after login (session values, branch list, date range) and runs the screen
Public Module Menu
    Sub Main()
        Login(ConfigurationManager.AppSettings, Application.StartupPath)
        Application.Run(New POPurcItmw)
    End Sub

    'Sets the session values from the settings and loads the branch master
    Public Sub Login(settings As NameValueCollection, startupPath As String)
        dsnCompType = "MSSQL"
        dsnCompStr = settings("connection")
        sCompName = settings("company")
        sUserId = settings("user")
        sBranCode = settings("branch")
        sAccess = settings("access")
        sMenudesc = settings("menutext")
        sDtQuery = "yyyy-MM-dd"
        sDTDefaultFMT = "dd/MM/yyyy"
        sStartupPath = startupPath
        sComponentPath = Path.GetDirectoryName(GetType(POPurcItmw).Assembly.Location)
        Directory.CreateDirectory(sStartupPath & "\parameters")
        mdatefm = New Date(Today.Year, Today.Month, 1)
        mdateto = Today
        dtbranches = getdataseq(dsnCompType, dsnCompStr, "select brancode,brandesc from branmast order by brancode")
        snoofbranches = dtbranches.Rows.Count
    End Sub
End Module
