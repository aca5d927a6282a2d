<%@ Page MasterPageFile="~/masterpages/Main.master" Inherits="EnterpriseASPClient.Core.PageBase" Title="Order line" %>
<asp:Content ContentPlaceHolderID="Main" runat="server">
    <erp:DBDataSource ID="dsLine" runat="server" ObjectName="OrderHeader" TableName="OrderDetail" TableType="Detail" />
    <erp:FormTree ID="FormTree1" runat="server" />
    <erp:ActionPanel ID="ActionPanel1" runat="server" Actions="__Edit;__Save;__Cancel" />
    <erp:ClientCallbackControl ID="Callbacks1" runat="server">
        <erp:CallbackLink Source="cmbWarehouse" DataFieldSource="WarehouseID" DataViewTarget="OrderDetail.WarehouseBins_Via_WarehouseBinID" ValueMemberTarget="WarehouseBinID" Target="cmbBin" />
    </erp:ClientCallbackControl>
    <asp:DetailsView ID="dvLine" runat="server" DataSourceID="dsLine" DataMember="OrderDetail" AutoGenerateRows="false"
        DataKeyNames="CompanyID,DivisionID,DepartmentID,OrderNumber,LineNumber">
        <Fields>
            <asp:BoundField DataField="OrderNumber" HeaderText="Order" />
            <asp:BoundField DataField="LineNumber" HeaderText="Line" />
            <asp:BoundField DataField="ItemID" HeaderText="Item" />
            <asp:BoundField DataField="Quantity" HeaderText="Qty" />
        </Fields>
    </asp:DetailsView>
    <erp:WarehouseSelector ID="whSelector" runat="server" TargetURL="WarehousePopup.aspx" ButtonText="..." PopupHeightPx="300" PopupWidthPx="400" AutoPostBack="true" />
    <asp:FormView ID="fvLine" runat="server" DataSourceID="dsLine" DataMember="OrderDetail" DataKeyNames="CompanyID,DivisionID,DepartmentID,OrderNumber,LineNumber">
        <ItemTemplate><span id="lineWarehouse"><%# Eval("WarehouseID") %>/<%# Eval("WarehouseBinID") %></span></ItemTemplate>
        <EditItemTemplate>
            <asp:DropDownList ID="cmbWarehouse" runat="server" DataSourceID="dsLine" DataMember="OrderDetail.Warehouses_Via_WarehouseID" DataTextField="WarehouseID" DataValueField="WarehouseID" SelectedValue='<%# Eval("WarehouseID") %>' />
            <asp:DropDownList ID="cmbBin" runat="server" />
        </EditItemTemplate>
    </asp:FormView>
</asp:Content>
