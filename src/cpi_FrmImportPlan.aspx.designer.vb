Partial Public Class FrmImportPlan

    '''<summary>
    '''Form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改的話，請將宣告從 Designer 檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TBYear 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改的話，請將宣告從 Designer 檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents TBYear As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''BtnShow 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改的話，請將宣告從 Designer 檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents BtnShow As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''DDLType 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改的話，請將宣告從 Designer 檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents DDLType As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DataGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改的話，請將宣告從 Designer 檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''BtnImport 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改的話，請將宣告從 Designer 檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents BtnImport As Global.System.Web.UI.WebControls.Button
End Class
