<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.mDelete" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Delete</title></head>
<body>
  <form id="form1" runat="server">
    <p><asp:Label ID="lblMessage" runat="server" Text="Do you want to delete this entry?" /></p>
    <p><asp:Button ID="cmdYes" runat="server" Text="Yes" /> <asp:Button ID="cmdNo" runat="server" Text="No" /></p>
  </form>
</body>
</html>
