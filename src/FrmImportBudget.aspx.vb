' Copies one year's budget rows from the BCTDBudgetDetail table into bgtBudget. A button click
' runs ImportBudget, which asks GetBudgetDT for the source rows; GetBudgetDT loads codPlanCode,
' fetches the summed GBA rows through GetGBABudgetDT and GetGBABudgetSql, and fills each row's
' plan code. ImportBudget then counts or deletes earlier imported rows and inserts each mapped row
' with a bgtNo from GetSerialNo, all in one transaction on one shared SqlCommand. Page_Load fills
' the session-backed fields that the insert writes into its marker and creator columns.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports ToolsFun

Partial Public Class FrmImportBudget
    Inherits System.Web.UI.Page
#Region " Web Form 設計工具產生的程式碼 "

    Dim designerPlaceholderDeclaration As System.Object


    '注意: 下列預留位置宣告為 Web Form 設計工具所必要的項目。
    '不要刪除或移動它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private strModFlag As String

    ''' <summary>
    ''' Refilled from Session on every request by Page_Load; of these, only strDefTeamNo and the
    ''' login unit, user number and user name reach the inserted rows.
    ''' </summary>
    Private intDefYear As Integer
    Private intDefMonth As Integer
    Private strDefDepNo As String
    Private strDefUserNo As String
    Private strDefUserName As String
    Private strDefDepName As String
    Private strDefRankNo As String

    Private strDefTeamNo As String
    Private strDefTeamName As String

    Dim BindFlag As Boolean = False
    Private strAddNo As String  '加班公假申請表單號

    Private strLoginDepName As String '登入單位名稱
    Private strLoginUserName As String '登入人員名稱

    Private strLoginDepNo As String '登入單位代碼
    Private strLoginUserNo As String '登入人員代碼

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 這個方法是 Web Form 設計工具所需要的。
        '請不要使用程式碼編輯工具來修改。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此加入您的頁面控制項初始值設定的程式碼

        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), "1")

        ' A missing Session value is Nothing, and CInt turns Nothing into 0.
        intDefYear = CInt(Session("Default_Year"))
        intDefMonth = CInt(Session("Default_Month"))
        strDefDepNo = Session("Default_UnitNo")
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")

        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")

        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")

        strDefTeamNo = Session("default_TeamNo")
        strDefTeamName = Session("default_TeamName")

        ' Filled only on the first request, so a year the user types survives the postback that
        ' the import button causes.
        If Not IsPostBack Then
            TBYear.Text = CStr(intDefYear)
        End If
    End Sub

    ''' <summary>
    ''' The source rows are read through separate connections in GetBudgetDT, so those reads are not
    ''' part of this transaction. Only the count, delete, serial-number lookups and inserts run
    ''' inside it. The two early exits close the connection without committing, so nothing is
    ''' written on those paths.
    ''' </summary>
    Private Sub ImportBudget(ByVal parYear As Integer)
        Dim conn As SqlConnection = ToolsFun.MsDbFun.NewConn()
        Dim sqlCmd As SqlCommand
        Dim trans As SqlTransaction

        conn.Open()
        sqlCmd = conn.CreateCommand
        sqlCmd.CommandType = Data.CommandType.Text

        trans = conn.BeginTransaction
        sqlCmd.Connection = conn
        sqlCmd.Transaction = trans

        Try
            Dim dtBudget As DataTable = GetBudgetDT(parYear)
            Dim sSql As String
            Dim nCount As Integer = 0

            ' GetBudgetDT returns Nothing when the year has no codPlanCode rows, and it has
            ' already shown its own message.
            If dtBudget Is Nothing Then
                conn.Close()
                conn.Dispose()
                Exit Sub
            End If

            ' Example: if three flagged rows already exist for the year and the overwrite box is
            ' unchecked, the user gets the warning and no row is touched.
            If GetImportedCount(sqlCmd, parYear) > 0 And CheckBox1.Checked = False Then
                WebMsgFun.Show("此年度預算，已存在。如要清除資料並重新匯入，請勾選覆寫現有資料。")
                conn.Close()
                conn.Dispose()
                Exit Sub
            End If

            ' The delete shares the transaction with the inserts, so a failure in any later insert
            ' rolls back the deletion too and the old rows remain.
            If CheckBox1.Checked Then
                Call DeleteImportData(sqlCmd, parYear)
            End If

            Dim i As Integer
            For i = 0 To dtBudget.Rows.Count - 1
                ' A row whose aliases found no match in codPlanCode still has the empty plan code
                ' from the SQL. It is skipped and not counted in nCount.
                If Trim(dtBudget.Rows(i).Item("plnPlanCode") & "") = "" Then
                    Continue For
                End If
                sSql = " insert into bgtBudget ( "
                sSql += "  bgtYear, bgtNo, bgtDepCode "
                sSql += " , bgtPlanCode, bgtOutlayYear, bgtOutlayCode, bgtKind "
                sSql += ", bgtTeaCode, bgtMarkUnitNo, bgtMarkUserNo "
                '其他Table有寫入, 但處理流程可能不會用到    109.6INC、專案
                sSql += ", bgtWorkUnitNo "
                sSql += ", bgtBgtSourceCode, bgtAccKind, bgtBizCode "
                sSql += " , bgtIndepFlag,  bgtMoney,  bgtDate, bgtMemo"
                sSql += " , PassFlag, PassDTime, PassUser "
                sSql += " , CreateDTime, CreateUser"
                sSql += " , bgtGbaFlag "
                sSql += " ) Values ( "
                ' GetSerialNo is called once per row and reads in this transaction, so each inserted
                ' row gets its own bgtNo. It is keyed on the year in TBYear rather than parYear.
                sSql += " " & parYear & ", " & GetSerialNo(sqlCmd) & ", @bgtDepCode "
                ' The literal values '3' for bgtKind here, '2' for bgtIndepFlag and '1' for
                ' PassFlag are written the same for every imported row.
                sSql += " , @bgtPlanCode ,  @bgtOutlayYear ,  @bgtOutlayCode, '3' "
                sSql += ", @bgtTeaCode , @bgtMarkUnitNo , @bgtMarkUserNo "
                sSql += ",  Null  "
                sSql += ", @bgtBgtSourceCode, @bgtAccKind, Null "
                sSql += " ,   '2'  , @bgtMoney , @bgtDate, Null  "

                sSql += " ,  '1' ,  @PassDTime , @PassUser "
                sSql += " ,  @CreateDTime, @CreateUser"

                ' bgtGbaFlag '1' is the mark that GetImportedCount and DeleteImportData filter on,
                ' so those two only see rows written by this import.
                sSql += ", '1' "

                sSql += ")"

                sqlCmd.CommandText = sSql
                With sqlCmd.Parameters
                    ' The command is reused for every row and for the count and delete, so earlier
                    ' parameters must go before the new ones are added.
                    .Clear()
                    .AddWithValue("@bgtDepCode", dtBudget.Rows(i).Item("bgtDepCode") & "")
                    .AddWithValue("@bgtPlanCode", dtBudget.Rows(i).Item("plnPlanCode") & "")
                    ' codCodeVer carries BA_FiscalYear, aliased under that name by
                    ' GetGBABudgetSql.
                    .AddWithValue("@bgtOutlayYear", dtBudget.Rows(i).Item("codCodeVer"))
                    .AddWithValue("@bgtOutlayCode", dtBudget.Rows(i).Item("OulCode") & "")
                    .AddWithValue("@bgtTeaCode", Me.strDefTeamNo & "")
                    .AddWithValue("@bgtMarkUnitNo", strLoginDepNo & "")
                    .AddWithValue("@bgtMarkUserNo", strLoginUserNo & "")
                    .AddWithValue("@bgtBgtSourceCode", dtBudget.Rows(i).Item("bgtSourceCode") & "")
                    .AddWithValue("@bgtAccKind", dtBudget.Rows(i).Item("accKind") & "")
                    .AddWithValue("@bgtMoney", dtBudget.Rows(i).Item("bgtMoney"))
                    ' The year is shifted by 1911 and set to January 1. For example, 109 becomes
                    ' "2020/01/01", which is used both here and for PassDTime.
                    .AddWithValue("@bgtDate", CStr(parYear + 1911) & "/01/01")
                    .AddWithValue("@PassDTime", CStr(parYear + 1911) & "/01/01")
                    .AddWithValue("@PassUser", strLoginUserName & "")
                    .AddWithValue("@CreateDTime", Format(Date.Now, "yyyy/MM/dd HH:mm"))
                    .AddWithValue("@CreateUser", strLoginUserName & "")
                End With
                sqlCmd.ExecuteNonQuery()
                nCount += 1

            Next
            trans.Commit()

            WebMsgFun.Show("總共成功匯入 " & nCount & " 筆預算資料。")
        Catch ex As Exception
            Call WebMsgFun.Show(ex.Message)
            trans.Rollback()
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Sub

    Private Function GetImportedCount(ByVal parSqlCm As SqlCommand, ByVal parYear As Integer) As Integer
        With parSqlCm
            If .Parameters.Count > 0 Then
                .Parameters.Clear()
            End If

            ' isNull maps a null flag to '', so rows without the import mark are neither counted
            ' here nor deleted.
            .CommandText = " Select Count(*) From bgtBudget Where bgtYear=@parYear and isNull(bgtGbaFlag,'')='1'  "

            .Parameters.Add(New SqlParameter("@parYear", parYear))
            Return CInt(ToolsFun.MsDbFun.GetDbVal(parSqlCm))
        End With
    End Function

    Private Sub DeleteImportData(ByVal parSqlCm As SqlCommand, ByVal parYear As Integer)
        With parSqlCm
            If .Parameters.Count > 0 Then
                .Parameters.Clear()
            End If

            .CommandText = " Delete From bgtBudget Where bgtYear=@parYear and isNull(bgtGbaFlag,'')='1'  "

            .Parameters.Add(New SqlParameter("@parYear", parYear))
            .ExecuteNonQuery()
        End With
    End Sub

    Private Function GetSerialNo(ByVal parSqlCm As SqlCommand) As String
        Dim strTable As String = "bgtBudget"
        Dim strKeyFieldYear As String = "bgtYear"
        ' Val gives 0 for text that is not numeric instead of throwing, and this reads the text
        ' box, not the year passed to ImportBudget.
        Dim intKeyValueYear As Integer = CInt(Val(TBYear.Text))
        Dim strKeyFieldNo As String = "bgtNo"
        Dim nSerialLen As Integer = 1
        Dim bolUseInTans As Boolean = True  '是否使用傳入的交易(Transcation)

        ' The command's connection and transaction are passed along, so each bgtNo lookup sees the
        ' rows this import has already inserted.
        Return ToolsFun.MsDbFun.GetDbTableYearInc(strTable, strKeyFieldYear, intKeyValueYear, strKeyFieldNo, nSerialLen, bolUseInTans, parSqlCm.Connection, parSqlCm.Transaction)
    End Function

    Private Function GetGBABudgetSql(ByVal parYear As Integer) As String
        Dim sSql As String = ""

        ' plnAliasNo joins characters 1–4 and 6–15 of BA_BudgetNo, leaving out the fifth. The
        ' empty bgtDepCode and plnPlanCode columns only reserve slots. GetBudgetDT fills
        ' plnPlanCode, and bgtDepCode stays empty when it is inserted.
        sSql = " SELECT BA_FiscalYear AS codCodeVer, SUBSTRING(BA_BudgetNo, 1, 4)+ SUBSTRING(BA_BudgetNo, 6, 10) AS plnAliasNo   , BA_SubProjectNo AS plnAliasNo1, '' AS bgtDepCode " & _
            " , BA_ObjectNo AS OulCode, BA_OrdinaryId AS accKind " & _
            " , BA_BudgetSource AS bgtSourceCode " & _
            " , Sum(BA_BudgetAmt) AS bgtMoney, '' as plnPlanCode  " & _
            " FROM BCTDBudgetDetail " & _
            " WHERE (BA_BudgetState = '3') " & _
            " AND (BA_BudgetType = 'E') "

        sSql += " AND (BA_FiscalYear = @parYear ) "

        ' Every selected column except the sum is grouped, so each result row totals BA_BudgetAmt
        ' for one combination of fiscal year, budget, sub-project, object, ordinary id and source.
        sSql += "Group By BA_FiscalYear, BA_BudgetNo, BA_SubProjectNo, BA_ObjectNo, BA_OrdinaryId, BA_BudgetSource "
        Return sSql
    End Function

    Private Function GetGBABudgetDT(ByVal parYear As Integer) As DataTable
        Dim sqlCmd As New SqlCommand
        ' Builds its connection from the AppSettings key SqlDbConnStr1 rather than
        ' MsDbFun.NewConn, so the source query may point at a different database from bgtBudget.
        Dim conn As New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("SqlDbConnStr1"))
        With sqlCmd
            Try
                conn.Open()

                .CommandType = Data.CommandType.Text
                .Connection = conn

                .CommandText = GetGBABudgetSql(parYear)
                .Parameters.Add(New SqlParameter("@parYear", parYear))

                Return ToolsFun.MsDbFun.GetDbTable(sqlCmd)
            Catch ex As Exception
                Throw ex
            Finally
                ' The connection is closed on both success and failure; the Return value is
                ' already set before Finally runs.
                conn.Close()
                conn.Dispose()
            End Try
        End With
    End Function

    ''' <summary>
    ''' Returns the GBA rows with plnPlanCode filled from codPlanCode when both alias columns match.
    ''' It returns Nothing when the year has no plan-code rows.
    ''' </summary>
    Private Function GetBudgetDT(ByVal parYear As Integer) As DataTable
        Dim conn As SqlConnection = ToolsFun.MsDbFun.NewConn()
        Dim dt1, dt2 As DataTable
        Dim sqlCmd As New SqlCommand

        Try
            With sqlCmd
                conn.Open()

                .CommandType = Data.CommandType.Text
                .Connection = conn

                '-----------------------------
                '取得本年度計畫科目對照資料
                '-----------------------------
                .CommandText = " Select * From codPlanCode Where codCodeVer=@parYear "
                .Parameters.Add(New SqlParameter("@parYear", parYear))
                dt1 = ToolsFun.MsDbFun.GetDbTable(sqlCmd)
                ' Exit Function leaves the return value as Nothing, which ImportBudget checks for;
                ' Finally still closes the connection.
                If dt1 Is Nothing OrElse dt1.Rows.Count = 0 Then
                    WebMsgFun.Show("請先將計畫科目資料匯入。")
                    Exit Function
                End If

                '-----------------------------
                '取得本年度GBA匯入資料
                '-----------------------------
                dt2 = GetGBABudgetDT(parYear)

                '-----------------------------
                '將計畫名關於計畫科目
                '-----------------------------
                Dim i As Integer
                For i = 0 To dt2.Rows.Count - 1
                    ' The filter compares the GBA aliases with codPlanCode and treats a null
                    ' plnAliasNo1 there as ''. When several rows match, the first row in the view
                    ' supplies the code.
                    dt1.DefaultView.RowFilter = " plnAliasNo='" & dt2.Rows(i).Item("plnAliasNo") & "'" & _
                                        " And IsNull(plnAliasNo1,'')= '" & dt2.Rows(i).Item("plnAliasNo1") & "'"
                    If dt1.DefaultView.Count > 0 Then
                        dt2.Rows(i).Item("plnPlanCode") = dt1.DefaultView.Item(0).Item("plnPlanCode") & ""
                    End If
                Next
            End With

            Return dt2
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            sqlCmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    Private Sub BtnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnImport.Click
        ' CInt throws on text that is not numeric, and this call runs before any connection or Try
        ' in ImportBudget.
        Call ImportBudget(CInt(TBYear.Text))
    End Sub
End Class
