<%@ Page AutoEventWireup="false" Inherits="QualeTo.reload" %>
<!DOCTYPE html>
<html>
<head><title>Reload</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
