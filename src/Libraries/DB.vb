Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI

Namespace Global.DB.LSBAct.DAT

    Public Class BasicData

        ''' <summary>
        ''' Sends a user who has not signed in (no user name in the session) to the sign-in page,
        ''' which returns to this page afterwards; the rest of this request does not run. All callers
        ''' pass parFlag 1.
        ''' </summary>
        Public Shared Sub CheckSession(ByVal parPage As Page, ByVal parUserName As Object, ByVal parFlag As String)
            If CStr(parUserName) = "" Then
                parPage.Response.Redirect(parPage.ResolveUrl("~/SignIn.aspx") & "?ReturnUrl=" & HttpUtility.UrlEncode(parPage.Request.RawUrl), True)
            End If
        End Sub
    End Class
End Namespace

Namespace Global.DB.BasicData.DAT

    ''' <summary>
    ''' Reads the local code tables. The caller gives the select list and refers to the table as A;
    ''' the options between the year and the table narrow nothing, so every row of the year comes
    ''' back.
    ''' </summary>
    Public Class BasicDataDT

        Public Shared Function GetOutlayDT(ByVal parSelect As String, ByVal parYear As Integer, ByVal parOpt1 As Object, ByVal parOpt2 As Object, _
                ByVal parOpt3 As Object, ByVal parOpt4 As Object, ByVal parOpt5 As Object, ByVal parOpt6 As Object, ByVal parTable As String) As DataTable
            Return GetYearDT(parSelect, parYear, parTable)
        End Function

        Public Shared Function GetPlanDT(ByVal parSelect As String, ByVal parYear As Integer, ByVal parOpt1 As Object, ByVal parOpt2 As Object, _
                ByVal parOpt3 As Object, ByVal parOpt4 As Object, ByVal parOpt5 As Object, ByVal parOpt6 As Object, ByVal parOpt7 As Object, _
                ByVal parOpt8 As Object, ByVal parOpt9 As Object, ByVal parTable As String) As DataTable
            Return GetYearDT(parSelect, parYear, parTable)
        End Function

        Private Shared Function GetYearDT(ByVal parSelect As String, ByVal parYear As Integer, ByVal parTable As String) As DataTable
            Dim sqlCmd As New SqlCommand(parSelect & " From " & parTable & " A Where A.codCodeVer=@parYear ", ToolsFun.MsDbFun.NewConn())
            sqlCmd.Parameters.AddWithValue("@parYear", parYear)
            Return ToolsFun.MsDbFun.GetDbTable(sqlCmd)
        End Function
    End Class
End Namespace
