<%@ Page AutoEventWireup="false" Inherits="QualeTo.uploadTest" %>
<!DOCTYPE html>
<html>
<head><title>Upload test</title></head>
<body><p>An upload session is set up: the upload cookie and its keyStore entry.</p></body>
</html>
