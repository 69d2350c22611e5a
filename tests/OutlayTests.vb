Imports Xunit

''' <summary>FrmImportOutlay: central object codes of a year into codOutlayCode.</summary>
Public Class OutlayTests

    ''' <summary>
    ''' This resets the year's local codes and central objects, then shows the grid. The '2006'
    ''' object ends in 'x' rather than 'c' and is the one inserted row the grid leaves out.
    ''' </summary>
    Private Shared Function ShowYear(ByVal year As Integer) As WebUser
        Exec(Local, "DELETE FROM codOutlayCode WHERE codCodeVer = $1", year)
        Exec(Central, "DELETE FROM MCTNObject WHERE MI_FiscalYear = $1", year)
        Exec(Central, "INSERT INTO MCTNObject VALUES ($1, '2000', '業務費', '20', '00', '', '', 'c'), " &
            "($1, '2003', '教育訓練費', '20', '03', NULL, NULL, 'c'), ($1, '200301', '講習費', '20', '03', '01', '', 'c'), " &
            "($1, '2006', '水電費', '20', '06', '', '', 'x')", year)
        Dim user As New WebUser
        user.SignIn("FrmImportOutlay.aspx", year)
        user.Press("BtnShow")
        Return user
    End Function

    <Fact>
    Public Sub ShowsLevelsAndImportsTickedCodes()
        Dim user = ShowYear(151)
        Dim grid = user.GridRows()
        ' Codes are built from the parts: '20','00','' shows as 20, '20','03',NULL as 2003 and
        ' '20','03','01' as 200301.
        Assert.Equal({"20", "2003", "200301"}, grid.Select(Function(r) r(2)).ToArray())
        ' Each level below the first adds one full-width space before the name.
        Assert.Equal({"業務費", "　教育訓練費", "　　講習費"}, grid.Select(Function(r) r(3)).ToArray())
        Assert.Equal({"1", "2", "3"}, grid.Select(Function(r) r(4)).ToArray())

        ' Tick finds each row's checkbox name through the code in column 2.
        user.Press("BtnImport", New Dictionary(Of String, String)({user.Tick(grid, 2, "20"), user.Tick(grid, 2, "2003")}))

        Assert.Contains("成功匯入 2 筆資料。", user.Html)
        Dim saved = Rows(Local, "SELECT oulOutlayCode, oulLevel, oulLevelEnd, oulStopFlag, oulCreateDate FROM codOutlayCode WHERE codCodeVer = 151 ORDER BY 1")
        Assert.Equal({"20", "2003"}, saved.Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal({CShort(1), CShort(2)}, saved.Select(Function(r) CShort(r(1))).ToArray())
        ' Level end differs by code: 1 for 20 but 99 for 2003.
        Assert.Equal({CShort(1), CShort(99)}, saved.Select(Function(r) CShort(r(2))).ToArray())
        ' Every saved code gets stop flag 0 and the same create date.
        Assert.All(saved, Sub(r) Assert.Equal({"0", #1/1/2062#}, {r(3), r(4)}))
    End Sub

    <Fact>
    Public Sub ImportedCodeIsDisabledAndNotImportedAgain()
        Dim user = ShowYear(152)
        Dim grid = user.GridRows()
        Dim shown = user.Html
        user.Press("BtnImport", New Dictionary(Of String, String)({user.Tick(grid, 2, "2003")}))

        Dim again = user.GridRows()
        ' On the grid shown after the import, only the saved code's checkbox is disabled.
        Assert.Contains("disabled", again.Single(Function(r) r(2) = "2003")(0))
        Assert.DoesNotContain("disabled", again.Single(Function(r) r(2) = "20")(0))

        ' The same form sent once more, as a browser's back button and resubmit would.
        user.Html = shown
        ' grid still holds the checkbox names from the first display, so 2003 is ticked again just
        ' as the stale form had it.
        user.Press("BtnImport", New Dictionary(Of String, String)({user.Tick(grid, 2, "2003")}))
        ' A single row means the repeated post added no duplicate.
        Assert.Single(Rows(Local, "SELECT 1 FROM codOutlayCode WHERE codCodeVer = 152"))
    End Sub

    <Fact>
    Public Sub ImportStandsWhenTheReloadFails()
        Dim user = ShowYear(153)
        ' TBYear is posted as abc, yet the test expects the success message and the row under year
        ' 153.
        user.Press("BtnImport", New Dictionary(Of String, String)({user.Tick(user.GridRows(), 2, "2003"), New KeyValuePair(Of String, String)("TBYear", "abc")}))

        Assert.Contains("成功匯入 1 筆資料。", user.Html)
        Assert.Single(Rows(Local, "SELECT 1 FROM codOutlayCode WHERE codCodeVer = 153"))
    End Sub
End Class
