<%@ Page MasterPageFile="~/masterpages/Main.master" Inherits="EnterpriseASPClient.Core.PageBase" Title="Invoice" %>
<asp:Content ContentPlaceHolderID="Main" runat="server">
    <erp:DBDataSource ID="dsInvoice" runat="server" ObjectName="InvoiceHeader" TableType="Detail" />
    <erp:FormTree ID="FormTree1" runat="server" />
    <erp:ActionPanel ID="ActionPanel1" runat="server" Actions="__Edit;__Save;__Cancel" />
    <asp:DetailsView ID="dvInvoice" runat="server" DataSourceID="dsInvoice" DataMember="InvoiceHeader" AutoGenerateRows="true" />
</asp:Content>
