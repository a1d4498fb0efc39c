<%@ Page AutoEventWireup="false" Inherits="QualeTo.emailTest" %>
<!DOCTYPE html>
<html>
<head><title>E-mail test</title></head>
<body>
  <form method="post" action="emailTest.aspx">
    From <input name="tfrom" value="<%= myFromVal %>" /> Sender <input name="msgsender" value="<%= mySenderVal %>" />
    To <input name="tto" value="<%= myToVal %>" /> CC <input name="CC" value="<%= myCCVal %>" /> BCC <input name="BCC" value="<%= myBCCVal %>" />
    <input type="submit" value="Send" />
  </form>
  <p id="result"><%= sResult %></p>
</body>
</html>
