<%@ Control AutoEventWireup="false" Inherits="welrelin.whois" %>
<p>
	<asp:TextBox id="StrDomain" runat="server"></asp:TextBox>
	<asp:DropDownList id="ext" runat="server">
		<asp:ListItem>.com</asp:ListItem>
		<asp:ListItem>.net</asp:ListItem>
		<asp:ListItem>.org</asp:ListItem>
		<asp:ListItem>.cn</asp:ListItem>
		<asp:ListItem>.com.cn</asp:ListItem>
		<asp:ListItem>.gov</asp:ListItem>
		<asp:ListItem>.biz</asp:ListItem>
		<asp:ListItem>.info</asp:ListItem>
		<asp:ListItem>.edu</asp:ListItem>
		<asp:ListItem>.cc</asp:ListItem>
		<asp:ListItem>.name</asp:ListItem>
		<asp:ListItem>.tv</asp:ListItem>
		<asp:ListItem>.sh</asp:ListItem>
	</asp:DropDownList>
	<asp:Button id="query" runat="server" Text="查询"></asp:Button>
</p>
<asp:Label id="showresult" runat="server">查询结果</asp:Label>
<asp:Label id="ifregistered" runat="server"></asp:Label>
<asp:Label id="resultOutput" runat="server"></asp:Label>
