<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.Mobile_mNavigator" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Web Suite Mobile</title></head>
<body>
  <form id="form1" runat="server">
    <p><a href="mTimeViewer.aspx"><asp:Image ID="Image1" runat="server" AlternateText="Time Entries" /></a></p>
    <p><a href="mAddEditTE.aspx"><asp:Image ID="Image2" runat="server" AlternateText="New Time Entry" /></a></p>
    <p><a href="mExpViewer.aspx"><asp:Image ID="Image3" runat="server" AlternateText="Expense Entries" /></a></p>
    <p><a href="mAddEditEL.aspx"><asp:Image ID="Image4" runat="server" AlternateText="New Expense Entry" /></a></p>
    <p><a href="../Message/MessageCompose.aspx"><asp:Image ID="Image5" runat="server" AlternateText="Messages" /></a></p>
    <p><a href="../Billing/InvoiceTemplate.aspx"><asp:Image ID="Image6" runat="server" AlternateText="Invoice Templates" /></a></p>
    <p><a href="Default.aspx?Action=Logout"><asp:Image ID="Image7" runat="server" AlternateText="Logout" /></a></p>
    <p><asp:HyperLink ID="hlnkSupport" runat="server" NavigateUrl="mailto:support@example.com" Text="Support" /></p>
  </form>
</body>
</html>
