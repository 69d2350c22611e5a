<%@ Page AutoEventWireup="false" Inherits="UI.GBA.Web.FrmImportPlan" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>匯入計畫科目</title></head>
<body>
    <form id="Form1" method="post" runat="server">
        年度 <asp:TextBox id="TBYear" runat="server" MaxLength="3" />
        <asp:DropDownList id="DDLType" runat="server">
            <asp:ListItem Value="0">自有預算</asp:ListItem>
            <asp:ListItem Value="1">代收款</asp:ListItem>
        </asp:DropDownList>
        <asp:Button id="BtnShow" runat="server" Text="顯示" />
        <asp:DataGrid id="DataGrid1" runat="server" AutoGenerateColumns="False">
            <Columns>
                <asp:TemplateColumn HeaderText="選取">
                    <ItemTemplate><asp:CheckBox id="CBdgSelect" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="PlanYear" HeaderText="年度" />
                <asp:BoundColumn DataField="PlanCode" HeaderText="計畫代號" />
                <asp:BoundColumn DataField="PlanName" HeaderText="計畫名稱" />
                <asp:BoundColumn DataField="PlanLevel" HeaderText="層級" />
                <asp:TemplateColumn />
                <asp:BoundColumn DataField="PlanAliasNo" HeaderText="預算編號" />
                <asp:BoundColumn DataField="PlanLevelEnd" HeaderText="末層" />
                <asp:BoundColumn DataField="PlanAliasNo1" HeaderText="分支計畫" />
                <asp:BoundColumn DataField="ActCount" HeaderText="已匯入" />
                <asp:BoundColumn DataField="plnAbatedKind" HeaderText="沖銷類別" />
            </Columns>
        </asp:DataGrid>
        <asp:Button id="BtnImport" runat="server" Text="匯入" />
    </form>
</body>
</html>
