<%@ Page MasterPageFile="~/masterpages/lookup-list.master" Inherits="Example.WarehousePopupPage" Title="Warehouse bins" %>
<asp:Content ContentPlaceHolderID="Main" runat="server">
    <erp:DBDataSource ID="dsBins" runat="server" ObjectName="WarehouseBins" TableType="List" />
    <asp:GridView ID="gvBins" runat="server" DataSourceID="dsBins" DataMember="WarehouseBins" AutoGenerateColumns="false"
        DataKeyNames="CompanyID,DivisionID,DepartmentID,WarehouseID,WarehouseBinID" OnSelectedIndexChanged="Choose">
        <Columns>
            <asp:ButtonField CommandName="Select" DataTextField="WarehouseBinID" />
            <asp:BoundField DataField="WarehouseID" HeaderText="Warehouse" />
        </Columns>
    </asp:GridView>
</asp:Content>
