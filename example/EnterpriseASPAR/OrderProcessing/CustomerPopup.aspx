<%@ Page MasterPageFile="~/masterpages/lookup-list.master" Inherits="Example.CustomerPopupPage" Title="Customers" %>
<asp:Content ContentPlaceHolderID="Main" runat="server">
    <erp:DBDataSource ID="dsCustomers" runat="server" ObjectName="Customers" TableType="List" />
    <asp:GridView ID="gvCustomers" runat="server" DataSourceID="dsCustomers" DataMember="Customers" AutoGenerateColumns="false"
        DataKeyNames="CompanyID,DivisionID,DepartmentID,CustomerID" OnSelectedIndexChanged="Choose">
        <Columns>
            <asp:ButtonField CommandName="Select" DataTextField="CustomerID" />
            <asp:BoundField DataField="CustomerName" HeaderText="Name" />
        </Columns>
    </asp:GridView>
    <input type="button" value="Close" onclick="parent.window.closePopup(document)" />
</asp:Content>
