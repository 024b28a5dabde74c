<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Calendar.aspx.vb" Inherits="DalreTra.Calendar" %>
<html>
<head><title>Trip Calendar</title></head>
<body>
<form id="Form1" method="post" runat="server">
<asp:Calendar id="Calendar1" runat="server" Width="100%" Height="600px" DayStyle-VerticalAlign="Top"></asp:Calendar>
</form>
</body>
</html>
