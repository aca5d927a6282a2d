<%@ Page MasterPageFile="~/masterpages/Main.master" Inherits="Example.DefaultPage" Title="Root" %>
<asp:Content ContentPlaceHolderID="Main" runat="server">
    <h2><asp:Label ID="lblRoot" runat="server" Text="<%$ Translation: Root %>" /></h2>
    <erp:FormTree ID="FormTree1" runat="server" />
    <ul>
        <li><asp:HyperLink ID="lnkOrders" runat="server" NavigateUrl="~/EnterpriseASPAR/OrderProcessing/OrderHeaderList.aspx" Text="<%$ Translation: Orders %>" /></li>
        <li><a href="Default.aspx?theme=Blue">Blue theme</a> | <a href="Default.aspx?theme=">No theme</a></li>
    </ul>
</asp:Content>
