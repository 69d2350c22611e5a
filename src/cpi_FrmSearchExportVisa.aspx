<%@ Page AutoEventWireup="false" Inherits="UI.GBA.Web.FrmSearchExportVisa" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>查詢匯出簽證</title></head>
<body>
    <form id="Form1" method="post" runat="server">
        字號 <asp:TextBox id="TBAcmWordNum" runat="server" />
        <input type="button" id="BtnOK" runat="server" value="確定" />
    </form>
</body>
</html>
