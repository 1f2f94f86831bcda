<%@ Page Language="C#" AutoEventWireup="false" Inherits="vbWebMailClient.WebForm1" %>
<!DOCTYPE html>
<html>
<head><title>vbWebMailClient</title></head>
<body>
<form id="Form1" runat="server">
  Server <asp:TextBox ID="txtServer" runat="server" />
  User name <asp:TextBox ID="txtUserName" runat="server" />
  Password <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" />
  <asp:Button ID="Button1" runat="server" Text="Connetti" />
  <asp:Button ID="Button2" runat="server" Text="Disconnetti" />
  <asp:Table ID="Table2" runat="server" />
  <asp:Label ID="txtMessages" runat="server" style="white-space: pre-line" />
</form>
</body>
</html>
