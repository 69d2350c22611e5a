Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI

Namespace Global.ToolsFun

    ''' <summary>
    ''' Helpers for the office's own SQL Server database, whose connection string is the appSetting
    ''' SqlDbConnStr.
    ''' </summary>
    Public Class MsDbFun

        ''' <summary>
        ''' Returns a new, closed connection to the given connection string, or to the local database
        ''' when none is given; a database name, when given, replaces the string's Initial Catalog.
        ''' </summary>
        Public Shared Function NewConn(Optional ByVal parConnStr As String = Nothing, Optional ByVal parDbName As String = Nothing) As SqlConnection
            Dim builder As New SqlConnectionStringBuilder(If(parConnStr, ConfigurationManager.AppSettings("SqlDbConnStr")))
            If parDbName <> Nothing Then builder.InitialCatalog = parDbName
            Return New SqlConnection(builder.ConnectionString)
        End Function

        ''' <summary>
        ''' Fills a table from the command. A closed connection is opened and closed again; an open
        ''' one, and its transaction, are left as they are.
        ''' </summary>
        Public Shared Function GetDbTable(ByVal parSqlCm As SqlCommand, Optional ByVal parConn As SqlConnection = Nothing, _
                Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parTimeout As Integer = -1) As DataTable
            If parConn IsNot Nothing Then parSqlCm.Connection = parConn
            If parTrans IsNot Nothing Then parSqlCm.Transaction = parTrans
            If parTimeout >= 0 Then parSqlCm.CommandTimeout = parTimeout

            Dim dt As New DataTable
            Using adapter As New SqlDataAdapter(parSqlCm)
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Returns the first column of the first row the command selects; its connection is open.
        ''' </summary>
        Public Shared Function GetDbVal(ByVal parSqlCm As SqlCommand) As Object
            Return parSqlCm.ExecuteScalar()
        End Function

        ''' <summary>
        ''' Hands out the next number of parKeyFieldNo among the rows of parKeyValueYear, zero-padded
        ''' to parSerialLen. It runs in a transaction of its own, on its own connection (the caller's
        ''' transaction is not handed in), and keeps the last number it gave in sysSerialNo, so numbers
        ''' differ even while rows inserted with earlier numbers are not yet committed. They count on
        ''' from the table's own highest number.
        ''' </summary>
        Public Shared Function GetDbTableYearInc(ByVal parTable As String, ByVal parKeyFieldYear As String, ByVal parKeyValueYear As Integer, _
                ByVal parKeyFieldNo As String, ByVal parSerialLen As Integer, ByVal parUseInTrans As Boolean) As String
            Using conn As SqlConnection = NewConn()
                conn.Open()
                ' Read uncommitted, so SQL Server neither waits for the caller's uncommitted rows nor
                ' misses them.
                Dim trans As SqlTransaction = conn.BeginTransaction(IsolationLevel.ReadUncommitted)
                Dim sqlCmd As SqlCommand = conn.CreateCommand()
                sqlCmd.Transaction = trans
                sqlCmd.Parameters.AddWithValue("@parTable", parTable)
                sqlCmd.Parameters.AddWithValue("@parYear", parKeyValueYear)

                sqlCmd.CommandText = " Select snLastNo From sysSerialNo Where snTable=@parTable And snYear=@parYear "
                Dim lastNo As Object = GetDbVal(sqlCmd)
                sqlCmd.CommandText = " Select IsNull(Max(" & parKeyFieldNo & "), 0) From " & parTable & " Where " & parKeyFieldYear & "=@parYear "
                Dim nextNo As Integer = Math.Max(CInt(GetDbVal(sqlCmd)), If(lastNo Is Nothing, 0, CInt(lastNo))) + 1

                sqlCmd.Parameters.AddWithValue("@parLastNo", nextNo)
                If lastNo Is Nothing Then
                    sqlCmd.CommandText = " Insert Into sysSerialNo (snTable, snYear, snLastNo) Values (@parTable, @parYear, @parLastNo) "
                Else
                    sqlCmd.CommandText = " Update sysSerialNo Set snLastNo=@parLastNo Where snTable=@parTable And snYear=@parYear "
                End If
                sqlCmd.ExecuteNonQuery()
                trans.Commit()
                Return CStr(nextNo).PadLeft(parSerialLen, "0"c)
            End Using
        End Function
    End Class

    Public Class WebMsgFun

        ''' <summary>
        ''' Shows the message in an alert box when the page being rendered reaches the browser.
        ''' </summary>
        Public Shared Sub Show(ByVal parMsg As String)
            Dim page As Page = CType(HttpContext.Current.Handler, Page)
            page.ClientScript.RegisterStartupScript(GetType(WebMsgFun), parMsg, _
                "alert('" & HttpUtility.JavaScriptStringEncode(parMsg) & "');", True)
        End Sub
    End Class
End Namespace
