<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.Billing_InvoiceTemplate" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Invoice Templates</title></head>
<body>
  <form id="form1" runat="server">
    <asp:Panel ID="pnlTB" runat="server">
      <asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
      <asp:ImageButton ID="cmdView" runat="server" AlternateText="View" /><asp:LinkButton ID="lnkView" runat="server" Text="View" />
      <asp:ImageButton ID="cmdOk" runat="server" AlternateText="OK" /><asp:LinkButton ID="lnkOk" runat="server" Text="OK" />
      <asp:ImageButton ID="cmdCancel" runat="server" AlternateText="Cancel" /><asp:LinkButton ID="lnkCancel" runat="server" Text="Cancel" />
    </asp:Panel>
    <div id="pnlHide" runat="server">
      <div id="DivleftTree" runat="server">
        <asp:Panel ID="pnlTreeView" runat="server"><asp:TreeView ID="tv" runat="server" PopulateNodesFromClient="false" /></asp:Panel>
      </div>
      <div id="DivRightPanel" runat="server">
        <asp:Panel ID="pnlImagePanel" runat="server"><asp:ImageButton ID="ImageButton1" runat="server" AlternateText="Preview" /></asp:Panel>
        <asp:TextBox ID="txtFind" runat="server" />
      </div>
    </div>
    <asp:HiddenField ID="VScrollPos" runat="server" />
  </form>
</body>
</html>
