<%@ Control %>
<h1><asp:Label ID="lblPageHeader" runat="server" Text="Enterprise" /></h1>
