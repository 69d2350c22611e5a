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
        ''' Returns the next number of parKeyFieldNo among the rows of parKeyValueYear, one above the
        ''' highest, zero-padded to parSerialLen. With parUseInTrans it reads on the caller's connection
        ''' and transaction, so the caller's uncommitted inserts and deletes count; else on a
        ''' connection of its own.
        ''' </summary>
        Public Shared Function GetDbTableYearInc(ByVal parTable As String, ByVal parKeyFieldYear As String, ByVal parKeyValueYear As Integer, _
                ByVal parKeyFieldNo As String, ByVal parSerialLen As Integer, ByVal parUseInTrans As Boolean, _
                Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As String
            Dim conn As SqlConnection = If(parUseInTrans, parConn, NewConn())
            Dim sqlCmd As SqlCommand = conn.CreateCommand()
            If parUseInTrans Then sqlCmd.Transaction = parTrans Else conn.Open()
            Try
                sqlCmd.CommandText = " Select IsNull(Max(" & parKeyFieldNo & "), 0) + 1 From " & parTable & " Where " & parKeyFieldYear & "=@parYear "
                sqlCmd.Parameters.AddWithValue("@parYear", parKeyValueYear)
                Return CStr(GetDbVal(sqlCmd)).PadLeft(parSerialLen, "0"c)
            Finally
                sqlCmd.Dispose()
                If Not parUseInTrans Then conn.Dispose()
            End Try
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
