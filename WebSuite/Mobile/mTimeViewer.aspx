<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.Mobile_mTimeViewer" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Time Entries</title></head>
<body>
  <form id="form1" runat="server">
    <asp:Panel ID="pnlAddEditTE" runat="server">
      <asp:HyperLink ID="lnkNew" runat="server" NavigateUrl="mAddEditTE.aspx" Text="New" />
      <asp:HyperLink ID="lnlMemu" runat="server" NavigateUrl="mNavigator.aspx" Text="Menu" />
      <asp:HyperLink ID="lnkLogout" runat="server" NavigateUrl="Default.aspx?Action=Logout" Text="Logout" />
    </asp:Panel>
    <p><asp:Label ID="lblPeriod" runat="server" Text="Period:" AssociatedControlID="ddPeriod" />
      <asp:DropDownList ID="ddPeriod" runat="server" AutoPostBack="true">
        <asp:ListItem Value="Today">Today</asp:ListItem>
        <asp:ListItem Value="This Week">This Week</asp:ListItem>
        <asp:ListItem Value="Last Week">Last Week</asp:ListItem>
        <asp:ListItem Value="This Month" Selected="True">This Month</asp:ListItem>
        <asp:ListItem Value="Last Month">Last Month</asp:ListItem>
        <asp:ListItem Value="This Year">This Year</asp:ListItem>
        <asp:ListItem Value="Last Year">Last Year</asp:ListItem>
        <asp:ListItem Value="All">All</asp:ListItem>
      </asp:DropDownList>
      <asp:Button ID="cmdRefresh" runat="server" Text="Refresh" /></p>
    <p><asp:Label ID="Label4" runat="server" Text="Filter:" AssociatedControlID="ddApplyFilters" />
      <asp:DropDownList ID="ddApplyFilters" runat="server" AutoPostBack="true">
        <asp:ListItem Value="">All</asp:ListItem>
        <asp:ListItem Value="Submitted">Submitted</asp:ListItem>
        <asp:ListItem Value="Un-Submitted">Un-Submitted</asp:ListItem>
        <asp:ListItem Value="Approved">Approved</asp:ListItem>
        <asp:ListItem Value="Un-Approved">Un-Approved</asp:ListItem>
        <asp:ListItem Value="Rejected">Rejected</asp:ListItem>
      </asp:DropDownList></p>
    <asp:DataGrid ID="gridTE" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowCustomPaging="true" PageSize="10" AllowSorting="true">
      <Columns>
        <asp:BoundColumn DataField="TEDate" HeaderText="Date" SortExpression="TimeEntry.TEDate" DataFormatString="{0:d}" />
        <asp:BoundColumn DataField="ProjectID" HeaderText="Project" SortExpression="TimeEntry.ProjectID" />
        <asp:BoundColumn DataField="ActivityID" HeaderText="Activity" SortExpression="TimeEntry.ActivityID" />
        <asp:BoundColumn DataField="aHours" HeaderText="Hours" SortExpression="TimeEntry.aHours" DataFormatString="{0:0.00}" />
        <asp:BoundColumn DataField="TEDescription" HeaderText="Description" SortExpression="TimeEntry.TEDescription" />
        <asp:TemplateColumn>
          <ItemTemplate>
            <asp:LinkButton runat="server" CommandName="Edit" CommandArgument='<%# Eval("TEID") %>' Text="Edit" />
            <asp:LinkButton runat="server" CommandName="Delete" CommandArgument='<%# Eval("TEID") %>' Text="Delete" />
          </ItemTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
    <asp:Label ID="lblmessage" runat="server" />
  </form>
</body>
</html>
