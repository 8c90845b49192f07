<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.mAddEditTE" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Time Entry</title></head>
<body>
  <form id="form1" runat="server">
    <h3><asp:Label ID="lblTitle" runat="server" /></h3>
    <p>Project: <asp:DropDownList ID="ddProjID" runat="server" AutoPostBack="true" />
      <asp:Label ID="lblProjectName" runat="server" /></p>
    <p>Activity: <asp:DropDownList ID="ddActID" runat="server" /></p>
    <p>Date: <asp:DropDownList ID="ddMonth" runat="server" /><asp:DropDownList ID="ddDay" runat="server" /><asp:DropDownList ID="ddYear" runat="server" /></p>
    <p>Hours: <asp:TextBox ID="txtHours" runat="server" /></p>
    <p>Description: <asp:TextBox ID="txtDescription" runat="server" MaxLength="255" /></p>
    <p><asp:CheckBox ID="chkBillable" runat="server" Text="Billable" />
      <asp:CheckBox ID="chkOT" runat="server" Text="Overtime" />
      <asp:CheckBox ID="chkApproved" runat="server" Text="Approved" /></p>
    <p>Memo: <asp:TextBox ID="txtMemo" runat="server" TextMode="MultiLine" Rows="3" /></p>
    <p><asp:Button ID="cmdSave" runat="server" Text="Save" /> <asp:Button ID="cmdCancel" runat="server" Text="Cancel" /></p>
    <p><asp:Label ID="lblMessage" runat="server" /></p>
  </form>
</body>
</html>
