<%@ Page AutoEventWireup="false" Inherits="QualeTo.dblogin" %>
<!DOCTYPE html>
<html>
<head><title>Sign in</title></head>
<body>
  <img src="images/<%= logoImageName %>" alt="" />
  <p><%= msg %></p>
  <p><a href="dblogin.aspx?authclient=google">Sign in with Google</a> <a href="dblogin.aspx?authclient=facebook">Sign in with Facebook</a></p>
  <p><%= privacyLink %> <%= termsLink %> <%= companyCopyright %></p>
</body>
</html>
