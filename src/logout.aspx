<%@ Page Language="C#" Inherits="ALRAVIO.AbsoluteNewsManager.logout" %>
<html>
<head><title><%= apptitle %></title></head>
<body>
<h1><%= apptitle %></h1>
<p>You are signed out.</p>
</body>
</html>
