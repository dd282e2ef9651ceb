' Writes a short log under the folder given on the command line and prints the file's path.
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
		log.CloseLog()
		Console.WriteLine(Path.Combine(strFolder, "Log", Today.ToString("yyyy"), Today.ToString("MM"), Today.ToString("dd"), log.LogFileName))
	End Sub

End Module
