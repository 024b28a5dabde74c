<%@ Page Language="vb" AutoEventWireup="false" Codebehind="CalendarDetail.aspx.vb" Inherits="DalreTra.CalendarDetail" %>
<html>
<head><title>Calendar Note</title></head>
<body>
<h3><%: Request.QueryString("shortText") %></h3>
<p><%: Request.QueryString("longText") %></p>
</body>
</html>
