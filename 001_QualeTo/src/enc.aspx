<%@ Page AutoEventWireup="false" Inherits="QualeTo.enc" %>
<!DOCTYPE html>
<html>
<head><title>Configuration encryption</title></head>
<body>
  <form id="form1" runat="server">
    <div id="messages" runat="server"></div>
    <asp:Button ID="cxButton" runat="server" Text="Encrypt" />
  </form>
</body>
</html>
