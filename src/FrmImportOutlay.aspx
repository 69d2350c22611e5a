<%@ Page AutoEventWireup="false" Inherits="UI.GBA.Web.FrmImportOutlay" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>匯入用途別科目</title></head>
<body>
    <form id="Form1" method="post" runat="server">
        年度 <asp:TextBox id="TBYear" runat="server" MaxLength="3" />
        <asp:Button id="BtnShow" runat="server" Text="顯示" />
        <asp:DataGrid id="DataGrid1" runat="server" AutoGenerateColumns="False">
            <Columns>
                <asp:TemplateColumn HeaderText="選取">
                    <ItemTemplate><asp:CheckBox id="CBdgSelect" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="OulYear" HeaderText="年度" />
                <asp:BoundColumn DataField="OulCode" HeaderText="科目代號" />
                <asp:BoundColumn DataField="OulName" HeaderText="科目名稱" />
                <asp:BoundColumn DataField="OulLevel" HeaderText="層級" />
                <asp:BoundColumn DataField="ActCount" HeaderText="已匯入" />
            </Columns>
        </asp:DataGrid>
        <asp:Button id="BtnImport" runat="server" Text="匯入" />
    </form>
</body>
</html>
