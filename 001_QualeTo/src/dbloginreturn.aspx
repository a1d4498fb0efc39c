<%@ Page AutoEventWireup="false" Inherits="QualeTo.dbloginreturn" %>
<!DOCTYPE html>
<html>
<head><title>Sign in</title></head>
<body><p>The sign-in could not be completed. <a href="dblogin.aspx">Try again</a>.</p></body>
</html>
