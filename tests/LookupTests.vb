Imports Xunit

''' <summary>
''' Label and table values below are compared against these; an empty result table is Table followed
''' directly by "&lt;/table&gt;".
''' </summary>
Public Module Expected
	Public Const Table As String = "<table width=350 border=0 cellpadding=1 style='font-size:11px'>"
	Public Const Expired As String = "域名查询程序使用期限已过"
End Module

''' <summary>
''' Every class in the "site" collection shares one SiteFixture, so the site starts once and these
''' tests do not run in parallel with each other.
''' </summary>
<Collection("site")>
Public Class PageTests
	<Fact>
	Public Sub Page_holds_both_lookups_with_their_results_hidden()
		Dim page As New Browser()
		page.Open()
		Assert.Equal("", page.Box("Whois1$StrDomain"))
		Assert.Equal("", page.Box("Query1$StrDomain"))
		Assert.Contains("name=""Query1$Ext$4"" value="".com.cn""", page.Html)
		Assert.Null(page.Label("Whois1_showresult"))
		Assert.Null(page.Label("Query1_showit"))
	End Sub
End Class

''' <summary>UserControl1.ascx (class whois): one name with one chosen extension.</summary>
<Collection("site")>
Public Class WhoisTests
	<Theory>
	<InlineData(".com")>
	<InlineData(".com.cn")>
	Public Sub Valid_name_ends_in_the_expiry_message(extension As String)
		Dim page As New Browser()
		page.Open()
		' The single Whois1$ext value picks the extension, and Whois1$query names the button that
		' triggers this control's lookup.
		page.Submit("Whois1$StrDomain", "example", "Whois1$ext", extension, "Whois1$query", "查询")
		Assert.Contains(Expired, page.Label("Whois1_resultOutput"))
		Assert.Equal(Table & "</table>", page.Label("Whois1_ifregistered"))
		Assert.Equal("查询结果", page.Label("Whois1_showresult"))
		Assert.Equal("", page.Box("Whois1$StrDomain"))
	End Sub

	<Theory>
	<InlineData("ab", "域名输入不合法")>
	<InlineData("www", "域名前不要加 www")>
	<InlineData("abc.def.ghi", "域名不合法")>
	Public Sub Name_checks_refuse_the_lookup(name As String, message As String)
		Dim page As New Browser()
		page.Open()
		page.Submit("Whois1$StrDomain", name, "Whois1$ext", ".com", "Whois1$query", "查询")
		Assert.Contains(">" & message, page.Label("Whois1_resultOutput"))
		Assert.Equal("", page.Label("Whois1_ifregistered"))
	End Sub

	<Fact>
	Public Sub Postback_with_an_empty_box_clears_the_old_result()
		Dim page As New Browser()
		page.Open()
		page.Submit("Whois1$StrDomain", "example", "Whois1$ext", ".com", "Whois1$query", "查询")
		' The second post presses Query1's button with both boxes empty, so the Whois1 labels from
		' the first post must come back blank and its heading hidden.
		page.Submit("Whois1$StrDomain", "", "Whois1$ext", ".com", "Query1$StrDomain", "", "Query1$MultiQuery", "查询")
		Assert.Equal("", page.Label("Whois1_ifregistered"))
		Assert.Equal("", page.Label("Whois1_resultOutput"))
		Assert.Null(page.Label("Whois1_showresult"))
	End Sub

	<Fact>
	Public Sub Dowhois_decodes_just_the_bytes_read_across_reads()
		Assert.Equal("域名 welrelin.cn 未注册<br>", WhoisReply.Through(AddressOf New welrelin.whois().Dowhois))
	End Sub
End Class

''' <summary>UserControl_query.ascx (class query): a bare name against every ticked extension.</summary>
<Collection("site")>
Public Class QueryTests
	<Fact>
	Public Sub Valid_name_gives_the_table_with_only_its_footer()
		Dim page As New Browser()
		page.Open()
		page.Submit("Query1$StrDomain", "example", "Query1$Ext$0", ".com", "Query1$Ext$1", ".net", "Query1$Ext$4", ".com.cn", "Query1$MultiQuery", "查询")
		Assert.Equal(Table & "<tr><td colspan=3>Powered by <a href='http://www.whoisdesk.example' target='blank'> WelreLin 2.0 </a></td></tr></table>", page.Label("Query1_ifregistered"))
		Assert.Equal("查询结果", page.Label("Query1_showit"))
		Assert.Equal("", page.Box("Query1$StrDomain"))
	End Sub

	<Theory>
	<InlineData("abc.com", "域名不合法")>
	<InlineData("ab", "域名输入不合法")>
	<InlineData("www", "域名前不要加 www")>
	Public Sub Name_checks_refuse_the_lookup(name As String, message As String)
		Dim page As New Browser()
		page.Open()
		page.Submit("Query1$StrDomain", name, "Query1$Ext$0", ".com", "Query1$MultiQuery", "查询")
		Assert.Contains(">" & message, page.Label("Query1_resultOutput"))
		Assert.Equal("", page.Label("Query1_ifregistered"))
		Assert.Null(page.Label("Query1_showit"))
	End Sub

	<Fact>
	Public Sub Dowhois_decodes_just_the_bytes_read_across_reads()
		Assert.Equal("域名 welrelin.cn 未注册<br>", WhoisReply.Through(AddressOf New welrelin.query().Dowhois))
	End Sub
End Class
