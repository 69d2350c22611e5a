' Stand-in for the larger program's sign-in, which is not part of this project: a plain form where a
' user gives the session values the pages read, then goes back to the page that CheckSession turned
' away. It checks no password. Registered in src/Web.config as SignIn.aspx.
Imports System.Text
Imports System.Web
Imports System.Web.SessionState

Public Class SignIn
    Implements IHttpHandler, IRequiresSessionState

    Private Shared ReadOnly SessionKeys() As String = {"Default_Year", "Default_Month", "Default_UnitNo", "Default_UserNo", _
        "Default_UserName", "Default_UnitName", "Default_RankNo", "Login_UnitName", "Login_UserName", "Login_UnitNo", _
        "Login_UserNo", "default_TeamNo", "default_TeamName"}

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        If context.Request.HttpMethod = "POST" Then
            For Each key As String In SessionKeys
                ' A value left empty is not set, as if the sign-in had none for it.
                context.Session(key) = If(context.Request.Form(key) = "", Nothing, context.Request.Form(key))
            Next
            context.Response.Redirect(If(context.Request.QueryString("ReturnUrl"), "FrmImportBudget.aspx"))
            Return
        End If

        Dim html As New StringBuilder("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>Sign in (stand-in)</title></head><body><form method=""post"">")
        For Each key As String In SessionKeys
            html.AppendFormat("<p><label>{0} <input name=""{0}"" value=""{1}""></label></p>", key, HttpUtility.HtmlAttributeEncode(CStr(context.Session(key))))
        Next
        html.Append("<input type=""submit"" value=""Sign in""></form></body></html>")
        context.Response.ContentType = "text/html"
        context.Response.Write(html.ToString())
    End Sub
End Class
