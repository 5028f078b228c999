<%@ Page AutoEventWireup="false" Inherits="welrelin.WebForm1" %>
<%@ Register TagPrefix="uc1" TagName="whois" Src="UserControl1.ascx" %>
<%@ Register TagPrefix="uc1" TagName="query" Src="UserControl_query.ascx" %>
<!DOCTYPE html>
<html>
<head>
	<meta charset="utf-8">
	<title>域名查询</title>
</head>
<body>
	<form id="Form1" method="post" runat="server">
		<uc1:whois id="Whois1" runat="server"></uc1:whois>
		<hr>
		<uc1:query id="Query1" runat="server"></uc1:query>
	</form>
</body>
</html>
