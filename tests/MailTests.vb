' The newest two log files e-mailed to the mail service stand-in.
Public Class MailTests
	Implements IClassFixture(Of MailTests.MailServiceStarted)

	''' <summary>
	''' Starts the mail service stand-in and points the machine's proxy setting at it, before any
	''' web request of this process reads that setting.
	''' </summary>
	Public Class MailServiceStarted
		Public ReadOnly Port As Integer = FreePort()
		Public ReadOnly Outbox As String = NewFolder()

		Public Sub New()
			Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & Port)
			Dim service As New Threading.Thread(Sub() MailService.Serve(Port, Outbox)) With {.IsBackground = True}
			service.Start()
		End Sub
	End Class

	Private ReadOnly mService As MailServiceStarted

	Public Sub New(ByVal service As MailServiceStarted)
		mService = service
	End Sub

	''' <summary>Writes two log files under a new folder and gives a logger that knows both.</summary>
	Private Function TwoLogs(ByRef strFiles As String()) As cLog
		Dim strFolder As String = NewFolder()
		Dim first As New cLog(strFolder)
		first.OpenLog("First")
		first.WriteToLog("M", "P", "First file", "Info")
		first.CloseLog()
		Dim log As New cLog(strFolder)
		log.OpenLog("Second")
		log.WriteToLog("M", "P", "Second file", "Info")
		strFiles = {first.LogFileName, log.LogFileName}.Select(Function(f) Path.Combine(DayFolder(strFolder), f)).ToArray()
		Return log
	End Function

	''' <summary>Sends through the given call and gives the one message that reached the outbox.</summary>
	Private Function SendAndFind(ByVal send As Action) As String
		Dim strBefore As String() = If(Directory.Exists(mService.Outbox), Directory.GetDirectories(mService.Outbox), {})
		Dim box As Task(Of String) = CloseNextBox()
		send()
		Assert.Equal("Email Sent Successfully.", box.Result)
		Return Assert.Single(Directory.GetDirectories(mService.Outbox).Except(strBefore))
	End Function

	Private Sub AssertAttached(ByVal strMessage As String, ByVal strFiles As String())
		Assert.Equal(3, Directory.GetFiles(strMessage).Length)
		For Each strFile In strFiles
			Dim strAttached As String = Path.Combine(strMessage, Path.GetFileName(strFile))
			' The file as it was closed for sending: logging goes on in it afterwards, inside
			' the same root.
			Assert.StartsWith(File.ReadAllText(strAttached).Replace("</Log>", "").TrimEnd(), File.ReadAllText(strFile))
			Call New XmlDocument().Load(strAttached)
			Call New XmlDocument().LoadXml(File.ReadAllText(strFile))
		Next
	End Sub

	<Fact>
	Public Sub SendEmailDeliversTheNewestTwoLogFiles()
		Dim strFiles As String() = Nothing
		Dim log As cLog = TwoLogs(strFiles)
		Dim strMessage As String = SendAndFind(Sub() log.SendEmail())

		Dim strText As String = File.ReadAllText(Path.Combine(strMessage, "message.txt"))
		Assert.Contains("To: help@vendor.example", strText)
		Assert.Contains("Subject: Log File Generated From ", strText)
		Assert.Contains("Importance: emailImportanceHigh", strText)
		Assert.Contains("Machine Details", strText)
		AssertAttached(strMessage, strFiles)
	End Sub

	<Fact>
	Public Sub SendEmailwithProxyDeliversThroughTheGivenProxy()
		Dim strFiles As String() = Nothing
		Dim log As cLog = TwoLogs(strFiles)
		Dim strMessage As String = SendAndFind(Sub() log.SendEmailwithProxy(mService.Port, "127.0.0.1", "DOMAIN", "proxyuser", "secret"))

		Assert.Contains("Subject: Log File Generated from ", File.ReadAllText(Path.Combine(strMessage, "message.txt")))
		AssertAttached(strMessage, strFiles)
	End Sub

	<Fact>
	Public Sub NoMailServiceShowsNotSent()
		Dim strFiles As String() = Nothing
		Dim log As cLog = TwoLogs(strFiles)
		Dim box As Task(Of String) = CloseNextBox()
		log.SendEmailwithProxy(FreePort(), "127.0.0.1", "", "", "")
		Assert.StartsWith("Email Not Sent.", box.Result)
	End Sub

End Class
