<%@ Page AutoEventWireup="false" Inherits="WebTestSecurite.login" %>
<html>
<body>
<form id="Form1" runat="server">
User <asp:TextBox id="TextBox1" runat="server" /><asp:RequiredFieldValidator ControlToValidate="TextBox1" ErrorMessage="*" runat="server" /><br>
Password <asp:TextBox id="TextBox2" TextMode="Password" runat="server" /><asp:RequiredFieldValidator ControlToValidate="TextBox2" ErrorMessage="*" runat="server" /><br>
<asp:Button id="Button1" Text="Login" runat="server" /><br>
<asp:Label id="Label1" runat="server" />
</form>
</body>
</html>
