Imports Xunit

''' <summary>cpi_FrmImportPlan: own budget plans and collection sub-accounts of a year into codPlanCode.</summary>
Public Class PlanTests

    ''' <summary>Clears the year, then gives it own budget plans and collection sub-accounts.</summary>
    Private Shared Sub MakeYear(ByVal year As Integer)
        ' This clears the year's local plan codes and its rows in each central table; each list
        ' entry completes DELETE FROM table WHERE column = $1.
        Exec(Local, "DELETE FROM codPlanCode WHERE codCodeVer = $1", year)
        For Each table In {"MCTMBudget WHERE MH_FiscalYear", "MCTNSubproj WHERE MJ_FiscalYear", "mctdsubacnt WHERE mm_datayear", "mctmaccsetup WHERE m7_fiscalyear"}
            Exec(Central, "DELETE FROM " & table & " = $1", year)
        Next
        ' The grid does not list the 57010000000000 row; the other two show as 31201 and 31301.
        Exec(Central, "INSERT INTO MCTMBudget VALUES ($1, '57011200000000', '一般行政', 3, 'E', 57, '01', '12', '00'), " &
            "($1, '57011301000000', '業務推展', 3, 'E', 57, '01', '13', '01'), ($1, '57010000000000', '總計', 3, 'E', 57, '01', '00', '00')", year)
        ' Sub-project '01' under 57011200000000 shows as 3120101, and its '01','01' child as
        ' 312010101.
        Exec(Central, "INSERT INTO MCTNSubproj VALUES ($1, 3, '57011200000000', '01', '', '基本行政'), ($1, 3, '57011200000000', '01', '01', '細項')", year)
        ' In the collection grid, A01's two '1' flags give abated kind 2, A02's '1','0' give 1 and
        ' A03's NULLs give 0.
        Exec(Central, "INSERT INTO mctmaccsetup VALUES ('A01', '221200', $1, '1', '1'), ('A02', '221200', $1, '1', '0'), ('A03', '221200', $1, NULL, NULL)", year)
        ' Only the four 221200 lines show; the A01 line under 221100 is left out.
        Exec(Central, "INSERT INTO mctdsubacnt VALUES ('A01', '221200', $1, '01', '', '', '', '保證金'), ('A01', '221200', $1, '01', '02', '', '', '押標金'), " &
            "('A02', '221200', $1, '02', '', '', '', '代收款'), ('A03', '221200', $1, '03', '', '', '', '其他'), ('A01', '221100', $1, '09', '', '', '', '他科目')", year)
    End Sub

    Private Shared Function Show(ByVal year As Integer, ByVal kind As String) As WebUser
        Dim user As New WebUser
        user.SignIn("cpi_FrmImportPlan.aspx", year)
        ' DDLType picks the listing: 0 for own budget plans, 1 for collection sub-accounts.
        user.Press("BtnShow", New Dictionary(Of String, String) From {{"DDLType", kind}})
        Return user
    End Function

    Private Shared Function Saved(ByVal year As Integer) As List(Of Object())
        Return Rows(Local, "SELECT plnPlanCode, plnLevel, plnLevelEnd, plnAliasNo, plnAliasNo1, plnAbatedKind, plnCreateDate, plnStopFlag " &
            "FROM codPlanCode WHERE codCodeVer = $1 ORDER BY 1", year)
    End Function

    <Fact>
    Public Sub ImportsOwnBudgetPlansAndSubProjects()
        MakeYear(161)
        Dim user = Show(161, "0")
        Dim grid = user.GridRows()
        ' Rows are ordered as text, so 312010101 comes before 31301.
        Assert.Equal({"31201", "3120101", "312010101", "31301"}, grid.Select(Function(r) r(2)).ToArray())
        ' The indent is one full-width space fewer than the level: level 2 gets one space, level 5
        ' gets four.
        Assert.Equal({"　一般行政", "　　　基本行政", "　　　　細項", "　　業務推展"}, grid.Select(Function(r) r(3)).ToArray())
        Assert.Equal({"2", "4", "5", "3"}, grid.Select(Function(r) r(4)).ToArray())

        user.Press("BtnImport", New Dictionary(Of String, String)({user.Tick(grid, 2, "31201"), user.Tick(grid, 2, "3120101")}))

        Assert.Contains("成功匯入 2 筆資料。", user.Html)
        Dim plans = Saved(161)
        ' 31201 is saved with level end 3 and no second alias or abated kind, and its create date
        ' is stored as the text 161/01/01.
        Assert.Equal({"31201", CShort(2), CShort(3), "57011200000000", DBNull.Value, DBNull.Value, "161/01/01", "0"}, plans(0))
        ' The sub-project keeps its '01' as plnAliasNo1 and gets level end 99.
        Assert.Equal({"3120101", CShort(4), CShort(99), "57011200000000", "01", DBNull.Value, "161/01/01", "0"}, plans(1))
    End Sub

    <Fact>
    Public Sub ImportsCollectionSubAccountsWithAbatedKinds()
        MakeYear(162)
        Dim user = Show(162, "1")
        Dim grid = user.GridRows()
        ' The query orders by the first sub-account number only.
        grid = grid.OrderBy(Function(r) r(2)).ToList()
        Assert.Equal({"401", "40102", "402", "403"}, grid.Select(Function(r) r(2)).ToArray())
        ' 40102 sits one level below 401; the other sub-accounts are level 2.
        Assert.Equal({"2", "3", "2", "2"}, grid.Select(Function(r) r(4)).ToArray())
        Assert.Equal({"2", "2", "1", "0"}, grid.Select(Function(r) r(10)).ToArray())

        ' This ticks every row of the reordered grid in a single post.
        user.Press("BtnImport", New Dictionary(Of String, String)(grid.Select(Function(r) user.Tick(grid, 2, r(2)))))

        Assert.Contains("成功匯入 4 筆資料。", user.Html)
        Dim plans = Saved(162)
        Assert.Equal({"401", "40102", "402", "403"}, plans.Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal({"2", "2", "1", "0"}, plans.Select(Function(r) CStr(r(5))).ToArray())
        ' Only 401 gets level end 2; the other three get 99.
        Assert.Equal({CShort(2), CShort(99), CShort(99), CShort(99)}, plans.Select(Function(r) CShort(r(2))).ToArray())
    End Sub

    <Fact>
    Public Sub ImportedPlanIsDisabled()
        MakeYear(163)
        ' 31301 is already saved for the year, so its row should show disabled while 31201 stays
        ' tickable.
        Exec(Local, "INSERT INTO codPlanCode (codCodeVer, plnPlanCode) VALUES (163, '31301')")
        Dim grid = Show(163, "0").GridRows()
        Assert.Contains("disabled", grid.Single(Function(r) r(2) = "31301")(0))
        Assert.DoesNotContain("disabled", grid.Single(Function(r) r(2) = "31201")(0))
    End Sub
End Class
