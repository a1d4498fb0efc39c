<%@ Page AutoEventWireup="false" Inherits="QualeTo.codeEditor" %>
<!DOCTYPE html>
<html>
<head><title><%= setup("companyName") %> code editor</title></head>
<body>
  <p>User <%= usr %>, account <%= acc %>, file <%= fil %>, record <%= rec %>, line <%= linenum %></p>
  <iframe id="editorFrame" src="<%= getFrameUrl() %>" width="100%" height="600"></iframe>
</body>
</html>
