<%@ Page AutoEventWireup="false" Inherits="WebTestSecurite.WebForm1" %>
<html>
<body>
<form id="Form1" runat="server">
<asp:Label id="Label1" runat="server" /><br>
<asp:Button id="Button1" Text="Logout" runat="server" />
<asp:Button id="Button2" Text="Authors" runat="server" /><br>
<asp:Label id="Label2" runat="server" />
<asp:DataGrid id="DataGrid1" runat="server" />
</form>
</body>
</html>
