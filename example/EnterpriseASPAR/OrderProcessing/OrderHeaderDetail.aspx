<%@ Page MasterPageFile="~/masterpages/Main.master" Inherits="Example.OrderHeaderDetailPage" Title="Order" %>
<asp:Content ContentPlaceHolderID="Main" runat="server">
    <erp:DBDataSource ID="dsOrder" runat="server" ObjectName="OrderHeader" TableType="Detail" />
    <erp:FormTree ID="FormTree1" runat="server" />
    <erp:ActionPanel ID="ActionPanel1" runat="server" Actions="__Edit;__Save;__Cancel;Memorize;PostOrder" />
    <span id="lockInfo"><%= LockInfo %></span>
    <erp:ClientCallbackControl ID="Callbacks1" runat="server">
        <erp:MemorizeCallbackLink Source="ActionPanel1:Memorize" Target="chkMemorize" DataFieldSource="Memorize" />
        <erp:CallbackLink Source="txtCustomerID" DataFieldSource="CustomerID" DataFieldTarget="CustomerName;CustomerPhone;CustomerPhone" Target="txtCustomerName;lblCustomerPhone;txtCustomerPhone" />
        <erp:CallbackLink Source="chkPosted" DataFieldSource="Posted" DataFieldTarget="Posted;Total" Target="lblPosted;txtTotal" />
    </erp:ClientCallbackControl>
    <asp:DetailsView ID="dvOrder" runat="server" DataSourceID="dsOrder" DataMember="OrderHeader" AutoGenerateRows="false"
        DataKeyNames="CompanyID,DivisionID,DepartmentID,OrderNumber">
        <Fields>
            <asp:BoundField DataField="OrderNumber" HeaderText="Order" />
            <asp:BoundField DataField="OrderDate" HeaderText="Date" />
            <asp:BoundField DataField="Total" HeaderText="Total" />
            <asp:BoundField DataField="LockedBy" HeaderText="Locked by" />
            <asp:CheckBoxField DataField="Posted" HeaderText="Posted" ReadOnly="true" />
        </Fields>
    </asp:DetailsView>
    <asp:FormView ID="fvOrder" runat="server" DataSourceID="dsOrder" DataMember="OrderHeader" DataKeyNames="CompanyID,DivisionID,DepartmentID,OrderNumber">
        <ItemTemplate>
            <asp:Label ID="lblCustomerID" runat="server" Text='<%# Eval("CustomerID") %>' />
            <asp:Label ID="lblCustomerName" runat="server" Text='<%# Eval("CustomerName") %>' />
            <asp:HyperLink ID="lnkCustomerOrders" runat="server" NavigateUrl='<%# Eval("CustomerID", "CustomerOrders.aspx?CustomerID={0}") %>' Text="Orders of this customer" />
            <asp:CheckBox ID="chkMemorize" runat="server" Enabled="false" Checked='<%# Eval("Memorize") %>' Text="Memorize" />
        </ItemTemplate>
        <EditItemTemplate>
            <asp:TextBox ID="txtCustomerID" runat="server" Text='<%# Bind("CustomerID") %>' />
            <erp:PopupControl ID="popCustomer" runat="server" TargetURL="CustomerPopup.aspx" ButtonText="..." PopupHeightPx="300" PopupWidthPx="400" Text='<%# Eval("CustomerID") %>' Value='<%# Eval("CustomerID") %>' AutoPostBack="true" OnChange="popCustomer_Change" />
            <asp:TextBox ID="txtCustomerName" runat="server" Text='<%# Bind("CustomerName") %>' />
            <asp:Label ID="lblCustomerPhone" runat="server" Text='<%# Eval("CustomerPhone") %>' />
            <asp:TextBox ID="txtCustomerPhone" runat="server" AutoPostBack="true" Text='<%# Bind("CustomerPhone") %>' />
            <asp:CheckBox ID="chkMemorize" runat="server" Checked='<%# Bind("Memorize") %>' Text="Memorize" />
            <asp:CheckBox ID="chkPosted" runat="server" Checked='<%# Bind("Posted") %>' Text="Posted" />
            <asp:Label ID="lblPosted" runat="server" />
            <asp:TextBox ID="txtTotal" runat="server" ReadOnly="true" Text='<%# Eval("Total") %>' />
        </EditItemTemplate>
    </asp:FormView>
    <asp:MultiView ID="mvTabs" runat="server" ActiveViewIndex="0">
        <asp:View ID="vOrder" runat="server">
            <asp:LinkButton ID="tabLines" runat="server" CommandName="SwitchViewByIndex" CommandArgument="1" Text="<%$ Translation: Lines %>" />
            <erp:GroupActionPanel ID="gapInvoices" runat="server" Title="<%$ Translation: Invoices %>" />
            <asp:GridView ID="gvInvoices" runat="server" EnableViewState="false" DataSourceID="dsOrder" DataMember="InvoiceHeader" AutoGenerateColumns="false"
                DataKeyNames="CompanyID,DivisionID,DepartmentID,InvoiceNumber">
                <Columns>
                    <erp:ChildLinkField Text="Open invoice" IsTransactionLink="true" TableType="Detail" />
                    <asp:BoundField DataField="InvoiceNumber" HeaderText="Invoice" />
                </Columns>
            </asp:GridView>
        </asp:View>
        <asp:View ID="vLines" runat="server">
            <asp:LinkButton ID="tabOrder" runat="server" CommandName="SwitchViewByIndex" CommandArgument="0" Text="<%$ Translation: Invoices %>" />
            <erp:GroupActionPanel ID="gapLines" runat="server" GroupType="LinkDetailGroup" DataSourceID="dsOrder" Title="<%$ Translation: Lines %>"
                TitleNew="New line" TitleEdit="Edit order" TargetTable="OrderDetail" TargetUrl="OrderDetailDetail.aspx" TargetViewID="fvOrder" />
            <erp:ChildLink ID="lnkAddInline" runat="server" DataSourceID="dsOrder" Inline="true" GridID="gvLines" TargetTable="OrderDetail" Text="Add line here" />
            <erp:SearchPanel ID="spLines" runat="server" GridID="gvLines" />
            <asp:GridView ID="gvLines" runat="server" DataSourceID="dsOrder" DataMember="OrderDetail" AutoGenerateColumns="false"
                DataKeyNames="CompanyID,DivisionID,DepartmentID,OrderNumber,LineNumber">
                <Columns>
                    <asp:CommandField ShowEditButton="true" ButtonType="Image" EditImageUrl="~/images/edit.gif" UpdateImageUrl="~/images/update.gif" CancelImageUrl="~/images/cancel.gif" />
                    <asp:CommandField ShowDeleteButton="true" ButtonType="Image" DeleteImageUrl="~/images/delete.gif" />
                    <erp:ChildLinkField Text="Open line" TargetUrl="OrderDetailDetail.aspx" />
                    <asp:BoundField DataField="LineNumber" HeaderText="Line" ReadOnly="true" />
                    <asp:BoundField DataField="ItemID" HeaderText="Item" />
                    <asp:BoundField DataField="Quantity" HeaderText="Qty" />
                </Columns>
            </asp:GridView>
        </asp:View>
    </asp:MultiView>
</asp:Content>
