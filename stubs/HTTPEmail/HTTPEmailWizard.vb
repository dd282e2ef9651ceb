' Stand-in for the maker's HTTP e-mail library, which no registry serves. It holds only what
' cLog uses: Send posts the message and its attached files to the mail service's URL as
' multipart/form-data and reports the service's answer through StatusChange.
Public Class HTTPEmailWizard

	Public Enum emailImportance
		emailImportanceNormal = 0
		emailImportanceHigh = 1
	End Enum

	Public Enum emailBodyFormat
		emailBodyFormatText = 0
		emailBodyFormatHTML = 1
	End Enum

	''' <summary>
	''' Raised once per Send: the HTTP status and the service's answer, or -1 and the error where
	''' no answer came.
	''' </summary>
	Public Event StatusChange(ByVal Number As Integer, ByVal Description As String)

	Public Property TimeOutWait As Integer = 100000
	Public Property From As String = ""
	Public Property ToEmail As String = ""
	Public Property Subject As String = ""
	Public Property Body As String = ""
	Public Property Importance As emailImportance = emailImportance.emailImportanceNormal
	Public Property BodyFormat As emailBodyFormat = emailBodyFormat.emailBodyFormatText
	Public Property ProxyServer As String = ""
	Public Property ProxyServerPort As Integer = 80
	Public Property ProxyDomain As String = ""
	Public Property ProxyUserName As String = ""
	Public Property ProxyPassword As String = ""

	Private ReadOnly mAttachments As New Dictionary(Of String, Byte())

	''' <summary>Takes the file as it is now, under its own name.</summary>
	Public Sub AttachFile(ByVal strPath As String)
		' The library's callers give Windows paths, so a backslash also ends a folder name.
		mAttachments(strPath.Split("\"c, "/"c).Last()) = File.ReadAllBytes(strPath)
	End Sub

	''' <summary>
	''' Posts to strUrl through ProxyServer:ProxyServerPort when a proxy server is set, else
	''' through the system's proxy setting. strUser is given as DOMAIN\user.
	''' </summary>
	Public Sub Send(ByVal strUrl As String, ByVal strUser As String, ByVal strPassword As String)
		Dim intNumber As Integer
		Dim strDescription As String
		Try
			Dim strBoundary As String = Guid.NewGuid().ToString("N")
			Dim content As New MemoryStream()
			Dim fields As New Dictionary(Of String, String) From {
				{"from", From}, {"to", ToEmail}, {"subject", Subject}, {"importance", Importance.ToString()},
				{"bodyformat", BodyFormat.ToString()}, {"body", Body}}
			For Each field In fields
				WritePart(content, strBoundary, "name=""" & field.Key & """", Encoding.UTF8.GetBytes(field.Value))
			Next
			For Each attachment In mAttachments
				WritePart(content, strBoundary, "name=""attachment""; filename=""" & attachment.Key & """", attachment.Value)
			Next
			Dim closing As Byte() = Encoding.ASCII.GetBytes("--" & strBoundary & "--" & vbCrLf)
			content.Write(closing, 0, closing.Length)

			Dim request As HttpWebRequest = CType(WebRequest.Create(strUrl), HttpWebRequest)
			request.Method = "POST"
			request.Timeout = TimeOutWait
			request.ContentType = "multipart/form-data; boundary=" & strBoundary
			request.ServicePoint.Expect100Continue = False
			If ProxyServer.Trim.Length > 0 Then
				request.Proxy = New WebProxy(ProxyServer, ProxyServerPort)
				If ProxyUserName.Length > 0 Then
					request.Proxy.Credentials = New NetworkCredential(ProxyUserName, ProxyPassword, ProxyDomain)
				End If
			End If
			Dim strUserParts As String() = strUser.Split("\"c)
			request.Credentials = New NetworkCredential(strUserParts.Last(), strPassword, If(strUserParts.Length > 1, strUserParts(0), ""))
			request.ContentLength = content.Length
			Using requestStream As Stream = request.GetRequestStream()
				content.WriteTo(requestStream)
			End Using

			Dim response As HttpWebResponse
			Try
				response = CType(request.GetResponse(), HttpWebResponse)
			Catch exWeb As WebException When exWeb.Response IsNot Nothing
				response = CType(exWeb.Response, HttpWebResponse)
			End Try
			Using response
				Using reader As New StreamReader(response.GetResponseStream())
					intNumber = CInt(response.StatusCode)
					strDescription = reader.ReadToEnd().Trim()
				End Using
			End Using
		Catch ex As Exception
			intNumber = -1
			strDescription = ex.Message
		End Try
		RaiseEvent StatusChange(intNumber, strDescription)
	End Sub

	Private Shared Sub WritePart(ByVal content As Stream, ByVal strBoundary As String, ByVal strDisposition As String, ByVal data As Byte())
		Dim header As Byte() = Encoding.UTF8.GetBytes("--" & strBoundary & vbCrLf & "Content-Disposition: form-data; " & strDisposition & vbCrLf & vbCrLf)
		content.Write(header, 0, header.Length)
		content.Write(data, 0, data.Length)
		content.Write(Encoding.ASCII.GetBytes(vbCrLf), 0, 2)
	End Sub

End Class
