' Stand-in for the HTTP mail service that cLog sends its log files to, which can't be had here.
' It listens on a port of 127.0.0.1 as the proxy to the service: a CONNECT opens a tunnel in which
' it speaks TLS as www.vendor.example (certificate and key in www.vendor.example.pfx beside it).
' There it takes the multipart/form-data that HTTPEmailWizard.Send posts to the service's path,
' and stores each message with its attached files in a folder of the outbox. It answers "YES" once
' the message is stored, and an error status with "NO" to what it can't take, such as a message
' sent in plain text.
'
' Usage: mono MailService.exe <port> <outbox folder>
Public Module MailService

	Public Const SERVICEPATH As String = "/programs/xmlhttpemail/SendHTTPEmail05.aspx"

	' Latin-1 maps each byte to one character and back, so the posted files keep their bytes.
	Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

	Private ReadOnly Certificate As New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "www.vendor.example.pfx"), "")

	Public Sub Main(ByVal args As String())
		Serve(CInt(args(0)), args(1))
	End Sub

	''' <summary>Answers requests one after another until the process ends.</summary>
	Public Sub Serve(ByVal intPort As Integer, ByVal strOutbox As String)
		Dim listener As New TcpListener(IPAddress.Loopback, intPort)
		listener.Start()
		Console.WriteLine("Mail service on 127.0.0.1:" & intPort & ", outbox " & strOutbox)
		Do
			Using client As TcpClient = listener.AcceptTcpClient()
				Try
					Dim stream As Stream = client.GetStream()
					Dim strAnswer As String = Handle(stream, strOutbox, False)
					If strAnswer = "CONNECT" Then
						Dim tunnel As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
						stream.Write(tunnel, 0, tunnel.Length)
						Dim tls As New Security.SslStream(stream)
						tls.AuthenticateAsServer(Certificate)
						stream = tls
						strAnswer = Handle(stream, strOutbox, True)
					End If
					Dim strText As String = If(strAnswer.StartsWith("200"), "YES", "NO")
					Dim answer As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & strAnswer & vbCrLf & "Content-Type: text/plain" & vbCrLf &
						"Content-Length: " & strText.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & strText)
					stream.Write(answer, 0, answer.Length)
				Catch ex As Exception
					Console.WriteLine("Request failed: " & ex.Message)
				End Try
			End Using
		Loop
	End Sub

	''' <summary>
	''' Reads one request, stores the message it carries and gives the status line, or "CONNECT"
	''' for a proxy's request to open a tunnel.
	''' </summary>
	Private Function Handle(ByVal stream As Stream, ByVal strOutbox As String, ByVal blnTls As Boolean) As String
		Dim strHead As String = ""
		Do Until strHead.EndsWith(vbCrLf & vbCrLf)
			Dim intByte As Integer = stream.ReadByte()
			If intByte < 0 Then Return "400 Bad Request"
			strHead &= ChrW(intByte)
		Loop
		Dim strLines As String() = strHead.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
		Dim strRequest As String() = strLines(0).Split(" "c)
		Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
		For Each strLine In strLines.Skip(1)
			headers(strLine.Substring(0, strLine.IndexOf(":"c))) = strLine.Substring(strLine.IndexOf(":"c) + 1).Trim()
		Next
		If strRequest(0) = "CONNECT" Then Return "CONNECT"

		Dim body(CInt(If(headers.ContainsKey("Content-Length"), headers("Content-Length"), "0")) - 1) As Byte
		Dim intRead As Integer = 0
		Do While intRead < body.Length
			Dim intCount As Integer = stream.Read(body, intRead, body.Length - intRead)
			If intCount = 0 Then Return "400 Bad Request"
			intRead += intCount
		Loop

		If Not blnTls Then Return "403 Forbidden"
		If strRequest(1) <> SERVICEPATH Then Return "404 Not Found"
		If strRequest(0) <> "POST" Then Return "405 Method Not Allowed"
		Dim strType As String = If(headers.ContainsKey("Content-Type"), headers("Content-Type"), "")
		If Not strType.StartsWith("multipart/form-data; boundary=") Then Return "415 Unsupported Media Type"

		Dim fields As New Dictionary(Of String, String)
		Dim files As New Dictionary(Of String, String)
		Dim strBoundary As String = "--" & strType.Substring(strType.IndexOf("=") + 1)
		For Each strPart In Latin1.GetString(body).Split({strBoundary}, StringSplitOptions.None)
			Dim intHeadEnd As Integer = strPart.IndexOf(vbCrLf & vbCrLf)
			If intHeadEnd < 0 Then Continue For
			Dim strPartHead As String = strPart.Substring(0, intHeadEnd)
			Dim strData As String = strPart.Substring(intHeadEnd + 4, strPart.Length - intHeadEnd - 6)
			Dim strName As String = Attribute(strPartHead, "name")
			Dim strFile As String = Attribute(strPartHead, "filename")
			If strFile Is Nothing Then
				fields(strName) = Encoding.UTF8.GetString(Latin1.GetBytes(strData))
			Else
				files(Path.GetFileName(strFile)) = strData
			End If
		Next
		For Each strField In {"from", "to", "subject", "importance", "bodyformat", "body"}
			If Not fields.ContainsKey(strField) Then Return "400 Bad Request"
		Next

		Dim strMessage As String = Path.Combine(strOutbox, DateTime.Now.ToString("yyyyMMdd_HHmmss_fffffff"))
		Directory.CreateDirectory(strMessage)
		File.WriteAllText(Path.Combine(strMessage, "message.txt"), "From: " & fields("from") & vbCrLf & "To: " & fields("to") & vbCrLf &
			"Subject: " & fields("subject") & vbCrLf & "Importance: " & fields("importance") & vbCrLf &
			"BodyFormat: " & fields("bodyformat") & vbCrLf & vbCrLf & fields("body"))
		For Each attachment In files
			File.WriteAllBytes(Path.Combine(strMessage, attachment.Key), Latin1.GetBytes(attachment.Value))
		Next
		Console.WriteLine("Stored " & strMessage)
		Return "200 OK"
	End Function

	''' <summary>The quoted value of name="..." in a part's Content-Disposition, or Nothing.</summary>
	Private Function Attribute(ByVal strHead As String, ByVal strName As String) As String
		Dim match = RegularExpressions.Regex.Match(strHead, "[; ]" & strName & "=""([^""]*)""")
		Return If(match.Success, match.Groups(1).Value, Nothing)
	End Function

End Module
