<%@ Page AutoEventWireup="false" Inherits="QualeTo.httperror" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Error</title></head>
<body>
  <img id="logo" runat="server" alt="" />
  <div id="disp" runat="server"></div>
  <div id="website" runat="server"></div>
</body>
</html>
