<%@ Page AutoEventWireup="false" Inherits="QualeTo.status" %>
<!DOCTYPE html>
<html>
<head><title>Status</title></head>
<body>
  <form id="form1" runat="server"><div id="dstat" runat="server"></div></form>
</body>
</html>
