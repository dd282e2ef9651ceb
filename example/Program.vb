' Writes a short log under the folder given on the command line and prints the file's path.
' With "mail" after the folder it also e-mails the newest two log files to support; with
' "db host,port" it also logs to the Logger table of that server, through log4net and directly.
Module Program

	Sub Main(ByVal args As String())
		Dim strFolder As String = Path.GetFullPath(If(args.Length > 0, args(0), "."))
		Dim log As cLog
		If args.Length > 2 AndAlso args(1) = "db" Then
			' The stand-in's README line starts it with this login.
			log = New cLog(strFolder, "Example", "1.0", True, DatabaseServer:=args(2), DatabaseName:="Logs", DatabaseUser:="logger", DatabasePassword:="secret")
			log.WriteToDatabase = True
			CreateLoggerTable(log.DatabaseConnectionString)
		Else
			log = New cLog(strFolder)
		End If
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

	''' <summary>Runs the library's Logger.sql on the server; a table that is there already stays.</summary>
	Sub CreateLoggerTable(ByVal strConnectionString As String)
		Using connection As New SqlConnection(strConnectionString)
			connection.Open()
			Try
				Call New SqlCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logger.sql")), connection).ExecuteNonQuery()
			Catch ex As SqlException
				Console.WriteLine(ex.Message)
			End Try
		End Using
	End Sub

End Module
