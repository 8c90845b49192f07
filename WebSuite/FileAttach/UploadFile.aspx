<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.FileAttach_UploadFile" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Attach File</title></head>
<body>
  <form id="form1" runat="server">
    <asp:Panel ID="pnlMain" runat="server">
      <p><asp:Label ID="Label1" runat="server" Text="Attach a file" /></p>
      <p><asp:Label ID="Label2" runat="server" Text="File:" /> <input type="file" id="myFile" runat="server" /></p>
      <p><asp:Button ID="cmdAttach" runat="server" Text="Attach" OnClientClick="document.getElementById('pnlWait').style.display='';" />
        <asp:Button ID="cmdCancel" runat="server" Text="Cancel" /></p>
    </asp:Panel>
    <asp:Panel ID="pnlWait" runat="server"><asp:Label ID="lblWait" runat="server" Text="Uploading, please wait..." /></asp:Panel>
  </form>
</body>
</html>
