' Writes a short log under the folder given on the command line and prints the file's path;
' with "mail" after the folder it also e-mails the newest two log files to support.
Module Program

	Sub Main(ByVal args As String())
		Dim strFolder As String = Path.GetFullPath(If(args.Length > 0, args(0), "."))
		Dim log As New cLog(strFolder)
		log.LogLevel = cLog.LogLevels.Medium
		log.OpenLog("Example")
		log.WriteToLog("Program", "Main", "Example started", "Info")
		log.WriteToLog("Program", "Main", "Settings file <missing>", "Error", "50 %", intImportance:=2,
					   strErrorStatus:="404", strErrorMessage:="File not found", strErrorStackTrace:="at Program.Main")
		log.WriteToLog("Program", "Main", "Detail that LogLevel filters out", "Debug", intImportance:=3)
		If args.Length > 1 AndAlso args(1) = "mail" Then
			' The newest two log files go to support through the machine's proxy setting
			' (http_proxy); a box tells how it went.
			log.SendEmail()
		End If
		log.CloseLog()
		Console.WriteLine(Path.Combine(strFolder, "Log", Today.ToString("yyyy"), Today.ToString("MM"), Today.ToString("dd"), log.LogFileName))
	End Sub

End Module
