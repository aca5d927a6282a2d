<%@ Page MasterPageFile="~/masterpages/Main.master" Inherits="Example.OrderHeaderListPage" Title="Orders" %>
<asp:Content ContentPlaceHolderID="Main" runat="server">
    <erp:DBDataSource ID="dsOrders" runat="server" ObjectName="OrderHeader" TableType="List" />
    <erp:FormTree ID="FormTree1" runat="server" />
    <erp:ActionPanel ID="ActionPanel1" runat="server" Actions="PostAll" />
    <erp:ShowSearchButton ID="btnShowSearch" runat="server" SearchPanelID="spOrders" />
    <erp:SearchPanel ID="spOrders" runat="server" GridID="gvOrders" Visible="false" />
    <asp:GridView ID="gvOrders" runat="server" DataSourceID="dsOrders" DataMember="OrderHeader" AutoGenerateColumns="false"
        AllowPaging="true" AllowSorting="true" DataKeyNames="CompanyID,DivisionID,DepartmentID,OrderNumber">
        <Columns>
            <erp:SelectionField />
            <erp:ChildLinkField Text="Open" TargetUrl="OrderHeaderDetail.aspx" TableType="Detail" />
            <asp:BoundField DataField="OrderNumber" HeaderText="Order" SortExpression="OrderNumber" />
            <asp:BoundField DataField="CustomerID" HeaderText="Customer" SortExpression="CustomerID" />
            <asp:BoundField DataField="Total" HeaderText="Total" SortExpression="Total" />
            <asp:CheckBoxField DataField="Posted" HeaderText="Posted" />
            <asp:ButtonField Text="Post" CommandName="action:PostOrder" />
        </Columns>
    </asp:GridView>
    <asp:Button ID="btnPostSelected" runat="server" Text="<%$ Translation: Post selected %>" CommandName="batch:PostOrder" CommandArgument="gvOrders" OnCommand="Command" />
    <asp:Button ID="btnNew" runat="server" Text="<%$ Translation: New order %>" CommandName="redirect:OrderHeaderDetail.aspx?new=1" OnCommand="Command" />
    <a id="lnkNew" href="OrderHeaderDetail.aspx?new=1">New order</a>
    <erp:BarChart ID="barTotals" runat="server" DataTextField="OrderNumber" DataValueField="Total" ImageWidth="400" ImageHeight="250" AutoDeleteOldFiles="true" />
    <erp:PieChart ID="pieTotals" runat="server" DataTextField="OrderNumber" DataValueField="Total" ImageWidth="400" ImageHeight="250" />
</asp:Content>
