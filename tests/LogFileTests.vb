' The log folder, opening, writing, rolling over and closing the XML file.
Public Class LogFileTests

	<Fact>
	Public Sub NewMakesTheDayFolderAndRecentFilesList()
		' Each test works in a fresh temporary folder, so a file or list entry left by one test
		' never counts in another.
		Dim strFolder As String = NewFolder()
		Dim log As New cLog(strFolder)
		Assert.True(Directory.Exists(DayFolder(strFolder)))
		' RecentFiles loads RecentFiles.xml, so this passes only if the constructor writes the
		' list file even when it has no entries yet.
		Assert.Empty(RecentFiles(strFolder))

		' An empty path means the application's folder.
		Dim logHere As New cLog("")
		' With an empty path, the day folder and the list file go under the base directory itself.
		Assert.True(Directory.Exists(DayFolder(AppDomain.CurrentDomain.BaseDirectory)))
		Assert.True(File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log", "RecentFiles.xml")))
	End Sub

	<Fact>
	Public Sub OpenLogStartsANamedFileWithHeaderAndRecentEntry()
		Dim strFolder As String = NewFolder()
		Dim log As New cLog(strFolder)
		log.FileNameSuffix = "Run"
		Assert.NotNull(log.OpenLog("Job"))

		' The name is the prefix, then year, month, day, hour, minute, second and three-digit
		' millisecond joined by underscores, then the suffix and ".xml".
		Assert.Matches("^Job_\d{4}_\d\d_\d\d_\d\d_\d\d_\d\d_\d{3}_Run\.xml$", log.LogFileName)
		Dim doc As XmlDocument = ReadLog(log, strFolder)
		Assert.Equal("Log", doc.DocumentElement.Name)
		' Opening writes one sl element into the new file.
		Assert.Equal(1, doc.GetElementsByTagName("sl").Count)
		Assert.Single(RecentFiles(strFolder))
		' The list entry ends with the file name, so it may hold a longer path.
		Assert.EndsWith(log.LogFileName, RecentFiles(strFolder)(0))
	End Sub

	<Fact>
	Public Sub DailyReopenAppendsUnderOneHeader()
		Dim strFolder As String = NewFolder()
		For Each strRun In {"first run", "second run"}
			Dim log As New cLog(strFolder)
			' With Daily frequency the name carries only the date, so the second logger opens the
			' file the first one closed.
			log.LogFrequency = cLog.FileFrequency.Daily
			log.OpenLog("Day")
			log.WriteToLog("Module", "Procedure", strRun, "Info")
			log.CloseLog()
		Next

		Dim strFiles As String() = Directory.GetFiles(DayFolder(strFolder))
		Assert.Equal({"Day_" & Today.ToString("yyyy_MM_dd") & ".xml"}, strFiles.Select(Function(f) Path.GetFileName(f)))
		Dim strText As String = File.ReadAllText(strFiles(0))
		' Only one "<Log " tag appears, so reopening adds entries inside the existing root and
		' writes no second root header.
		Assert.Single(Text.RegularExpressions.Regex.Matches(strText, "<Log "))
		Dim doc As New XmlDocument()
		doc.LoadXml(strText)
		Assert.Equal({"Message: first run", "Message: second run"}, doc.GetElementsByTagName("d").Cast(Of XmlNode).Select(Function(n) n.InnerText))
		Assert.Equal(2, doc.GetElementsByTagName("sl").Count)
		' Each run still adds its own sl and cl pair, giving two of each.
		Assert.Equal(2, doc.GetElementsByTagName("cl").Count)
		' Reopening the same file adds no second list entry.
		Assert.Single(RecentFiles(strFolder))
	End Sub

	<Fact>
	Public Sub RecentFilesListKeepsTheNewestEntries()
		Dim strFolder As String = NewFolder()
		For intRun As Integer = 1 To 12
			Dim log As New cLog(strFolder)
			log.OpenLog("Run" & intRun)
			log.CloseLog()
		Next
		Dim strRecent As String() = RecentFiles(strFolder)
		' Twelve files are opened but the list keeps nine, dropping the oldest; runs 1 to 3 go, so
		' the list runs from Run4 to Run12.
		Assert.Equal(9, strRecent.Length)
		Assert.Contains("Run4_", strRecent.First())
		Assert.Contains("Run12_", strRecent.Last())
	End Sub

	<Fact>
	Public Sub WriteToLogWritesTheEntry()
		Dim strFolder As String = NewFolder()
		Dim log As New cLog(strFolder)
		log.OpenLog("Entry")
		log.WriteToLog("Billing", "Post", "Posted", "Info", "40 %")

		Dim entry As XmlNode = ReadLog(log, strFolder).GetElementsByTagName("l")(0)
		' The time is hours, minutes, seconds and milliseconds, all joined by colons.
		Assert.Matches("^\d\d:\d\d:\d\d:\d{3}$", entry("t").InnerText)
		Assert.Equal("Billing", entry("m").InnerText)
		Assert.Equal("Post", entry("p").InnerText)
		Assert.Equal("Message: Posted", entry("d").InnerText)
		Assert.Equal("40 %", entry("r").InnerText)
		' With no importance given, the entry records 1, and the s and e elements hold "[blank]".
		Assert.Equal("1", entry("i").InnerText)
		Assert.Equal("[blank]", entry("s").InnerText)
		Assert.Equal("[blank]", entry("e").InnerText)
	End Sub

	<Fact>
	Public Sub ErrorAndCallerFieldsJoinTheMessage()
		Dim strFolder As String = NewFolder()
		Dim log As New cLog(strFolder)
		log.OpenLog("Fields")
		log.WriteToLog("M", "P", "Failed", "Error", strErrorStatus:="500", strErrorMessage:="Timeout", strErrorStackTrace:="at Post")
		log.WriteToLog("M", "P", "Seen", "Info", strImplementation:="Impl", strCustomer:="Cust", strUser:="Ann")
		log.WriteToLog("M", "P", "Both", "Error", strErrorMessage:="Timeout", strUser:="Ann")

		Dim entries As XmlNodeList = ReadLog(log, strFolder).GetElementsByTagName("l")
		' The error group follows the message after " :::: ", with " ::: " between its fields;
		' note the two spaces after "ErrorMessage:".
		Assert.Equal("Message: Failed :::: ErrorStatus: 500 ::: ErrorMessage:  Timeout ::: ErrorStackTrace: at Post", entries(0)("d").InnerText)
		Assert.Equal("500", entries(0)("s").InnerText)
		Assert.Equal("Timeout", entries(0)("e").InnerText)
		Assert.Equal("Message: Seen :::: Implementation:  Impl ::: Customer: Cust ::: User: Ann", entries(1)("d").InnerText)
		' When both groups have a value, each appears in full, error group first, and unset fields
		' read "[blank]".
		Assert.Equal("Message: Both :::: ErrorStatus: [blank] ::: ErrorMessage:  Timeout ::: ErrorStackTrace: [blank] :::: Implementation:  [blank] ::: Customer: [blank] ::: User: Ann", entries(2)("d").InnerText)
	End Sub

	<Fact>
	Public Sub SpecialCharactersAreEscaped()
		Dim strFolder As String = NewFolder()
		Dim log As New cLog(strFolder)
		log.OpenLog("Escape")
		' The text holds quotes, an ampersand, angle brackets and a literal closing root tag.
		log.WriteToLog("A<B>", "P&Q", "Say ""hi"" & 'bye' </Log>", "Info")
		log.WriteToLog("M", "P", "After", "Info")
		log.WriteToLog("M", "P", "Fields", "Error", strErrorMessage:="Tom & Jerry", strCustomer:="<Cust>")

		Dim entries As XmlNodeList = ReadLog(log, strFolder).GetElementsByTagName("l")
		Assert.Equal("A<B>", entries(0)("m").InnerText)
		Assert.Equal("P&Q", entries(0)("p").InnerText)
		Assert.Equal("Message: Say ""hi"" & 'bye' </Log>", entries(0)("d").InnerText)
		' This later entry still loads, so the "</Log>" text above did not end the document.
		Assert.Equal("Message: After", entries(1)("d").InnerText)
		' Fields joined into the message are escaped once, as the message is.
		Assert.Equal("Message: Fields :::: ErrorStatus: [blank] ::: ErrorMessage:  Tom & Jerry ::: ErrorStackTrace: [blank] :::: Implementation:  [blank] ::: Customer: <Cust> ::: User: [blank]", entries(2)("d").InnerText)
		Assert.Equal("Tom & Jerry", entries(2)("e").InnerText)
	End Sub

	<Fact>
	Public Sub ImportanceAboveLogLevelAndDisabledLogWriteNothing()
		Dim strFolder As String = NewFolder()
		Dim log As New cLog(strFolder)
		log.OpenLog("Level")
		' At the default level an importance of 2 is not written; Medium admits 2 but not 3.
		log.WriteToLog("M", "P", "Low default", "Info", intImportance:=2)
		log.LogLevel = cLog.LogLevels.Medium
		log.WriteToLog("M", "P", "Medium", "Info", intImportance:=2)
		log.WriteToLog("M", "P", "High", "Info", intImportance:=3)
		log.DisabledLog = True
		log.WriteToLog("M", "P", "Disabled", "Info")
		' A disabled logger returns Nothing from OpenLog and makes no new file, as the single file
		' and single list entry below show.
		Assert.Null(log.OpenLog("Off"))

		Dim entries As XmlNodeList = ReadLog(log, strFolder).GetElementsByTagName("d")
		Assert.Equal({"Message: Medium"}, entries.Cast(Of XmlNode).Select(Function(n) n.InnerText))
		Assert.Single(Directory.GetFiles(DayFolder(strFolder)))
		Assert.Single(RecentFiles(strFolder))
	End Sub

	<Fact>
	Public Sub ErrorsAreThrownOnlyWithRaiseError()
		Dim log As New cLog(NewFolder())
		' No log is open, so the write fails.
		log.WriteToLog("M", "P", "Nowhere", "Info")
		log.RaiseError = True
		' With RaiseError set, the same failed write throws to the caller.
		Assert.ThrowsAny(Of Exception)(Sub() log.WriteToLog("M", "P", "Nowhere", "Info"))
	End Sub

	<Fact>
	Public Sub ShowMsgBoxShowsTheMessage()
		Dim strFolder As String = NewFolder()
		Dim log As New cLog(strFolder)
		log.OpenLog("Box")
		' The watcher starts before the call, because the box holds WriteToLog until it is closed.
		Dim box As Task(Of String) = CloseNextBox()
		log.WriteToLog("M", "P", "Look <here>", "Info", blnFlg:=cLog.LogOptions.ShowMsgBox)
		' The box shows the raw text; only the file content is escaped.
		Assert.Equal("Look <here>", box.Result)
		Assert.Equal("Message: Look <here>", ReadLog(log, strFolder).GetElementsByTagName("d")(0).InnerText)
	End Sub

	<Fact>
	Public Sub MaxFileSizeRollsOverToANewFile()
		Dim strFolder As String = NewFolder()
		Dim log As New cLog(strFolder)
		' A 1 KB cap; twelve entries of over sixty characters each must spread over several files.
		log.MaxFileSizeInKB = 1
		log.OpenLog("Roll")
		Dim strFirst As String = log.LogFileName
		For intEntry As Integer = 1 To 12
			' AppStart names carry the millisecond, so entries come a few milliseconds apart.
			Threading.Thread.Sleep(3)
			log.WriteToLog("Module", "Procedure", "Entry " & intEntry & New String("x"c, 60), "Info")
		Next

		Assert.NotEqual(strFirst, log.LogFileName)
		Dim strFiles As String() = Directory.GetFiles(DayFolder(strFolder))
		' Every file made by a rollover is added to the recent list.
		Assert.Equal(RecentFiles(strFolder).Length, strFiles.Length)
		Dim intEntries As Integer = 0
		For Each strFile In strFiles
			Dim doc As New XmlDocument()
			doc.Load(strFile)
			Assert.Equal(1, doc.GetElementsByTagName("sl").Count)
			' Each file stays under 2 KB and has its own sl header.
			Assert.True(New FileInfo(strFile).Length < 2048)
			intEntries += doc.GetElementsByTagName("l").Count
		Next
		' No entry is lost across the rollovers.
		Assert.Equal(12, intEntries)
	End Sub

	<Fact>
	Public Sub CloseLogFinishesTheFile()
		Dim strFolder As String = NewFolder()
		Dim log As New cLog(strFolder)
		log.OpenLog("Close")
		log.WriteToLog("M", "P", "Last", "Info")
		log.CloseLog()

		' TrimEnd drops trailing whitespace after the root's closing tag.
		Dim strText As String = File.ReadAllText(Path.Combine(DayFolder(strFolder), log.LogFileName)).TrimEnd()
		Assert.EndsWith("</Log>", strText)
		Dim doc As New XmlDocument()
		doc.LoadXml(strText)
		' Closing leaves cl as the root's last child, and its c element holds "Log closed at:".
		Assert.Equal("cl", doc.DocumentElement.LastChild.Name)
		Assert.Equal("Log closed at:", doc.DocumentElement.LastChild("c").InnerText)
	End Sub

End Class
