<%@ Page MasterPageFile="~/masterpages/Main.master" Inherits="EnterpriseASPClient.Core.PageBase" Title="Orders of a customer" %>
<asp:Content ContentPlaceHolderID="Main" runat="server">
    <erp:DBDataSource ID="dsCustomerOrders" runat="server" ObjectName="OrderHeader" TableType="List" ListKeys="CustomerID" />
    <asp:GridView ID="gvOrders" runat="server" DataSourceID="dsCustomerOrders" DataMember="OrderHeader" AutoGenerateColumns="false" AllowPaging="true">
        <Columns>
            <asp:BoundField DataField="OrderNumber" HeaderText="Order" />
            <asp:BoundField DataField="CustomerID" HeaderText="Customer" />
        </Columns>
    </asp:GridView>
</asp:Content>
