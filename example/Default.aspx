<%@ Page Inherits="Example.DefaultPage" %>
<html><body><form id="form1" runat="server"><asp:Label ID="lblHello" runat="server" /></form></body></html>
