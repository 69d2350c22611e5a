Partial Public Class FrmImportBudget

    '''<summary>
    '''Form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TBYear 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBYear As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''CheckBox1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CheckBox1 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''BtnImport 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnImport As Global.System.Web.UI.WebControls.Button
End Class
