<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.Message_MessageCompose" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Compose Message</title>
  <script type="text/javascript">
    function CleanString(box) { box.value = box.value.replace(/[<>]/g, ""); }
    function gf_DisplayUpdateAddMessage(text) { alert(text); }
  </script>
</head>
<body>
  <form id="form1" runat="server">
    <asp:Panel ID="pnlTB" runat="server">
      <asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
      <asp:ImageButton ID="cmdLinkFile" runat="server" AlternateText="Attach" /><asp:LinkButton ID="lnkLinkFile" runat="server" Text="Attach" />
      <asp:ImageButton ID="cmdSend" runat="server" AlternateText="Send" /><asp:LinkButton ID="lnkSend" runat="server" Text="Send" />
      <asp:ImageButton ID="cmdCancel" runat="server" AlternateText="Cancel" /><asp:LinkButton ID="lnkCancel" runat="server" Text="Cancel" />
      <asp:ImageButton ID="cmdClose" runat="server" AlternateText="Close" /><asp:LinkButton ID="lnkClose" runat="server" Text="Close" />
    </asp:Panel>
    <asp:Panel ID="Panel2" runat="server">
      <asp:LinkButton ID="lnkComposeMessage" runat="server" Text="Compose" />
      <asp:LinkButton ID="lnkSendItem" runat="server" Text="Sent Items" />
      <asp:LinkButton ID="lnkInbox" runat="server" Text="Inbox" />
    </asp:Panel>
    <asp:Panel ID="Panel3" runat="server">
      <p><asp:Label ID="Label1" runat="server" Text="To:" />
        <asp:RadioButton ID="radioEmployee" runat="server" GroupName="Recipients" Text="Employees" Checked="true" AutoPostBack="true" />
        <asp:TextBox ID="txtEmployeeIDS" runat="server" ReadOnly="true" />
        <asp:ImageButton ID="Image1" runat="server" AlternateText="Choose" />
        <asp:HiddenField ID="CountHiddenField" runat="server" /></p>
      <asp:Panel ID="PanEmp" runat="server">
        <asp:DataGrid ID="gridEmployee" runat="server" AutoGenerateColumns="false">
          <Columns>
            <asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="chkSelect" runat="server" /></ItemTemplate></asp:TemplateColumn>
            <asp:BoundColumn DataField="EmployeeID" HeaderText="Employee" />
          </Columns>
        </asp:DataGrid>
      </asp:Panel>
      <p><asp:RadioButton ID="radioEmployeeGroup" runat="server" GroupName="Recipients" Text="Group" AutoPostBack="true" />
        <asp:DropDownList ID="ddEmployeeGroup" runat="server" Enabled="false" /></p>
      <p><asp:Label ID="Label3" runat="server" Text="Action:" AssociatedControlID="ddDiplayOption" />
        <asp:DropDownList ID="ddDiplayOption" runat="server" /></p>
      <p><asp:Label ID="Label2" runat="server" Text="Message:" AssociatedControlID="txtMessage" /><br />
        <asp:TextBox ID="txtMessage" runat="server" TextMode="MultiLine" Rows="6" Columns="40" /></p>
    </asp:Panel>
  </form>
</body>
</html>
