' Entries in the Logger table of the SQL Server stand-in, read back through SqlClient.
Public Class DatabaseTests
	Implements IClassFixture(Of DatabaseTests.SqlServerStarted)

	''' <summary>Starts the SQL Server stand-in on a new database and runs Logger.sql there.</summary>
	Public Class SqlServerStarted
		''' <summary>
		''' Host and port joined by a comma, the form SqlClient takes; the tests hand it to cLog as
		''' DatabaseServer.
		''' </summary>
		Public ReadOnly Server As String
		Public ReadOnly ConnectionString As String

		''' <summary>
		''' Under xUnit's IClassFixture this runs once for the class, so every test writes into the
		''' same Logs.db and finds its rows only by their message text.
		''' </summary>
		Public Sub New()
			Dim intPort As Integer = FreePort()
			Dim strFolder As String = NewFolder()
			Directory.CreateDirectory(strFolder)
			Dim service As New Threading.Thread(Sub() SqlServerStandIn.Serve(intPort, Path.Combine(strFolder, "Logs.db"), "logger", "secret")) With {.IsBackground = True}
			service.Start()
			Server = "127.0.0.1," & intPort
			ConnectionString = "Server=" & Server & ";Database=Logs;User Id=logger;Password=secret"
			Using connection As New SqlConnection(ConnectionString)
				connection.Open()
				Call New SqlCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logger.sql")), connection).ExecuteNonQuery()
			End Using
		End Sub
	End Class

	Private ReadOnly mServer As SqlServerStarted

	Public Sub New(ByVal server As SqlServerStarted)
		mServer = server
	End Sub

	''' <summary>Level, Logger, Message and Module of the rows whose message contains the text.</summary>
	Private Function Rows(ByVal strText As String) As List(Of String())
		Rows = New List(Of String())
		Using connection As New SqlConnection(mServer.ConnectionString)
			connection.Open()
			Dim command As New SqlCommand("SELECT [Level], [Logger], [Message], [Module], [User], [Machine] FROM [Logger] WHERE [Message] LIKE @text", connection)
			' With % on both sides, any message that contains the text matches; a % or _ inside
			' strText would also act as a wildcard.
			command.Parameters.AddWithValue("@text", "%" & strText & "%")
			Using reader As SqlDataReader = command.ExecuteReader()
				Do While reader.Read()
					Rows.Add(Enumerable.Range(0, 6).Select(Function(i) reader.GetString(i)).ToArray())
				Loop
			End Using
		End Using
	End Function

	<Fact>
	Public Sub WriteToDatabaseInsertsARow()
		Dim log As New cLog(NewFolder())
		log.OpenLog("Db")
		log.WriteToDatabase = True
		log.DatabaseConnectionString = mServer.ConnectionString
		log.WriteToLog("Billing", "Post", "Row <one>", "Warning", strUser:="Ann")

		' The brackets are searched for in escaped form, as cLog stores them; Single fails on zero
		' matches or on a second matching row.
		Dim row As String() = Assert.Single(Rows("Row &lt;one&gt;"))
		Assert.Equal({"Warning", "SQL", "Message: Row &lt;one&gt; :::: Implementation:  [blank] ::: Customer: [blank] ::: User: Ann", "Billing", "Ann", Environment.MachineName}, row)
	End Sub

	<Fact>
	Public Sub LongConstructorLogsThroughLog4NetAtEachLevel()
		Dim log As New cLog(NewFolder(), "Shop", "2.1", True, DatabaseServer:=mServer.Server, DatabaseName:="Logs", DatabaseUser:="logger", DatabasePassword:="secret")
		log.OpenLog("Long")
		For Each strLevel In {"Information", "warn", "Error", "Debug", "FATAL", "Trace"}
			log.WriteToLog("M", "P", "Long " & strLevel, strLevel)
		Next
		' The connection string that the constructor built serves WriteToDatabase too.
		log.WriteToDatabase = True
		log.WriteToLog("M", "P", "Long direct", "Info")

		Dim rows As List(Of String()) = Me.Rows("Message: Long ")
		' Trace gives no row, and Long direct gives two: one through log4net (INFO, module CP) and
		' one written directly (Info, module M). The query has no ORDER BY, so the comparison
		' relies on the rows coming back in the order they were written.
		Assert.Equal({"INFO Message: Long Information", "WARN Message: Long warn", "ERROR Message: Long Error", "DEBUG Message: Long Debug", "FATAL Message: Long FATAL", "INFO Message: Long direct", "Info Message: Long direct"},
					 rows.Select(Function(r) r(0) & " " & r(2)))
		Assert.Equal({"CP", "CP", "CP", "CP", "CP", "CP", "M"}, rows.Select(Function(r) r(3)))
	End Sub

	<Fact>
	Public Sub PropertiesAfterShortConstructorSetUpLog4Net()
		Dim strFolder As String = NewFolder()
		Dim log As New cLog(strFolder)
		log.OpenLog("Props")
		log.Log4NetLogging = True
		log.DatabaseServer = mServer.Server
		log.DatabaseUser = "logger"
		log.DatabasePassword = "secret"
		' Without a database name the entry is written nowhere.
		log.WriteToLog("M", "P", "Props missing", "Info")
		log.DatabaseName = "Logs"
		log.WriteToLog("M", "P", "Props set", "Info")

		Assert.Empty(Rows("Props missing"))
		Assert.Equal({"INFO"}, Rows("Props set").Select(Function(r) r(0)))
		' The log file holds a d element only for the second entry.
		Assert.Equal({"Message: Props set"}, ReadLog(log, strFolder).GetElementsByTagName("d").Cast(Of XmlNode).Select(Function(n) n.InnerText))
	End Sub

End Class
