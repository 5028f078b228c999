Option Strict On

Imports System.Text.RegularExpressions


''' <summary>
''' Looks up one name: a click checks the typed name joined to the one chosen extension, asks a
''' whois server about it and fills two labels. Precheck, QueryServer and Dowhois share the fields
''' Domaine, StrResult and IfReg, and they run in that order within a click. QueryServer rebuilds
''' the name, calls Dowhois, and then sorts the reply into a one-row status table. The HTML-encoded
''' raw reply goes to resultOutput.
''' </summary>
Public Class whois
	Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Private designerPlaceholderDeclaration As System.Object

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

	Protected WithEvents StrDomain As System.Web.UI.WebControls.TextBox
	Protected WithEvents ext As System.Web.UI.WebControls.DropDownList
	''' <summary>
	''' Text box plus the selected extension; both Precheck and QueryServer rebuild it.
	''' </summary>
	Dim Domaine As String
	Dim StrResult As String
	Protected WithEvents query As System.Web.UI.WebControls.Button
	Protected WithEvents showresult As System.Web.UI.WebControls.Label
	Protected WithEvents ifregistered As System.Web.UI.WebControls.Label
	Protected WithEvents resultOutput As System.Web.UI.WebControls.Label
	''' <summary>
	''' One status-table row; the year-check and no-server paths leave it unset.
	''' </summary>
	Dim IfReg As String

	''' <summary>
	''' Load runs before the click handler, so only a click shows the result label again. A click
	''' also empties the text box, so the next postback with no name clears the old output.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		showresult.Visible = False
		If StrDomain.Text = "" Then
			If Me.Page.IsPostBack = True Then
				ifregistered.Text = ""
				resultOutput.Text = ""
			End If
		End If
	End Sub

	''' <summary>
	''' Returns False when the combined name fails any check. All three checks always run, so when
	''' several fail, the last failing message is the one shown. Example: "ab" with an extension
	''' value ".com" gives "ab.com", which has two parts, but its first part has length 2 and fails
	''' the 3-to-15 rule.
	''' </summary>
	Function Precheck() As Boolean
		Domaine = Trim(StrDomain.Text) + ext.SelectedItem.Value
		Dim DomainSplit() As String
		Dim ValidChar As String = "."
		DomainSplit = Domaine.Split(ValidChar.ToCharArray())
		Dim lenfir As Integer
		Precheck = True
		If (DomainSplit.Length <> 2) And (DomainSplit.Length <> 3) Then
			resultOutput.Text = "<font color='#ff0000'>域名不合法</font>"
			Precheck = False
		End If

		lenfir = DomainSplit(0).Length
		If lenfir > 15 Or lenfir < 3 Then
			resultOutput.Text = "<font color='#ff0000'>域名输入不合法</font>"
			Precheck = False
		End If
		If DomainSplit(0) = "www" Then
			resultOutput.Text = "<font color='#ff0000'>域名前不要加 www </font>"
			Precheck = False
		End If
	End Function

	''' <summary>
	''' The table tags are written whenever the precheck passes, so the label holds a complete table
	''' even when no row is added.
	''' </summary>
	Sub query_Click(ByVal Sender As System.Object, ByVal E As System.EventArgs) Handles query.Click
		showresult.Visible = True
		If Precheck() = True Then
			ifregistered.Text = "<table width=350 border=0 cellpadding=1 style='font-size:11px'>"
			If QueryServer() = True Then
				resultOutput.Text = StrResult
				ifregistered.Text += IfReg
			End If
			StrDomain.Text = ""
			ifregistered.Text += "</table>"
		End If
	End Sub


	Function geturl() As Boolean
		Return True
	End Function

	''' <summary>
	''' Every exit path sets the result to True, so callers always copy StrResult and IfReg
	''' afterwards.
	''' </summary>
	Function QueryServer() As Boolean
		If geturl() = False Then
			QueryServer = True
			StrResult = "<font color='#FF0000'>未授权使用,请联系 whoisdesk.example</font>"
			IfReg = "<font color='#FF0000'>未授权使用</font>"
			Exit Function
		End If
		Dim StrCurrentYear As String
		StrCurrentYear = System.DateTime.Now.ToString("yyyy")

		' The year is formatted as four digits and then turned into a number; from 2006 on, only
		' the expiry message is set and no server is contacted.
		If CDbl(Trim(StrCurrentYear)) >= 2006 Then
			StrResult = "<br><br><br><br><font size=4 color='red'>域名查询程序使用期限已过,请与 whoisdesk.example 联系</font>"
			QueryServer = True
			Exit Function
		End If

		Dim Server As String
		Server = ""
		Dim Result As String
		Result = ""
		Dim DomainSplit() As String
		Dim ValidChar As String = "."
		Domaine = Trim(StrDomain.Text) + ext.SelectedItem.Value
		DomainSplit = Domaine.Split(ValidChar.ToCharArray())

		' For two parts, the extension picks the server, and unknown extensions go to the default
		' one. For three parts, only a final "cn" changes the server. Any other part count leaves
		' Server empty.
		If DomainSplit.Length = 2 Then
			If DomainSplit(1) = "cn" Then
				Server = "whois.cnnic.net.cn"
			ElseIf DomainSplit(1) = "gov" Then
				Server = "whois.nic.gov"
			ElseIf DomainSplit(1) = "biz" Then
				Server = "whois.biz"
			ElseIf DomainSplit(1) = "info" Then
				Server = "whois.afilias.info"
			ElseIf DomainSplit(1) = "edu" Then
				Server = "whois.educause.net"
			ElseIf DomainSplit(1) = "org" Then
				Server = "whois.publicinterestregistry.net"
			ElseIf DomainSplit(1) = "gov" Then
				Server = "whois.nic.gov"
			ElseIf DomainSplit(1) = "cc" Then
				Server = "whois.nic.cc"
			ElseIf DomainSplit(1) = "name" Then
				Server = "whois.nic.name"
			ElseIf DomainSplit(1) = "tv" Then
				Server = "whois.crsnic.net"
			ElseIf DomainSplit(1) = "sh" Then
				Server = "whois.nic.sh"
			Else
				Server = "whois.internic.net"
			End If
		ElseIf DomainSplit.Length = 3 Then
			If DomainSplit(2) = "cn" Then
				Server = "whois.cnnic.net.cn"
			Else
				Server = "rs.internic.net"
			End If
		End If

		If Server <> "" Then
			If Dowhois(Server, Domaine, Result) = True Then
				StrResult = Result + "<br>Powered by <a href='http://www.whoisdesk.example' target='blank'> WelreLin 2.0 </a>"
				Dim ifreger As String
				ifreger = Result
				ifreger = ifreger.ToLower
				QueryServer = True
				' The tests run in order and the first match wins, so a reply containing both "not
				' found" and "status" counts as free. Matching is done on the lower-cased, already
				' HTML-encoded text.
				If ifreger.IndexOf("no match") > -1 Or ifreger.IndexOf("not found") > -1 Then
					IfReg = "<tr><td>" & System.Web.HttpUtility.HtmlEncode(Domaine) & "</td><td>未注册</td> <td> <a href='domreg.aspx?dom=" & EncodeQueryValue(Domaine) & _
					"'>点击注册</a></td></tr>"
				ElseIf ifreger.IndexOf("status") > -1 Or ifreger.IndexOf("active") > -1 Or ifreger.IndexOf("registrant") > -1 _
					   Or ifreger.IndexOf("administrative") > -1 Or ifreger.IndexOf("updated") > -1 Or ifreger.IndexOf("creation") > -1 Or _
						ifreger.IndexOf("expires") > -1 Or ifreger.IndexOf("expiration") > -1 Or ifreger.IndexOf("sponsoring registrar") > -1 Then
					IfReg = "<tr><td>" & System.Web.HttpUtility.HtmlEncode(Domaine) & "</td><td><font color='#ff0000'>已注册</font></td> <td></td></tr>"
				ElseIf ifreger.IndexOf("gov") > -1 Then
					IfReg = "<tr><td>" & System.Web.HttpUtility.HtmlEncode(Domaine) & "</td><td>未注册</td> <td> <a href='toreg.aspx?dom=" & EncodeQueryValue(Domaine) & _
					"'>点击注册</a></td></tr>"
				ElseIf ifreger.IndexOf("reserved") > -1 Then
					IfReg = "<tr><td>" & System.Web.HttpUtility.HtmlEncode(Domaine) & "</td><td>保留域名</td> <td></td></tr>"
				ElseIf ifreger.IndexOf("timed out") > -1 Then
					IfReg = "<tr><td>" & System.Web.HttpUtility.HtmlEncode(Domaine) & "</td><td>查询超时</td> <td></td></tr>"
				Else
					IfReg = "<tr><td>" & System.Web.HttpUtility.HtmlEncode(Domaine) & "</td><td>无法确定</td> <td></td></tr>"
				End If
			Else
				StrResult = "查询出错<br>Powered by <a href='http://www.whoisdesk.example' target='blank'> WelreLin 2.0 </a>"
				IfReg = "<tr><td>" & System.Web.HttpUtility.HtmlEncode(Domaine) & "</td><td>查询出错</td> <td></td></tr>"
				Return True
			End If
		Else
			StrResult = "<br>Powered by <a href='http://www.whoisdesk.example' target='blank'> WelreLin 2.0 </a>"
			Return True
		End If
	End Function

	''' <summary>
	''' UrlEncode leaves apostrophes alone, and these links sit in single-quoted href attributes, so
	''' %27 keeps an apostrophe from closing the attribute.
	''' </summary>
	Private Function EncodeQueryValue(ByVal value As String) As String
		Return System.Web.HttpUtility.UrlEncode(value).Replace("'", "%27")
	End Function

	''' <summary>
	''' Sends one query to TCP port 43 and appends the reply to result, HTML-encoded with line feeds
	''' turned into &lt;br&gt;. Returns False if connecting, writing or reading is impossible.
	''' </summary>
	Public Function Dowhois(ByVal serveur As String, ByVal domaine As String, ByRef result As String) As Boolean
		Dim buf() As Byte
		Dim out As String
		Dim ste As System.Net.Sockets.NetworkStream
		Dim tcp As New System.Net.Sockets.TcpClient
		Dim count As Integer
		Dim chars() As Char
		Dim dec As System.Text.Decoder = System.Text.Encoding.UTF8.GetDecoder()

		'try connect to the server
		Try
			tcp.Connect(serveur, 43)
		Catch
			tcp.Close()
			Return False
		End Try
		ste = tcp.GetStream()
		If ste.CanWrite = True Then
			buf = System.Text.Encoding.UTF8.GetBytes(domaine + vbCrLf)
			ste.Write(buf, 0, buf.Length)
		Else
			tcp.Close()
			Return False
		End If

		If ste.CanRead = True Then
			out = ""
			Do
				' ReDim gives a fresh zero-filled buffer on each pass. Once the server closes the
				' connection, Read writes nothing, buf(0) stays zero and the loop ends.
				ReDim buf(tcp.ReceiveBufferSize)
				count = ste.Read(buf, 0, tcp.ReceiveBufferSize)
				ReDim chars(dec.GetCharCount(buf, 0, count, count = 0))
				out = New String(chars, 0, dec.GetChars(buf, 0, count, chars, 0, count = 0))
				result += System.Web.HttpUtility.HtmlEncode(out).Replace(vbLf, "<br>")
			Loop Until buf(0) = 0
		Else
			tcp.Close()
			Return False
		End If
		tcp.Close()
		Return True
	End Function
End Class
