Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports Xunit

''' <summary>
''' Starts the site with start.sh, as a user does, waits until the page answers, and ends the
''' script's process group (nginx and fastcgi-mono-server4) afterwards.
''' </summary>
Public Class SiteFixture
	Implements IDisposable

	Public Const Address As String = "http://127.0.0.1:8080/WebForm1.aspx"
	Private ReadOnly server As Process
	Private ReadOnly log As New StringBuilder

	Public Sub New()
		Dim root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
		Dim start As New ProcessStartInfo("setsid", Path.Combine(root, "start.sh"))
		start.UseShellExecute = False
		start.RedirectStandardOutput = True
		start.RedirectStandardError = True
		server = Process.Start(start)
		AddHandler server.OutputDataReceived, AddressOf Record
		AddHandler server.ErrorDataReceived, AddressOf Record
		server.BeginOutputReadLine()
		server.BeginErrorReadLine()

		Dim deadline As DateTime = DateTime.Now.AddMinutes(4)
		Do
			If server.HasExited Then Throw New Exception("start.sh ended:" & vbLf & log.ToString())
			Try
				Call New Browser().Open()
				Exit Do
			Catch ex As Exception When DateTime.Now < deadline
				Threading.Thread.Sleep(2000)
			End Try
		Loop
	End Sub

	Private Sub Record(sender As Object, e As DataReceivedEventArgs)
		SyncLock log
			log.AppendLine(e.Data)
		End SyncLock
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Process.Start("kill", "-TERM -- -" & server.Id).WaitForExit()
		server.WaitForExit(10000)
	End Sub
End Class

<CollectionDefinition("site")>
Public Class SiteCollection
	Implements ICollectionFixture(Of SiteFixture)
End Class

''' <summary>
''' Holds the page as a browser does, and posts its form back with the hidden state fields.
''' </summary>
Public Class Browser
	Private Shared ReadOnly client As New HttpClient With {.Timeout = TimeSpan.FromSeconds(90)}
	Public Html As String

	Public Sub Open()
		Html = client.GetStringAsync(SiteFixture.Address).Result
	End Sub

	''' <summary>Posts the current form with the given name and value pairs.</summary>
	Public Sub Submit(ParamArray fields() As String)
		Dim form As New List(Of KeyValuePair(Of String, String))
		For Each name As String In {"__VIEWSTATE", "__EVENTVALIDATION"}
			form.Add(New KeyValuePair(Of String, String)(name, Regex.Match(Html, "id=""" & name & """ value=""([^""]*)""").Groups(1).Value))
		Next
		For i As Integer = 0 To fields.Length - 1 Step 2
			form.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
		Next
		Dim response As HttpResponseMessage = client.PostAsync(SiteFixture.Address, New FormUrlEncodedContent(form)).Result
		Html = response.EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result
	End Sub

	''' <summary>The inner HTML of a label, or Nothing when the label is hidden.</summary>
	Public Function Label(id As String) As String
		Dim found As Match = Regex.Match(Html, "<span id=""" & id & """>(.*?)</span>", RegexOptions.Singleline)
		Return If(found.Success, found.Groups(1).Value, Nothing)
	End Function

	''' <summary>The value of a text box, empty when it has none.</summary>
	Public Function Box(name As String) As String
		Dim tag As String = Regex.Match(Html, "<input[^>]*name=""" & Regex.Escape(name) & """[^>]*>").Value
		Assert.NotEqual("", tag)
		Return Regex.Match(tag, "value=""([^""]*)""").Groups(1).Value
	End Function
End Class

''' <summary>
''' A whois server on 127.0.0.1 port 43, where Dowhois connects: it answers one query with a
''' UTF-8 reply sent in two writes that split its first character, then closes.
''' </summary>
Public Module WhoisReply
	Public Delegate Function Lookup(serveur As String, domaine As String, ByRef result As String) As Boolean
	Public Const Reply As String = "域名 welrelin.cn 未注册" & vbLf

	''' <summary>Returns what dowhois appends for the reply.</summary>
	Public Function Through(dowhois As Lookup) As String
		Dim listener As New TcpListener(IPAddress.Loopback, 43)
		listener.Start()
		Try
			Dim server As Task = Task.Run(
				Sub()
					Using client As TcpClient = listener.AcceptTcpClient()
						Dim stream As NetworkStream = client.GetStream()
						Dim query(255) As Byte
						stream.Read(query, 0, query.Length)
						Dim bytes() As Byte = Encoding.UTF8.GetBytes(Reply)
						stream.Write(bytes, 0, 1)
						Threading.Thread.Sleep(300)
						stream.Write(bytes, 1, bytes.Length - 1)
					End Using
				End Sub)
			Dim result As String = ""
			Assert.True(dowhois("127.0.0.1", "welrelin.cn", result))
			server.Wait()
			Return result
		Finally
			listener.Stop()
		End Try
	End Function
End Module
