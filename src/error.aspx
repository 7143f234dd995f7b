<%@ Page Language="vb" %>
<html>
<body>
<p><%= Server.HtmlEncode(Request.QueryString("info")) %></p>
</body>
</html>
