' Lists plan-code candidates for one year, taken either from budget and sub-project rows or from
' sub-account rows of account 221200, and lets the user insert checked rows into codPlanCode.
' LoadDataSet picks the source from the dropdown, counts how many existing codes match each row,
' and binds the grid, whose ItemDataBound handler locks rows that already exist. BtnImport_Click
' opens one connection and transaction and passes a single shared command to UpdateAddData for
' each checked row, which may in turn call UpdateLevelEnd. Each step clears the command's
' parameters before adding its own, because all steps share that command.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports ExcelHelper
Imports ToolsFun.WebMsgFun
Imports System.Web.Mail
Partial Class FrmImportPlan
    Inherits System.Web.UI.Page

    Private strModFlag As String

    ''' <summary>
    ''' Filled from session in Page_Load on every request; a page instance lives for one request, so
    ''' these fields keep nothing between postbacks.
    ''' </summary>
    Dim intDefYear, intDefMonth As Integer
    Dim strDefDepNo, strDefUserNo, strDefUserName, strDefDepName, strDefRankNo As String
    Dim strDefTeamNo, strDefTeamName As String
    Dim strLoginDepName, strLoginUserName, strLoginDepNo, strLoginUserNo As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)

        intDefYear = Session("Default_Year")    '帳務年度
        intDefMonth = Session("Default_Month")  '帳務期間
        strDefDepNo = Session("Default_UnitNo")    '使用單位代號
        strDefUserNo = Session("Default_UserNo")   '使用者代號
        strDefUserName = Session("Default_UserName")   '使用者名稱
        strDefDepName = Session("Default_UnitName")    '使用單位名稱
        strDefRankNo = Session("Default_RankNo")      '權限群組代號

        strLoginDepName = Session("Login_UnitName") '原登入單位名稱
        strLoginUserName = Session("Login_UserName")    '原登入者名稱
        strLoginDepNo = Session("Login_UnitNo")     '原登入單位代號
        strLoginUserNo = Session("Login_UserNo")    '原登入者代號

        strDefTeamNo = Session("default_TeamNo") '團隊代號
        strDefTeamName = Session("default_TeamName") '團隊名稱

        ' The year is seeded only on the first visit, so a year the user typed survives later
        ' postbacks.
        If IsPostBack = False Then
            TBYear.Text = intDefYear
        End If
    End Sub

    ''' <summary>
    ''' Builds the grid for the year in TBYear: parKind 0 uses the own-budget query and any other
    ''' value uses the collection query. Each source row gets an ActCount, the number of existing
    ''' codes with the same year and code, which ItemDataBound uses to lock the row. TBYear must
    ''' hold an integer, or the conversions below throw.
    ''' </summary>
    Private Sub LoadDataSet(ByVal parKind As Integer)
        Dim dtSource As DataTable

        If parKind = 0 Then
            dtSource = GetOwnBudgetDT(TBYear.Text)
        Else
            dtSource = GetCollectionDT(TBYear.Text)
        End If

        ' Added without a type, so the column stores the counts as strings.
        dtSource.Columns.Add("ActCount")

        Dim dtActData As DataTable
        Dim strSql As String

        strSql = " Select codCodeVer, plnPlanCode "
        ' Existing codes are fetched once; each source row is then matched against this table in
        ' memory through a view filter.
        dtActData = DB.BasicData.DAT.BasicDataDT.GetPlanDT(strSql, CInt(TBYear.Text), Nothing, Nothing, "2", Nothing, Nothing, False, Nothing, Nothing, Nothing, "codPlanCode")

        Dim intI As Integer

        With dtSource
            For intI = 0 To .Rows.Count - 1
                ' Year is compared as a number and code as quoted text, e.g. PlanYear 2020 and
                ' PlanCode 31201 give "codCodeVer= 2020 And plnPlanCode= '31201'".
                dtActData.DefaultView.RowFilter = " codCodeVer= " & dtSource.Rows(intI)("PlanYear") & " And plnPlanCode= '" & dtSource.Rows(intI)("PlanCode") & "'"

                ' The view count is the number of matching rows; 0 means the code is not yet in
                ' codPlanCode for that year.
                dtSource.Rows(intI)("ActCount") = dtActData.DefaultView.Count
            Next
        End With

        DataGrid1.DataSource = dtSource
        DataGrid1.DataBind()
    End Sub

    Private Sub BtnShow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnShow.Click
        ' The dropdown value must parse as an integer; 0 selects the own-budget source.
        LoadDataSet(CInt(DDLType.SelectedValue))
    End Sub

    ''' <summary>
    ''' PlanLevel comes from the deepest non-empty sub-account number, e.g. no1 and no2 set with no3
    ''' and no4 empty gives 3, and all four empty gives NULL. PlanCode is '4' plus trimmed no1, no2
    ''' and no3, so '12', '03' and '' give '41203'; no4 is not part of the code. plnAbatedKind is
    ''' '2' when both process ids are '1', '1' when only the account one is, else '0'. The inner
    ''' join drops sub-accounts without a setup row for the same agency, account and year.
    ''' </summary>
    Private Function GetCollectionSql(ByVal parYear As Integer) As String
        Dim strSql As String

        strSql = " SELECT A.mm_datayear AS PlanYear, " & _
                       " A.mm_subaccountname AS PlanName , " & _
                       "(CASE WHEN  A.mm_subaccountno4 <> '' THEN 5" & _
                       " WHEN  A.mm_subaccountno3 <> '' THEN 4 " & _
                       " WHEN  A.mm_subaccountno2 <> '' THEN 3" & _
                       " WHEN  A.mm_subaccountno1 <> '' THEN 2 " & _
                       " END) AS PlanLevel , 99 AS PlanLevelEnd   , " & _
                       "mm_subaccountno1 AS PlanAliasNo, " & _
                       "'' AS PlanAliasNo1 , '4' + RTrim(LTrim( A.mm_subaccountno1)) + " & _
                       " RTrim(LTrim( A.mm_subaccountno2)) + " & _
                       " RTrim(LTrim( A.mm_subaccountno3)) as PlanCode  , " & _
                       "(CASE WHEN IsNull(B.m7_accountprocessid, '0') = '1' " & _
                       " AND IsNull(B.m7_customerprocessid, '0') = '1' THEN '2' " & _
                       " WHEN IsNull(B.m7_accountprocessid, '0') = '1' THEN '1'" & _
                       " ELSE '0' END) AS plnAbatedKind " & _
                       " FROM  mctdsubacnt A " & _
                       " Join mctmaccsetup B On  B.m7_agenno = A.mm_agenno " & _
                       " AND B.m7_accountno = A.mm_accountno  AND B.m7_fiscalyear = A.mm_datayear " & _
                       " WHERE( A.mm_datayear = @parYear) " & _
                       " And  A.mm_accountno='221200' " & _
                       " ORDER BY  " & _
                       " A.mm_accountno, " & _
                       " A.mm_subaccountno1 "

        Return strSql
    End Function

    Private Function GetCollectionDT(ByVal parYear As Integer) As DataTable
        Dim sqlcmd As New System.Data.SqlClient.SqlCommand
        Dim oConn As New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("SqlDbConnStr1"))
        Dim dtResult As DataTable

        With sqlcmd
            .Connection = oConn
            .CommandType = CommandType.Text
            .CommandText = GetCollectionSql(parYear)

            With .Parameters
                .Add(New SqlParameter("@parYear", parYear))
            End With

            dtResult = ToolsFun.MsDbFun.GetDbTable(sqlcmd, Nothing, Nothing, -1)
        End With

        Return dtResult
    End Function

    ''' <summary>
    ''' The first branch takes budget rows of the year in state 3 with revexp 'E', BudgetNo2 57 and
    ''' BudgetNo4 not '00', at level 2 when BudgetNo5 is '00' and 3 otherwise. The second takes
    ''' sub-projects joined to their budget on year, state and budget number, at level 4 without
    ''' SubProjectNo2 and 5 with it. Sorting by alias numbers puts a budget, whose PlanAliasNo1 is
    ''' '', before its sub-projects.
    ''' </summary>
    Private Function GetOwnBudgetSql(ByVal parYear As Integer) As String
        Dim strSql As String

        ' Indents the name with one, two, three or four full-width spaces for levels 2 to 5.
        ' PlanCode is '3' + BudgetNo4 + BudgetNo5, where a BudgetNo5 of '00' becomes '01',
        ' followed by the trimmed alias numbers. For example, BudgetNo4 '12', BudgetNo5 '00' and
        ' empty aliases give '31201'. UNION also drops duplicate rows between the two parts.
        strSql = " SELECT TOP 100 PERCENT " & _
                       "(CASE WHEN PlanLevel = 2 THEN '　' " & _
                       "WHEN PlanLevel = 3 THEN  '　　' " & _
                       " WHEN PlanLevel = 4 THEN '　　　' " & _
                       " WHEN PlanLevel = 5 THEN '　　　　' " & _
                       "END) + PlanName AS PlanName  ," & _
                       " PlanYear,PlanLevel, PlanLevelEnd, PlanAliasNo , PlanAliasNo1,PlanAliasNo2, PlanAliasNo3   , " & _
                       "'3' +  RTrim(LTrim(MH_BudgetNo4)) + (CASE WHEN  RTrim(LTrim(MH_BudgetNo5)) = '00' THEN  '01' WHEN " & _
                       " RTrim(LTrim(MH_BudgetNo5)) <> '00' And RTrim(LTrim(MH_BudgetNo5)) <> '' THEN " & _
                       " RTrim(LTrim(MH_BudgetNo5)) ELSE '' END) + " & _
                       "RTrim(LTrim(PlanAliasNo1)) + " & _
                       " RTrim(LTrim(PlanAliasNo2)) + " & _
                       " RTrim(LTrim(PlanAliasNo3)) AS PlanCode ," & _
                       " '' As plnAbatedKind " & _
                       " FROM ( " & _
                       " ( " & _
                       " SELECT MH_FiscalYear AS PlanYear, MH_BudgetName AS PlanName  ," & _
                       " (CASE WHEN MH_budgetno5 = '00' THEN 2 ELSE 3 END) AS PlanLevel, 3 AS PlanLevelEnd  ," & _
                       " MH_BudgetNo AS PlanAliasNo, '' AS PlanAliasNo1, '' AS PlanAliasNo2, '' AS PlanAliasNo3  ," & _
                       " MH_BudgetNo2, MH_BudgetNo3, MH_BudgetNo4, MH_BudgetNo5 " & _
                       " FROM MCTMBudget " & _
                       " WHERE (MH_FiscalYear = @parYear) AND (MH_BudgetState = 3) " & _
                       " AND (MH_RevexpId = 'E') AND (MH_BudgetNo2 = 57) AND (MH_BudgetNo4 <> '00') " & _
                       " ) " & _
                       " UNION " & _
                       " ( " & _
                       " SELECT B.MJ_FiscalYear AS PlanYear, B.MJ_SubProjectName AS PlanName  ," & _
                       " (CASE WHEN IsnUll(B.Mj_subProjectNo2, '') = '' THEN 4 ELSE 5 END) AS PlanLevel  ," & _
                       " (CASE WHEN IsnUll(B.Mj_subProjectNo2, '') = '' THEN 4 ELSE 5 END) AS PlanLevelEnd  ," & _
                       " B.MJ_BudgetNo AS PlanAliasNo, RTRIM(LTRIM(B.MJ_SubProjectNo1)) AS PlanAliasNo1  ," & _
                       " RTRIM(LTRIM(B.MJ_SubProjectNo2)) AS PlanAliasNo2 , '' AS PlanAliasNo3  ," & _
                       " A.MH_BudgetNo2, A.MH_BudgetNo3, A.MH_BudgetNo4, A.MH_BudgetNo5 " & _
                       " FROM  MCTNSubproj B " & _
                       " INNER JOIN MCTMBudget A ON B.MJ_FiscalYear = A.MH_FiscalYear " & _
                       " AND B.MJ_BudgetState = A.MH_BudgetState  " & _
                       " AND B.MJ_BudgetNo = A.MH_BudgetNo " & _
                       " WHERE (MJ_FiscalYear = @parYear) AND (MJ_BudgetState = 3) " & _
                       " ) " & _
                       " ) MYDS " & _
                       " ORDER BY " & _
                       " PlanAliasNo, PlanAliasNo1, PlanAliasNo2 "

        Return strSql
    End Function

    Private Function GetOwnBudgetDT(ByVal parYear As Integer) As DataTable
        Dim sqlcmd As New System.Data.SqlClient.SqlCommand
        Dim oConn As New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("SqlDbConnStr1"))
        Dim dtResult As DataTable

        With sqlcmd
            .CommandType = CommandType.Text
            .Connection = oConn
            .CommandText = GetOwnBudgetSql(parYear)

            With .Parameters
                .Add(New SqlParameter("@parYear", parYear))
            End With

            dtResult = ToolsFun.MsDbFun.GetDbTable(sqlcmd, Nothing, Nothing, -1)
        End With

        Return dtResult
    End Function


    ''' <summary>
    ''' Every checked row is written inside one transaction, so a failure on any row rolls back all
    ''' earlier rows. intCount counts checked rows, not inserts: with three rows checked and one
    ''' code already present, the message still reports 3.
    ''' </summary>
    Private Sub BtnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnImport.Click
        Dim oConn As System.Data.SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        Dim sqlcmd As System.Data.SqlClient.SqlCommand
        Dim trans As System.Data.SqlClient.SqlTransaction

        oConn.Open()
        sqlcmd = oConn.CreateCommand
        sqlcmd.CommandType = System.Data.CommandType.Text
        trans = oConn.BeginTransaction
        sqlcmd.Connection = oConn
        ' SqlClient requires a command on a connection with a pending transaction to carry that
        ' transaction.
        sqlcmd.Transaction = trans
        Dim I, intCount As Integer
        intCount = 0

        With DataGrid1
            Try
                For I = 0 To .Items.Count - 1
                    If CType(.Items(I).FindControl("CBdgSelect"), CheckBox).Checked = True Then
                        intCount = intCount + 1

                        ' Cell 1 is the year, 2 the code, 3 the name, 4 the level, 7 the level
                        ' end, 6 the alias, 8 alias 1 and 10 the abated kind. An empty cell
                        ' renders as "&nbsp;", so it is mapped to "" here.
                        UpdateAddData(sqlcmd, .Items(I).Cells(1).Text, Trim(.Items(I).Cells(2).Text), Trim(.Items(I).Cells(3).Text), Trim(.Items(I).Cells(4).Text), Trim(.Items(I).Cells(7).Text), Trim(.Items(I).Cells(6).Text), Trim(.Items(I).Cells(8).Text), Nothing, Nothing, IIf(Trim(.Items(I).Cells(10).Text) = "&nbsp;", "", Trim(.Items(I).Cells(10).Text)))
                    End If
                Next

                trans.Commit()
                Show("成功匯入 " & intCount & " 筆資料。")

                ' Reloading after the commit refreshes ActCount, so newly imported rows come back
                ' locked.
                LoadDataSet(CInt(DDLType.SelectedValue))
            Catch ex As Exception
                Show(ex.Message)
                ' Rollback runs after the message, and only for failures before the commit; a
                ' committed transaction has no connection left.
                If trans.Connection IsNot Nothing Then trans.Rollback()
            Finally
                ' Runs on both success and failure to release the command and the connection.
                sqlcmd.Parameters.Clear()
                sqlcmd.Dispose()
                sqlcmd.Connection.Close()
                oConn.Dispose()
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Looks up the code for the year on the shared command and inserts it only when no row exists,
    ''' so a code that already exists is skipped without an error; the function returns Nothing. The
    ''' year arrives as cell text and is converted to Integer; an omitted year becomes 0.
    ''' </summary>
    Private Function UpdateAddData(ByVal parSqlCm As System.Data.SqlClient.SqlCommand, _
    Optional ByVal parYear As Integer = Nothing, _
    Optional ByVal parPlanCode As String = Nothing, _
    Optional ByVal parPlanName As String = Nothing, _
    Optional ByVal parPlanLevel As String = Nothing, _
    Optional ByVal parPlanLevelEnd As String = Nothing, _
    Optional ByVal parPlanAliasNo As String = Nothing, _
    Optional ByVal parPlanAliasNo1 As String = Nothing, _
    Optional ByVal parPlanAliasNo2 As String = Nothing, _
    Optional ByVal parPlanAliasNo3 As String = Nothing, _
    Optional ByVal parplnAbatedKind As String = Nothing) As Object

        Dim strSql As String
        Dim dtExistData As DataTable

        With parSqlCm
            strSql = " Select plnPlanCode " & _
                           "From codPlanCode Where codCodeVer =@parcodCodeVer" & _
                           " And plnPlanCode=@parplnPlanCode"
            .CommandText = strSql

            With .Parameters
                ' Parameters left on the shared command by the previous statement or row are
                ' removed before this statement adds its own.
                If .Count > 0 Then
                    .Clear()
                End If

                .Add(New SqlParameter("@parcodCodeVer", parYear))
                .Add(New SqlParameter("@parplnPlanCode", parPlanCode))
            End With

            ' The command carries the import transaction, so this lookup also sees rows inserted
            ' for earlier checked rows in the same import.
            dtExistData = ToolsFun.MsDbFun.GetDbTable(parSqlCm, Nothing, Nothing, -1)

            If dtExistData.Rows.Count = 0 Then    '新增
                strSql = " Insert Into codPlanCode (  codCodeVer, plnPlanCode, plnPlanName, plnLevel " & _
                               " , plnCreateDate, plnStopFlag, plnStopDate, plnAliasNo " & _
                               " , plnLevelEnd  , plnAliasNo1 , plnAbatedKind " & _
                               " ) " & _
                               "Values (  " & _
                               " @parcodCodeVer, @parplnPlanCode, @parplnPlanName, @parplnLevel " & _
                               ", @parplnCreateDate, @parplnStopFlag, @parplnStopDate, @parplnAliasNo , @parPlnLevelEnd , @parplnAliasNo1 , @parplnAbatedKind )"
                .CommandText = strSql

                With .Parameters
                    If .Count > 0 Then
                        .Clear()
                    End If

                    .Add(New SqlParameter("@parcodCodeVer", parYear))
                    .Add(New SqlParameter("@parplnPlanCode", parPlanCode))
                    .Add(New SqlParameter("@parplnPlanName", parPlanName))
                    .Add(New SqlParameter("@parplnLevel", parPlanLevel))
                    .Add(New SqlParameter("@parPlnLevelEnd", parPlanLevelEnd))
                    .Add(New SqlParameter("@parplnAliasNo", parPlanAliasNo))
                    ' Alias 1 shows as "&nbsp;" when empty and is stored as NULL.
                    .Add(New SqlParameter("@parplnAliasNo1", IIf(parPlanAliasNo1 = "&nbsp;", DBNull.Value, parPlanAliasNo1)))
                    .Add(New SqlParameter("@parplnStopFlag", "0"))
                    ' The creation date is 1 January of the plan year as text, e.g. 2020 gives
                    ' "2020/01/01"; new rows start with stop flag '0' and no stop date.
                    .Add(New SqlParameter("@parplnCreateDate", parYear & "/01/01"))
                    .Add(New SqlParameter("@parplnStopDate", DBNull.Value))
                    ' Appending "" turns Nothing into "", so both missing and empty kinds are
                    ' stored as NULL; own-budget rows carry '' and end up NULL, while collection
                    ' rows keep '0', '1' or '2'.
                    .Add(New SqlParameter("@parplnAbatedKind", IIf(parplnAbatedKind & "" = "", DBNull.Value, parplnAbatedKind)))
                End With

                .ExecuteNonQuery()
                ' Runs right after the insert, so the new row and its ancestors get their level
                ' end recalculated in the same transaction.
                UpdateLevelEnd(parSqlCm, parYear, parPlanCode)
            End If

        End With
    End Function

    ''' <summary>
    ''' Updates each row of the year whose code is a prefix of parPlanCode, meaning the row itself
    ''' and its ancestors. Each row's plnLevelEnd becomes the level of its first longer code in code
    ''' order minus 1, or 99 when none exists; '_%' needs at least one more character, so a row
    ''' never matches itself. Example: with '31201' at level 2 and a new '3120101' at level 4,
    ''' '31201' gets 3 and '3120101' gets 99.
    ''' </summary>
    Private Sub UpdateLevelEnd(ByVal parSqlCm As System.Data.SqlClient.SqlCommand, ByVal parYear As Integer, ByVal parPlanCode As String)
        Dim strSql As String

        With parSqlCm
            If .Parameters.Count > 0 Then
                .Parameters.Clear()
            End If

            strSql = " UPDATE codPlanCode Set plnLevelEnd = " & _
                           " ISNULL(( " & _
                           " SELECT TOP 1 plnLevel - 1 FROM codPlanCode Z " & _
                           " WHERE  Z.plnPlanCode LIKE A.plnPlanCode + '_%' And Z.codCodeVer=A.codCodeVer " & _
                           " ORDER BY  Z.plnPlanCode " & _
                           " ), 99) " & _
                           " FROM codPlanCode A " & _
                           " WHERE (@parPlanCode LIKE plnPlanCode + '%') and codCodeVer=@parPlanYear "

            .CommandText = strSql

            With .Parameters
                .Add(New SqlParameter("@parPlanYear", parYear))
                .Add(New SqlParameter("@parPlanCode", Trim(parPlanCode)))
            End With

            .ExecuteNonQuery()
        End With
    End Sub

    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Only data rows are checked; header and footer rows have no checkbox.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or _
                  e.Item.ItemType = ListItemType.SelectedItem Or _
                  e.Item.ItemType = ListItemType.AlternatingItem Or _
                  e.Item.ItemType = ListItemType.EditItem Then
            ' Val returns 0 for non-numeric text such as "&nbsp;", so such rows stay selectable;
            ' any count above zero disables the checkbox.
            If Val(e.Item.Cells(9).Text) > 0 Then
                If Not e.Item.FindControl("CBdgSelect") Is Nothing Then
                    CType(e.Item.FindControl("CBdgSelect"), CheckBox).Enabled = False
                End If
            End If
        End If
    End Sub
End Class
