<%@ Page AutoEventWireup="false" Inherits="QualeTo.htmlEditor" %>
<!DOCTYPE html>
<html>
<head><title>Editor</title></head>
<body>
  <textarea id="editor" cols="80" rows="20"></textarea>
  <script>
    var htmlContent = "<%= htmlContent %>", printButton = "<%= printButton %>", htmlReadOnly = "<%= htmlReadOnly %>";
    document.getElementById("editor").value = htmlContent;
    document.getElementById("editor").readOnly = htmlReadOnly == "true";
  </script>
</body>
</html>
