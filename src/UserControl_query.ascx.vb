Imports System.Text.RegularExpressions

''' <summary>
''' Looks up one name against many extensions: a click checks a bare name, then, for each ticked
''' extension, builds the full name, queries its whois server and appends one row to a shared status
''' table in ifregistered. The click handler sets the field Domaine before each QueryServer call.
''' QueryServer reads Domaine, calls Dowhois and leaves the resulting row in IfReg for the handler
''' to append.
''' </summary>
Public Class query
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents ifregistered As System.Web.UI.WebControls.Label
    Protected WithEvents showit As System.Web.UI.WebControls.Label
    Protected WithEvents Ext As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents StrDomain As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Full name for the current extension; the click handler sets it before each QueryServer call.
    ''' </summary>
    Dim Domaine As String
    Dim StrResult As String
    Protected WithEvents MultiQuery As System.Web.UI.WebControls.Button
    Protected WithEvents resultOutput As System.Web.UI.WebControls.Label

    Dim IfReg As String = ""

    ''' <summary>
    ''' Load runs before the click, so the table label is hidden here and only the click handler
    ''' shows it. Because a click empties the text box, a later postback without a name clears the
    ''' old output.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        showit.Visible = False
        If StrDomain.Text = "" Then
            If Me.Page.IsPostBack = True Then
                ifregistered.Text = ""
                resultOutput.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only a bare name passes, since any dot gives two or more parts and fails. All checks run, so
    ''' the last failing message is the one shown. "ab" fails the 3-to-15 length rule, while "www"
    ''' and "abc.com" each fail one other check.
    ''' </summary>
    Function Precheck() As Boolean
        Dim DomainSplit() As String
        Dim ValidChar As String = "."
        DomainSplit = Trim(StrDomain.Text).Split(ValidChar.ToCharArray())
        Dim lenfir As Integer
        Precheck = True
        If DomainSplit.Length > 1 Then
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
    ''' Items are visited in list order, so rows follow the order of the extensions. Unticked items
    ''' are skipped, and a name with none ticked gets a table holding only the footer row.
    ''' </summary>
    Sub MultiQueryAction(ByVal Sender As System.Object, ByVal E As System.EventArgs) Handles MultiQuery.Click
        If Precheck() = True Then
            ifregistered.Text = "<table width=350 border=0 cellpadding=1 style='font-size:11px'>"
            showit.Visible = True
            Dim ListItem As System.Web.UI.WebControls.ListItem
            For Each ListItem In Ext.Items
                If ListItem.Selected Then
                    ' The extension value is appended as it is, so "abcd" with an item value of
                    ' ".net" is queried as "abcd.net", which has two parts.
                    Domaine = Trim(StrDomain.Text) + ListItem.Value
                    ' QueryServer returns True on every path, so IfReg is always appended.
                    If QueryServer() = True Then
                        ifregistered.Text += IfReg
                    End If
                End If
            Next
            ' Clearing the box lets the next postback with no name clear this table in Page_Load.
            StrDomain.Text = ""
            ifregistered.Text += "<tr><td colspan=3>Powered by <a href='http://www.whoisdesk.example' target='blank'> WelreLin 2.0 </a></td></tr>"
            ifregistered.Text += "</table>"
        End If
    End Sub
    Function geturl() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Works only on Domaine, which the caller has already built, and writes StrResult and IfReg;
    ''' it sets True on every exit path.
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
        ' From 2006 on, the current year stops the lookup before any server is chosen, and no row
        ' is set.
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
        DomainSplit = Domaine.Split(ValidChar.ToCharArray())

        ' Two-part names choose a server by extension, and unknown extensions go to the default
        ' one. Three-part names change the server only for a final "cn". Any other part count
        ' leaves Server empty.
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
            Else
                Server = "whois.internic.net"
            End If
        ElseIf DomainSplit.Length = 3 Then
            If DomainSplit(2) = "cn" Then
                Server = "whois.cnnic.net.cn"
            Else
                Server = "whois.internic.net"
            End If
        End If

        ' An empty server sets the no-server message and returns without setting a row.
        If Server <> "" Then

            If Dowhois(Server, Domaine, Result) = True Then
                StrResult = Result + "<br>Powered by <a href='http://www.whoisdesk.example' target='blank'> WelreLin 2.0 </a>"
                Dim ifreger As String
                ifreger = Result
                ifreger = ifreger.ToLower
                QueryServer = True
                ' The first match wins, so a reply with both "no match" and "registrant" counts as
                ' free. Matching is done on the lower-cased, HTML-encoded reply, so "updated"
                ' anywhere in it counts as taken.
                If ifreger.IndexOf("no match") > -1 Or ifreger.IndexOf("not found") > -1 Then
                    IfReg = "<tr><td>" & System.Web.HttpUtility.HtmlEncode(Domaine) & "</td><td>未注册</td> <td> <a href='domreg.aspx?dom=" & EncodeQueryValue(Domaine) & _
                    "'>点击注册</a></td></tr>"
                ElseIf ifreger.IndexOf("status") > -1 Or ifreger.IndexOf("active") > -1 Or ifreger.IndexOf("registrant") > -1 _
                       Or ifreger.IndexOf("administrative") > -1 Or ifreger.IndexOf("updated") > -1 Or ifreger.IndexOf("creation") > -1 Or _
                        ifreger.IndexOf("expires") > -1 Or ifreger.IndexOf("expiration") > -1 Or ifreger.IndexOf("sponsoring registrar") > -1 Then
                    ' Taken names link to a view page that opens in a named target window.
                    IfReg = "<tr><td>" & System.Web.HttpUtility.HtmlEncode(Domaine) & "</td><td><font color='#ff0000'>已注册</font></td> <td><a href='domain/domview.aspx?dom=" & EncodeQueryValue(Domaine) & "' target='_domview'>点击查看</a></td></tr>"
                ElseIf ifreger.IndexOf("gov") > -1 Then
                    ' Reached only when no taken keyword appeared but "gov" did; this row links to
                    ' a different register page.
                    IfReg = "<tr><td>" & System.Web.HttpUtility.HtmlEncode(Domaine) & "</td><td>未注册</td> <td> <a href='domain/toreg.aspx?dom=" & EncodeQueryValue(Domaine) & _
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
            StrResult = "没有服务器信息<br>Powered by <a href='http://www.whoisdesk.example' target='blank'> WelreLin 2.0 </a>"
            Return True
        End If
    End Function


    ''' <summary>
    ''' Needed because the links are single-quoted href values and UrlEncode leaves apostrophes
    ''' unencoded.
    ''' </summary>
    Private Function EncodeQueryValue(ByVal value As String) As String
        Return System.Web.HttpUtility.UrlEncode(value).Replace("'", "%27")
    End Function

    ''' <summary>
    ''' Sends one query line to port 43, then appends the reply to result until the stream ends.
    ''' Returns False if connecting, writing or reading is impossible.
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
            ' The name followed by CR LF ends the whois query line.
            buf = System.Text.Encoding.UTF8.GetBytes(domaine + vbCrLf)
            ste.Write(buf, 0, buf.Length)
        Else
            tcp.Close()
            Return False
        End If

        If ste.CanRead = True Then
            out = ""
            Do
                ' Each pass reads into a fresh zero-filled buffer one byte larger than
                ' ReceiveBufferSize. When the server closes the connection, Read fills nothing,
                ' and buf(0) = 0 ends the loop.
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
