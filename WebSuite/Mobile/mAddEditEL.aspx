<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.mAddEditEL" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Expense Log</title>
<script type="text/javascript">
  function NumericOnly(e) { var c = e.which || e.keyCode; return c < 32 || (c >= 48 && c <= 57) || c == 44 || c == 45 || c == 46; }
  function validateDates2(d, m, y) {
    var day = document.getElementById(d), month = document.getElementById(m), year = document.getElementById(y);
    var last = new Date(parseInt(year.value, 10), month.selectedIndex + 1, 0).getDate();
    if (day.selectedIndex + 1 > last) day.selectedIndex = last - 1;
  }
</script>
</head>
<body>
  <form id="form1" runat="server">
    <h3><asp:Label ID="lblTitle" runat="server" /></h3>
    <asp:Panel ID="pnlAddEditTE" runat="server">
      <p><asp:Label ID="lblProect" runat="server" AssociatedControlID="ddProjID" />
        <asp:DropDownList ID="ddProjID" runat="server" AutoPostBack="true" /></p>
      <p><asp:Label ID="lblName" runat="server" Text="Name:" AssociatedControlID="lblProjectName" />
        <asp:TextBox ID="lblProjectName" runat="server" ReadOnly="true" /></p>
      <p><asp:Label ID="lblExpense" runat="server" AssociatedControlID="ddExpID" />
        <asp:DropDownList ID="ddExpID" runat="server" /></p>
      <p><asp:Label ID="lblDate" runat="server" Text="Date:" AssociatedControlID="ddMonth" />
        <asp:DropDownList ID="ddMonth" runat="server" /><asp:DropDownList ID="ddDay" runat="server" /><asp:DropDownList ID="ddYear" runat="server" /></p>
      <p><asp:Label ID="lblUnits" runat="server" Text="Units:" AssociatedControlID="txtUnits" /> <asp:TextBox ID="txtUnits" runat="server" /></p>
      <p><asp:Label ID="lblCost" runat="server" Text="Cost:" AssociatedControlID="txtCost" /> <asp:TextBox ID="txtCost" runat="server" /></p>
      <p><asp:Label ID="lblMU" runat="server" Text="Markup %:" AssociatedControlID="txtMU" /> <asp:TextBox ID="txtMU" runat="server" /></p>
      <p><asp:Label ID="lblAmount" runat="server" Text="Amount:" AssociatedControlID="txtchgAmt" /> <asp:TextBox ID="txtchgAmt" runat="server" ReadOnly="true" /></p>
      <p><asp:CheckBox ID="chkBillable" runat="server" Text="Billable" />
        <asp:CheckBox ID="chkReimb" runat="server" Text="Reimbursable" />
        <asp:CheckBox ID="chkApproved" runat="server" Text="Approved" />
        <asp:CheckBox ID="chkSub" runat="server" Text="Subcontractor" Enabled="false" /></p>
      <p><asp:Label ID="lblDescription" runat="server" Text="Description:" AssociatedControlID="txtELDescription" />
        <asp:TextBox ID="txtELDescription" runat="server" MaxLength="100" /></p>
      <p><asp:Label ID="lblMemo" runat="server" Text="Memo:" AssociatedControlID="txtELMemo" />
        <asp:TextBox ID="txtELMemo" runat="server" TextMode="MultiLine" Rows="3" /></p>
      <p><asp:Label ID="lblSpace" runat="server" Text=" " />
        <asp:Button ID="cmdSave" runat="server" Text="Save" /> <asp:Button ID="cmdCancel" runat="server" Text="Cancel" /></p>
    </asp:Panel>
  </form>
</body>
</html>
