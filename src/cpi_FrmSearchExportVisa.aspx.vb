' A web page class whose only code is an empty load handler.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Class FrmSearchExportVisa
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
