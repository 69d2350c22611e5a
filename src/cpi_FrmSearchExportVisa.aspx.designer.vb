Partial Public Class FrmSearchExportVisa

    '''<summary>
    '''Form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改的話，請將宣告從 Designer 檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TBAcmWordNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改的話，請將宣告從 Designer 檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents TBAcmWordNum As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''BtnOK 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改的話，請將宣告從 Designer 檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents BtnOK As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
