Imports Xunit

''' <summary>FrmImportBudget: central budget lines of a year into bgtBudget.</summary>
Public Class BudgetTests
    ''' <summary>
    ''' String.Format fills {0} with the count the page reports; the tests expect 2, one line per
    ''' plan code that receives money.
    ''' </summary>
    Private Const Imported As String = "總共成功匯入 {0} 筆預算資料。"

    ''' <summary>Clears the year, then gives it two plan codes and central lines for them and one for no plan.</summary>
    Private Shared Sub MakeYear(ByVal year As Integer, ByVal withPlans As Boolean)
        ' Clearing the year in both databases first lets a test rerun over rows an earlier run
        ' left behind, since each test owns its own year number.
        Exec(Local, "DELETE FROM bgtBudget WHERE bgtYear = $1", year)
        Exec(Local, "DELETE FROM codPlanCode WHERE codCodeVer = $1", year)
        Exec(Central, "DELETE FROM BCTDBudgetDetail WHERE BA_FiscalYear = $1", year)
        If withPlans Then
            ' Both plan codes carry alias 57011200000000, and 3120101 also carries sub-number
            ' '01', which the central '01' line below matches.
            Exec(Local, "INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnAliasNo, plnAliasNo1) VALUES " &
                "($1, '31201', 2, '57011200000000', NULL), ($1, '3120101', 4, '57011200000000', '01')", year)
        End If
        ' Worked sum: the 1000 and 500 lines share code, sub-number and object 2003, so they
        ' become one 1500 line. The 9000 line (eighth value '2') and the 8000 line (ninth value
        ' 'R') are left out. The 700 line's code matches no plan.
        Exec(Central, "INSERT INTO BCTDBudgetDetail VALUES " &
            "($1, '5701X1200000000', '', '2003', '1', '1', 1000, '3', 'E'), ($1, '5701X1200000000', '', '2003', '1', '1', 500, '3', 'E'), " &
            "($1, '5701X1200000000', '01', '2006', '1', '2', 2000, '3', 'E'), ($1, '5701X9900000000', '', '2003', '1', '1', 700, '3', 'E'), " &
            "($1, '5701X1200000000', '', '2003', '1', '1', 9000, '2', 'E'), ($1, '5701X1200000000', '', '2003', '1', '1', 8000, '3', 'R')", year)
    End Sub

    Private Shared Function Import(ByVal year As Integer, ByVal overwrite As Boolean) As String
        Dim user As New WebUser
        user.SignIn("FrmImportBudget.aspx", year)
        ' A CheckBox1 value of on ticks the overwrite box, while Nothing posts the form exactly as
        ' the page rendered it.
        Return user.Press("BtnImport", If(overwrite, New Dictionary(Of String, String) From {{"CheckBox1", "on"}}, Nothing))
    End Function

    Private Shared Function Budget(ByVal year As Integer) As List(Of Object())
        Return Rows(Local, "SELECT bgtNo, bgtPlanCode, bgtOutlayCode, bgtMoney, bgtGbaFlag FROM bgtBudget WHERE bgtYear = $1 ORDER BY bgtPlanCode", year)
    End Function

    <Fact>
    Public Sub ImportsSummedLinesThatHavePlanCodes()
        MakeYear(141, True)
        ' This row has no bgtGbaFlag, yet the import still runs without overwrite, so only flagged
        ' rows make the year count as already imported.
        Exec(Local, "INSERT INTO bgtBudget (bgtYear, bgtNo, bgtPlanCode) VALUES (141, 5, '0')")

        Assert.Contains(String.Format(Imported, 2), Import(141, False))

        Dim lines = Rows(Local, "SELECT bgtNo, bgtPlanCode, bgtOutlayYear, bgtOutlayCode, bgtMoney, bgtKind, bgtIndepFlag, PassFlag, " &
            "bgtGbaFlag, bgtDate, PassDTime, bgtMarkUserNo, bgtBgtSourceCode FROM bgtBudget WHERE bgtYear = 141 AND bgtNo <> 5 ORDER BY bgtPlanCode")
        Assert.Equal(2, lines.Count)
        ' The 1500 from the worked sum lands on 31201 with source code 1, and the '01' line lands
        ' on 3120101 with source code 2.
        Assert.Equal({"31201", "2003", 1500D, "1"}, {lines(0)(1), lines(0)(3), lines(0)(4), lines(0)(12)})
        Assert.Equal({"3120101", "2006", 2000D, "2"}, {lines(1)(1), lines(1)(3), lines(1)(4), lines(1)(12)})
        ' New numbers follow the existing bgtNo 5, giving 6 and 7.
        Assert.Equal(New Integer() {6, 7}, lines.Select(Function(r) CInt(r(0))).OrderBy(Function(n) n).ToArray())
        For Each row In lines
            ' bgtMarkUserNo gets E01, the Login_UserNo that WebUser.SignIn posts; the other
            ' columns take the same fixed values on every imported line.
            Assert.Equal({CObj(CShort(141)), "3", "2", "1", "1", #1/1/2052#, #1/1/2052#, "E01"}, {row(2), row(5), row(6), row(7), row(8), row(9), row(10), row(11)})
        Next
    End Sub

    <Fact>
    Public Sub WithoutPlanCodesNothingIsImported()
        MakeYear(142, False)
        ' With no plan codes for the year, the page shows its refusal and writes no line.
        Assert.Contains("請先將計畫科目資料匯入。", Import(142, False))
        Assert.Empty(Budget(142))
    End Sub

    <Fact>
    Public Sub ImportedYearIsKeptWithoutOverwrite()
        MakeYear(143, True)
        ' bgtGbaFlag '1' marks this row as imported, which is what blocks a second import without
        ' overwrite.
        Exec(Local, "INSERT INTO bgtBudget (bgtYear, bgtNo, bgtPlanCode, bgtMoney, bgtGbaFlag) VALUES (143, 1, 'old', 1, '1')")

        Assert.Contains("此年度預算，已存在。如要清除資料並重新匯入，請勾選覆寫現有資料。", Import(143, False))
        Dim lines = Budget(143)
        ' The old row is kept unchanged and nothing is added beside it.
        Assert.Equal("old", CStr(Assert.Single(lines)(1)))
    End Sub

    <Fact>
    Public Sub OverwriteReplacesOnlyImportedRows()
        MakeYear(144, True)
        Exec(Local, "INSERT INTO bgtBudget (bgtYear, bgtNo, bgtPlanCode, bgtMoney, bgtGbaFlag) VALUES " &
            "(144, 1, 'old', 1, '1'), (144, 2, 'own', 1, NULL)")

        ' Overwrite removes only the flagged 'old' row; 'own', whose flag is NULL, stays beside
        ' the two fresh lines.
        Assert.Contains(String.Format(Imported, 2), Import(144, True))
        Assert.Equal({"31201", "3120101", "own"}, Budget(144).Select(Function(r) CStr(r(1))).ToArray())
    End Sub
End Class
