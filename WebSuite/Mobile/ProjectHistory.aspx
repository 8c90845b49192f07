<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.ProjectHistory" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Project History</title></head>
<body>
  <form id="form1" runat="server">
    <asp:Panel ID="Panel1" runat="server">
      <p><asp:Label ID="lblProjHistory" runat="server" />
        <asp:ImageButton ID="cmdClose" runat="server" AlternateText="Close" />
        <asp:LinkButton ID="lnkClose" runat="server" Text="Close" /></p>
      <asp:RadioButtonList ID="rblProjectHistory" runat="server" AutoPostBack="true" RepeatDirection="Horizontal">
        <asp:ListItem>Invoices</asp:ListItem>
        <asp:ListItem>Purchase Order</asp:ListItem>
        <asp:ListItem>Vendor Bill</asp:ListItem>
      </asp:RadioButtonList>
      <p><asp:Label ID="Label4" runat="server" Text="Rows per page:" AssociatedControlID="ddRows" />
        <asp:DropDownList ID="ddRows" runat="server" AutoPostBack="true">
          <asp:ListItem>10</asp:ListItem>
          <asp:ListItem>25</asp:ListItem>
          <asp:ListItem>50</asp:ListItem>
          <asp:ListItem>100</asp:ListItem>
        </asp:DropDownList></p>
    </asp:Panel>
    <asp:DataGrid ID="grdProjectHistory" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowCustomPaging="true" AllowSorting="true">
      <Columns>
        <asp:BoundColumn DataField="TranType" HeaderText="Type" SortExpression="TranType" />
        <asp:BoundColumn DataField="TranDate" HeaderText="Date" SortExpression="TranDate" DataFormatString="{0:d}" />
        <asp:BoundColumn DataField="Invoice" HeaderText="Invoice" SortExpression="Invoice" />
        <asp:BoundColumn DataField="Amount" HeaderText="Amount" SortExpression="Amount" DataFormatString="{0:0.00}" />
      </Columns>
    </asp:DataGrid>
    <asp:Panel ID="pnlBottom" runat="server">
      <p><asp:Label ID="lblProjID" runat="server" /><br />
        <asp:Label ID="lblProjName" runat="server" /><br />
        <asp:Label ID="lblTotAmt" runat="server" /></p>
    </asp:Panel>
  </form>
</body>
</html>
