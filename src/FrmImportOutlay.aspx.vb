' Lists the budget object codes for a fiscal year from MCTNObject and copies the rows the user
' ticks into codOutlayCode. BtnShow_Click and BtnImport_Click both reload the grid through
' LoadGBADataSet, which uses GetGBAOulDT and GetGBAOulSql. The grid's cell texts are the data that
' BtnImport_Click passes on to UpdateAddData. All inserts from one click share one command and one
' transaction. After each insert, UpdateLevelEnd recomputes oulLevelEnd for the new code and every
' code that is a prefix of it.
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.text
Imports System.Web.UI.WebControls
Imports InformationSecurityDefense

Public Class FrmImportOutlay
    Inherits System.Web.UI.Page

#Region " Web Form 設計工具產生的程式碼 "

    '該呼叫為 Web Form 設計工具所需的。
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Page_Load fills these from Session on every request, because each request gets a new page
    ''' instance.
    ''' </summary>
    Dim strModFlag As String
    Dim intDefYear As Integer
    Dim intDefMonth As Integer
    Dim strDefDepNo As String
    Dim strDefUserNo As String
    Dim strDefUserName As String
    Dim strDefDepName As String
    Dim strDefRankNo As String

    Dim strDefTeamNo As String
    Dim strDefTeamName As String

    Dim strLoginDepName As String
    Dim strLoginUserName As String
    Dim strLoginDepNo As String
    Dim strLoginUserNo As String

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '備忘: 呼叫 InitializeComponent 為 Web Form 設計工具所需的。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)
        ' A missing session value arrives as Nothing, and VB converts that to 0 for these Integer
        ' fields.
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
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

        ' Only set on the first request, so a year the user typed survives postbacks from BtnShow
        ' and BtnImport.
        If Not IsPostBack Then
            TBYear.Text = intDefYear
        End If

    End Sub

    Private Function GetGBAOulSql(ByVal parYear As Integer) As String
        Dim strSql As String

        ' Level-1 rows keep only the first two characters of MI_ObjectNo as OulCode. Names are
        ' indented with full-width spaces, one per level above 1, so a level-3 name gets two. The
        ' trailing * also returns OulLevel and every MCTNObject column.
        strSql = " SELECT MI_FiscalYear AS OulYear, " _
            & "(CASE WHEN oullevel = 1 THEN LEFT(MI_ObjectNo, 2) ELSE MI_ObjectNo END) " _
            & " AS OulCode, " _
            & " (CASE WHEN oulLevel = 2 THEN '　' " _
            & "WHEN oullevel = 3 THEN '　　' " _
            & "WHEN oullevel = 4 THEN '　　　' ELSE '' END) + MI_ObjectName AS OulName, " _
            & " * "

        strSql = strSql & " FROM "

        ' OulLevel counts how many of mi_objectno1..4 are filled, with a null or empty value
        ' counting as zero. For example, 1 and 2 set with 3 and 4 null gives 2.
        strSql = strSql _
            & "         (SELECT ISNULL((CASE WHEN isnull(mi_objectno1, '') > 0 " _
            & "THEN 1 END), 0) + " _
            & "ISNULL((CASE WHEN isnull(mi_objectno2, '') > 0 " _
            & "THEN 1 END), 0) + " _
            & "ISNULL((CASE WHEN isnull(mi_objectno3, '') > 0 " _
            & "THEN 1 END), 0) + " _
            & "ISNULL((CASE WHEN isnull(mi_objectno4, '') > 0 " _
            & "THEN 1 END), 0) " _
            & "AS OulLevel, *"

        strSql = strSql _
            & "                  FROM MCTNObject WHERE " _
            & " (MI_FiscalYear = @parYear) AND (MI_agentype = 'c') "

        strSql = strSql _
        & " ) D ORDER BY  MI_ObjectNo "

        GetGBAOulSql = strSql

    End Function

    Private Function GetGBAOulDT(ByVal parYear As Integer) As DataTable
        Dim MyConnection As SqlConnection
        Dim MyCommand As New SqlCommand()
        Dim ActDT As DataTable
        Dim strSql As String
        Dim intI As Integer

        MyConnection = New SqlConnection(ConfigurationSettings.AppSettings("SqlDbConnStr1"))


        With MyCommand
            .Connection = MyConnection
            .CommandText = GetGBAOulSql(parYear)
            .Parameters.Add(New SqlParameter("@parYear", parYear))
            ' The connection is closed and disposed right after this single read; the DataTable
            ' keeps the rows.
            ActDT = ToolsFun.MsDbFun.GetDbTable(MyCommand, Nothing, Nothing, -1)

        End With

        MyConnection.Close()
        MyConnection.Dispose()

        '下面這段是用來記錄此科目有交易記錄的數目，有數據的科目為不可匯入。

        ActDT.Columns.Add("ActCount")

        ' Select list handed to GetOutlayDT; the loop below uses only how many of its rows match,
        ' not DataCount.
        strSql = " Select codCodeVer, oulOutlayCode , " _
              & "(SELECT COUNT(*)  FROM codoutlaycode OD " _
              & " WHERE OD.codCodeVer = A.codCodeVer  " _
              & " And OD.oulOutlayCode = A.oulOutlayCode  " _
              & ") AS DataCount "

        Dim act As DataTable

        act = DB.BasicData.DAT.BasicDataDT.GetOutlayDT(strSql, parYear, Nothing, Nothing, "1", Nothing, Nothing, "1,2", "codOutlayCode")

        ' For year 113 and code 0101 the filter reads codCodeVer= 113 And oulOutlayCode= '0101'.
        ' ActCount is the number of matching rows, so 0 means that code is not yet in the result
        ' for that year.
        For intI = 0 To ActDT.Rows.Count - 1
            act.DefaultView.RowFilter = " codCodeVer= " _
                & Trim(ActDT.Rows(intI)("OulYear")) _
                & " And oulOutlayCode= '" & Trim(ActDT.Rows(intI)("OulCode")) & "'"
            ActDT.Rows(intI)("ActCount") = act.DefaultView.Count
        Next

        GetGBAOulDT = ActDT

    End Function

    Private Sub LoadGBADataSet()


        ' The year comes from the text box at the time of the click, not from the session default.
        DataGrid1.DataSource = GetGBAOulDT(Defense_XSS.XSSHtmlEncodeV1(TBYear.Text, 0))
        DataGrid1.DataBind()

    End Sub

    Private Sub BtnShow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnShow.Click
        LoadGBADataSet()
    End Sub


    Private Sub BtnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnImport.Click
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim UpdateTrans As SqlTransaction
        Dim intI As Integer
        Dim intRowUpdCnt As Integer = 0

        ' The connection is opened here and closed in the Finally block below.
        MyConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)

        MyConnection.Open()

        '建構MySQLCommand物件
        MyCommand = MyConnection.CreateCommand
        MyCommand.CommandType = CommandType.Text

        '啟動交易程序
        UpdateTrans = MyConnection.BeginTransaction
        MyCommand.Connection = MyConnection
        MyCommand.Transaction = UpdateTrans

        With DataGrid1
            Try

                For intI = 0 To .Items.Count - 1
                    ' Unticked rows are skipped. The checkbox is disabled for rows whose cell 5
                    ' holds a positive number.
                    If Not CType(.Items(intI).FindControl("CBdgSelect"), System.Web.UI.WebControls.CheckBox).Checked Then
                        Continue For
                    End If
                    ' This counts ticked rows, so codes that UpdateAddData skips because they
                    ' already exist still appear in the success message.
                    intRowUpdCnt = intRowUpdCnt + 1

                    ' Cells 1 to 4 supply year, code, name and level. Cell 4 is sent as both level
                    ' and level-end, and UpdateLevelEnd then overwrites the level-end. A
                    ' non-numeric cell 1 makes CInt throw, which sends control to the Catch.
                    UpdateAddData(MyCommand, CInt(.Items(intI).Cells(1).Text), Trim(.Items(intI).Cells(2).Text), Trim(.Items(intI).Cells(3).Text), _
                        Trim(.Items(intI).Cells(4).Text), Trim(.Items(intI).Cells(4).Text))
                Next intI
                UpdateTrans.Commit()

                ToolsFun.WebMsgFun.Show("成功匯入 " & intRowUpdCnt & " 筆資料。")
                ' Reloading rebuilds each row's count, so codes imported just now come back with
                ' their checkbox disabled.
                LoadGBADataSet()
            Catch ex As Exception
                ToolsFun.WebMsgFun.Show(ex.Message)
                ' Rollback undoes every row written in this click, not just the one that failed. A
                ' transaction already committed has no connection, so a failed reload undoes nothing.
                If UpdateTrans.Connection IsNot Nothing Then UpdateTrans.Rollback()
            Finally
                ' Runs on both success and failure.
                MyCommand.Parameters.Clear()
                MyCommand.Dispose()
                MyCommand.Connection.Close()
                MyConnection.Dispose()
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Inserts one code only when no row with that year and code exists, so repeated codes are
    ''' skipped without error. Alias fields become NULL when not given, the stop flag is 0, and the
    ''' creation date is January 1 of the year, shifted by 1911 (113 gives 2024/01/01).
    ''' </summary>
    Private Sub UpdateAddData(Optional ByVal parSqlCm As SqlCommand = Nothing, _
            Optional ByVal parAcmYear As Integer = 0, _
            Optional ByVal parOulCode As String = Nothing, _
            Optional ByVal parOulName As String = Nothing, _
            Optional ByVal parOulLevel As String = Nothing, _
            Optional ByVal parOulLevelEnd As String = Nothing, _
            Optional ByVal parAliasNo As String = Nothing, _
            Optional ByVal parAliasName As String = Nothing, _
            Optional ByVal parCreateDate As String = Nothing, _
            Optional ByVal parStopFlag As String = Nothing, _
            Optional ByVal parStopDate As String = Nothing _
            )
        ' The same command is reused for every row and by UpdateLevelEnd, so parameters left from
        ' the previous statement must go first.
        If parSqlCm.Parameters.Count > 0 Then
            parSqlCm.Parameters.Clear()
        End If


        With parSqlCm
            .CommandText = " Select * From codOutlayCode " _
                        & "Where codCodeVer=@parcodCodeVer And " _
                        & " oulOutlayCode= @paroulOutlayCode "
            With .Parameters
                If parSqlCm.Parameters.Count > 0 Then
                    parSqlCm.Parameters.Clear()
                End If
                .Add(New SqlParameter("@parcodCodeVer", parAcmYear))
                .Add(New SqlParameter("@paroulOutlayCode", Trim(parOulCode)))
            End With
            Dim DT1 As DataTable = ToolsFun.MsDbFun.GetDbTable(parSqlCm, Nothing, Nothing, -1)
            If DT1.Rows.Count = 0 Then

                .CommandText = " Insert Into codOutlayCode (" _
                    & "    codCodeVer, oulOutlayCode, oulOutlayName , oulLevel, oulLevelEnd  , oulAliasNo, oulAliasName  , oulCreateDate, oulStopFlag, oulStopDate" _
                    & "  ) " _
                    & "Values (  " _
                    & " @parcodCodeVer, @paroulOutlayCode, @paroulOutlayName  , @paroulLevel, @paroulLevelEnd  , @paroulAliasNo, @paroulAliasName  , @paroulCreateDate, @paroulStopFlag, @paroulStopDate" _
                     & " )"
                With .Parameters
                    If parSqlCm.Parameters.Count > 0 Then
                        parSqlCm.Parameters.Clear()
                    End If
                    ' SqlClient binds parameters by name, so the order of these Add calls need not
                    ' match the VALUES list.
                    .Add(New SqlParameter("@parcodCodeVer", SqlDbType.SmallInt))
                    .Add(New SqlParameter("@paroulOutlayCode", SqlDbType.VarChar))
                    .Add(New SqlParameter("@paroulOutlayName", SqlDbType.VarChar))
                    .Add(New SqlParameter("@paroulAliasNo", SqlDbType.VarChar))
                    .Add(New SqlParameter("@paroulAliasName", SqlDbType.VarChar))
                    .Add(New SqlParameter("@paroulLevel", SqlDbType.SmallInt))
                    .Add(New SqlParameter("@parOulLevelEnd", SqlDbType.SmallInt))
                    .Add(New SqlParameter("@paroulCreateDate", SqlDbType.DateTime))
                    .Add(New SqlParameter("@paroulStopFlag", SqlDbType.VarChar))
                    .Add(New SqlParameter("@paroulStopDate", SqlDbType.DateTime))

                    .Item("@parcodCodeVer").Value = parAcmYear
                    .Item("@paroulOutlayCode").Value = Trim(parOulCode)
                    .Item("@paroulOutlayName").Value = Trim(parOulName)
                    ' VB compares a String with Nothing as if it were an empty string, so "" also
                    ' becomes NULL here. For example, parOulLevel = "" stores NULL.
                    .Item("@paroulAliasNo").Value = IIf(parAliasNo <> Nothing, parAliasNo, DBNull.Value)
                    .Item("@paroulAliasName").Value = IIf(parAliasName <> Nothing, parAliasName, DBNull.Value)
                    .Item("@parOulLevel").Value = IIf(parOulLevel <> Nothing, parOulLevel, DBNull.Value)
                    .Item("@parOulLevelEnd").Value = IIf(parOulLevelEnd <> Nothing, parOulLevelEnd, DBNull.Value)
                    ' The date is built as text such as 2024/01/01, and the DateTime parameter
                    ' converts it when the command runs.
                    .Item("@paroulCreateDate").Value = parAcmYear + 1911 & "/01/01"
                    .Item("@paroulStopFlag").Value = 0
                    .Item("@paroulStopDate").Value = DBNull.Value

                End With 'With .Parameters
                .ExecuteNonQuery()
                ' Runs only after a real insert, so skipped duplicates do not trigger a recompute.
                Call UpdateLevelEnd(parSqlCm, parAcmYear, parOulCode)
            End If
        End With 'With  parSqlCm
    End Sub


    Private Sub UpdateLevelEnd(ByVal parSqlCm As SqlCommand, ByVal parYear As Integer, ByVal parOulCode As String)
        With parSqlCm
            If .Parameters.Count > 0 Then
                .Parameters.Clear()
            End If

            ' For the new code and each row in the same year whose code is a prefix of it,
            ' oulLevelEnd becomes the oulLevel of the first longer code (in code order) starting
            ' with that row's code, minus 1. If no longer code exists, it becomes 99. Inserting
            ' 0101 at level 2 under 01 sets 01 to 1 and 0101 to 99.
            .CommandText = " UPDATE codOutlayCode " _
                & "Set oulLevelEnd = " _
                & " ISNULL(( " _
                & " SELECT TOP 1 oulLevel - 1 FROM codOutlayCode Z " _
                & " WHERE  Z.oulOutlayCode LIKE A.oulOutlayCode + '_%' And Z.codCodeVer=A.codCodeVer " _
                & " ORDER BY  Z.oulOutlayCode " _
                & " ), 99) " _
                & " FROM codOutlayCode A " _
                & " WHERE (@parOulCode LIKE oulOutlayCode + '%') and codCodeVer=@parOulYear "

            With .Parameters
                .Add(New SqlParameter("@parOulYear", parYear))
                .Add(New SqlParameter("@parOulCode", Trim(parOulCode)))
            End With 'With .Parameters
            .ExecuteNonQuery()
        End With 'With parSqlCm
    End Sub

    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
    End Sub

    Private Sub DataGrid1_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        ' Header, footer and pager rows are skipped; only data rows carry the checkbox.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem _
        Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.EditItem Then
            ' Val reads the leading number of the text, so empty or non-numeric text gives 0 and
            ' leaves the checkbox enabled.
            If Val(e.Item.Cells(5).Text) > 0 Then
                If Not CType(e.Item.FindControl("CBdgSelect"), System.Web.UI.WebControls.CheckBox) Is Nothing Then
                    CType(e.Item.FindControl("CBdgSelect"), System.Web.UI.WebControls.CheckBox).Enabled = False
                End If

            End If
        End If
    End Sub
End Class
