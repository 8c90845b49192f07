<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.Mobile_Default" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Web Suite Mobile - Login</title></head>
<body>
  <form id="form1" runat="server">
    <h3>Web Suite Mobile</h3>
    <p><asp:Label ID="Label1" runat="server" /></p>
    <p><asp:Label ID="Label2" runat="server" Text="User ID:" AssociatedControlID="Txt_Userid" />
       <asp:TextBox ID="Txt_Userid" runat="server" /></p>
    <p><asp:Label ID="Label3" runat="server" Text="Password:" AssociatedControlID="Txt_Passcode" />
       <asp:TextBox ID="Txt_Passcode" runat="server" TextMode="Password" /></p>
    <p><asp:Button ID="bn_login" runat="server" Text="Login" /></p>
    <p><asp:Label ID="lblStatus" runat="server" Visible="false" /></p>
  </form>
</body>
</html>
