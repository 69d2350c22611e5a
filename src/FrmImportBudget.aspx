<%@ Page AutoEventWireup="false" Inherits="UI.GBA.Web.FrmImportBudget" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>匯入預算資料</title></head>
<body>
    <form id="Form1" method="post" runat="server">
        年度 <asp:TextBox id="TBYear" runat="server" MaxLength="3" />
        <asp:CheckBox id="CheckBox1" runat="server" Text="覆寫現有資料" />
        <asp:Button id="BtnImport" runat="server" Text="匯入" />
    </form>
</body>
</html>
