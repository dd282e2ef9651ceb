' Writes an application's diagnostic log as an XML file of <l> entries inside a single <Log> root,
' and can also pass each entry to log4net and to a SQL table, and mail the newest log files to
' support. A caller constructs the object, calls OpenLog to name and open the file, calls
' WriteToLog for each entry, and calls CloseLog or Dispose at the end; an entry written before
' OpenLog is lost. Every entry write first strips the trailing </Log> by rewriting the file
' through RemoveEndTag, then appends the entry and writes </Log> again, so the file on disk is
' well-formed between calls. A RecentFiles.xml document under the log root lists the files
' created, and the mail methods attach its newest two entries. Most methods catch their own
' exceptions and rethrow them, message only, when RaiseError is True.
#Region "Namespace"
Imports System.IO
Imports System.Xml
Imports log4net
Imports System.Data.SqlClient
Imports solraTra.HTTPEmail.Core
#End Region

Public Class cLog

#Region "Declarations"

	' Private DECLARATIONS
	Private Const RECENTFILES As String = "\Log\RecentFiles.xml"
	''' <summary>
	''' The mail methods attach only the newest two entries of this list.
	''' </summary>
	Private Const RECENTFILECOUNT As Integer = 10
	''' <summary>
	''' Recipient of every support mail built here; the sender address is built separately from the
	''' product name.
	''' </summary>
	Private Const MAILTO As String = "help@vendor.example"

	' Public ENUMS
	Public Enum LogOptions
		None = 0
		''' <summary>
		''' ShowMsgBox makes WriteInLogFile show the raw message in a modal box before the entry is
		''' written, so the call blocks until the box is dismissed.
		''' </summary>
		ShowMsgBox = 1
	End Enum

	''' <summary>
	''' Chooses how OpenLog builds a new name: AppStart adds the time down to milliseconds, while
	''' Daily uses the date only, so a later open on the same day with the same prefix reaches the
	''' same file.
	''' </summary>
	Public Enum FileFrequency
		AppStart = 0
		Daily = 1
	End Enum

	''' <summary>
	''' Automatic is the only member, and it is the only value for which SendEmail and
	''' SendEmailwithProxy call MailAutomatic.
	''' </summary>
	Public Enum SendMailOptions
		Automatic = 0
	End Enum

	''' <summary>
	''' An entry is kept when its importance number is not above LogLevel, so High (3) keeps
	''' importances 1 to 3 and Low (1) keeps only 1.
	''' </summary>
	Public Enum LogLevels
		Low = 1
		Medium = 2
		High = 3
	End Enum

	' PRIVATE FIELDS
	Private mvarTextWriterTS As System.IO.TextWriter
	''' <summary>
	''' Backs LogLevel; with the default Low, only entries of importance 1 (WriteToLog's default)
	''' are written.
	''' </summary>
	Private mvarImportance As Integer = LogLevels.Low
	Private mvarDisabledLog As Boolean = False
	''' <summary>
	''' When False, nearly every method swallows its exceptions; when True they are rethrown as a
	''' new System.Exception that carries only the original message. It cannot be set before a
	''' constructor finishes, so it is always False during construction.
	''' </summary>
	Private mvarbRaiseError As Boolean = False
	''' <summary>
	''' A value of 0 or below, such as the default -1, turns off size-based rollover in
	''' WriteInLogFile.
	''' </summary>
	Private mvarMaxFileSizeInKB As Integer = -1
	''' <summary>
	''' Set by CloseLog and cleared by OpenLog; Dispose reads it so that after an explicit close it
	''' does not call CloseLog again.
	''' </summary>
	Private mvarbLogClosed As Boolean = False
	Private mvarbDisposed As Boolean = False
	Private mvarLogFrequency As FileFrequency = FileFrequency.AppStart
	''' <summary>
	''' Full path of RecentFiles.xml, fixed in the constructor.
	''' </summary>
	Private mstrRecentFilesPath As String = ""
	''' <summary>
	''' Full path of the open log file (folder plus mvarLogFileName), used by RemoveEndTag, the size
	''' check, RecentFileEntry and OpenLog itself.
	''' </summary>
	Private mvarstrFileName As String = ""
	Private mvarFileNamePrefix As String = ""
	Private mvarFileNameSuffix As String = ""
	''' <summary>
	''' Nested folder Log\year\month\day under the log root, fixed to the day the object was
	''' constructed; every later OpenLog keeps using it.
	''' </summary>
	Private mvarCompleteLogFolderPath As String = ""
	''' <summary>
	''' In-memory copy of RecentFiles.xml; RecentFileEntry saves it back after each change, and the
	''' mail methods read its File nodes.
	''' </summary>
	Private mvarRecentFilesDOM As XmlDocument
	Private mvarWriteToDatabase As Boolean = False
	''' <summary>
	''' Connection string for the direct SQL insert, set through DatabaseConnectionString or rebuilt
	''' from the four Database properties whenever log4net is set up.
	''' </summary>
	Private mvarXMLLoggerDatabaseConnectionString As String = ""
	''' <summary>
	''' File name only, without the folder; while it is non-empty, OpenLog reuses it instead of
	''' building a new one.
	''' </summary>
	Private mvarLogFileName As String = ""
	Private mvarApplicationName As String = ""
	Private mvarApplicationVersion As String = ""
	Private mvarLog4NetLogging As Boolean = False
	Private mvarLog4NetBuffer As Boolean = False
	Private mvarLog4NetBufferSize As Integer = 0
	Private mvarDatabaseServer As String = ""
	Private mvarDatabaseName As String = ""
	Private mvarDatabaseUser As String = ""
	Private mvarDatabasePassword As String = ""
	Private mvarLog4NetSQLConnectionString As String = ""
	''' <summary>
	''' log4net logger named SQL, obtained once by InitializeLog4Net; WriteInLogFile forwards to it
	''' only when it is set.
	''' </summary>
	Private mvarLog4Netlogger As ILog = Nothing
	Private mvarLog4NetInitialized As Boolean = False
	''' <summary>
	''' Single connection kept open across entries once OpenCloseConnection succeeds.
	''' </summary>
	Private mvarSQLDBConnection As SqlConnection
	''' <summary>
	''' Set only after a successful open, so a failed open is tried again on the next database
	''' write.
	''' </summary>
	Private mvarXMLLoggerSQLConnectionOpen As Boolean = False

#End Region

#Region "Public Properties"

	Public Property FileNamePrefix() As String
		Get
			Return mvarFileNamePrefix
		End Get
		Set
			mvarFileNamePrefix = Value
		End Set
	End Property

	Public Property FileNameSuffix() As String
		Get
			Return mvarFileNameSuffix
		End Get
		Set
			mvarFileNameSuffix = Value
		End Set
	End Property

	Public Property LogFrequency() As FileFrequency
		Get
			Return mvarLogFrequency
		End Get
		Set
			mvarLogFrequency = Value
		End Set
	End Property

	''' <summary>
	''' Threshold compared with each entry's importance in WriteToLog; see LogLevels for the
	''' direction of the comparison.
	''' </summary>
	Public Property LogLevel() As Integer
		Get
			Return mvarImportance
		End Get
		Set
			mvarImportance = Value
		End Set
	End Property

	''' <summary>
	''' When True, WriteToLog returns at once and OpenLog returns Nothing without touching the file.
	''' </summary>
	Public Property DisabledLog() As Boolean
		Get
			Return mvarDisabledLog
		End Get
		Set
			mvarDisabledLog = Value
		End Set
	End Property

	Public Property RaiseError() As Boolean
		Get
			Return mvarbRaiseError
		End Get
		Set
			mvarbRaiseError = Value
		End Set
	End Property

	''' <summary>
	''' Compared before each entry with the current file size, which is bytes divided by 1024 and
	''' rounded by CInt.
	''' </summary>
	Public Property MaxFileSizeInKB() As Integer
		Get
			Return mvarMaxFileSizeInKB
		End Get
		Set
			mvarMaxFileSizeInKB = Value
		End Set
	End Property

	''' <summary>
	''' Adds an insert into the Logger table after each file entry; it needs a connection string
	''' from DatabaseConnectionString or from the log4net settings.
	''' </summary>
	Public Property WriteToDatabase() As Boolean
		Get
			Return mvarWriteToDatabase
		End Get
		Set
			mvarWriteToDatabase = Value
		End Set
	End Property

	''' <summary>
	''' Overwritten whenever log4net is set up, in the constructor or in WriteToLog, because both
	''' rebuild it from DatabaseServer, DatabaseName, DatabaseUser and DatabasePassword.
	''' </summary>
	Public Property DatabaseConnectionString() As String
		Get
			Return mvarXMLLoggerDatabaseConnectionString
		End Get
		Set
			mvarXMLLoggerDatabaseConnectionString = Value
		End Set
	End Property

	''' <summary>
	''' Setting this before OpenLog fixes the file name; WriteInLogFile clears it before rolling
	''' over so that OpenLog builds a new one.
	''' </summary>
	Public Property LogFileName() As String
		Get
			Return mvarLogFileName
		End Get
		Set(ByVal value As String)
			mvarLogFileName = value
		End Set
	End Property

	Public Property ApplicationName() As String
		Get
			Return mvarApplicationName
		End Get
		Set(ByVal value As String)
			mvarApplicationName = value
		End Set
	End Property

	Public Property ApplicationVersion() As String
		Get
			Return mvarApplicationVersion
		End Get
		Set(ByVal value As String)
			mvarApplicationVersion = value
		End Set
	End Property

	''' <summary>
	''' Turning this on after construction makes the next WriteToLog check the Database properties
	''' and set up log4net before it writes.
	''' </summary>
	Public Property Log4NetLogging() As Boolean
		Get
			Return mvarLog4NetLogging
		End Get
		Set(ByVal value As Boolean)
			mvarLog4NetLogging = value
		End Set
	End Property

	Public Property Log4NetBuffer() As Boolean
		Get
			Return mvarLog4NetBuffer
		End Get
		Set(ByVal value As Boolean)
			mvarLog4NetBuffer = value
		End Set
	End Property

	Public Property Log4NetBufferSize() As Integer
		Get
			Return mvarLog4NetBufferSize
		End Get
		Set(ByVal value As Integer)
			mvarLog4NetBufferSize = value
		End Set
	End Property

	''' <summary>
	''' The four Database properties are read by CheckLog4NetInputs, which requires all of them to
	''' be non-empty before it builds the connection string.
	''' </summary>
	Public Property DatabaseServer() As String
		Get
			Return mvarDatabaseServer
		End Get
		Set(ByVal value As String)
			mvarDatabaseServer = value
		End Set
	End Property

	Public Property DatabaseName() As String
		Get
			Return mvarDatabaseName
		End Get
		Set(ByVal value As String)
			mvarDatabaseName = value
		End Set
	End Property

	Public Property DatabaseUser() As String
		Get
			Return mvarDatabaseUser
		End Get
		Set(ByVal value As String)
			mvarDatabaseUser = value
		End Set
	End Property

	Public Property DatabasePassword() As String
		Get
			Return mvarDatabasePassword
		End Get
		Set(ByVal value As String)
			mvarDatabasePassword = value
		End Set
	End Property

#End Region

#Region "Constructor Methods"

	''' <summary>
	''' Prepares the dated log folder and loads RecentFiles.xml, creating it if needed; no log file
	''' is opened until OpenLog.
	''' </summary>
	Public Sub New(ByVal strLogPath As String)

		Try

			' An empty path falls back to the application base directory as the log root.
			If strLogPath = "" Then
				strLogPath = System.AppDomain.CurrentDomain.BaseDirectory()
			End If

			' The escaped backslashes in the format string put the date parts in separate nested
			' folders, one each for year, month and day, below Log.
			mvarCompleteLogFolderPath = strLogPath & "\Log\" & System.DateTime.Today.ToString("yyyy\\MM\\dd")
			mstrRecentFilesPath = strLogPath & RECENTFILES

			' CreateDirectory also builds the Log parent folder, which must exist before
			' RecentFiles.xml can be saved into it below.
			If Not Directory.Exists(mvarCompleteLogFolderPath) Then
				Directory.CreateDirectory(mvarCompleteLogFolderPath)
			End If

			mvarRecentFilesDOM = New XmlDocument()

			' A missing list is written as an empty RecentLogFiles root, so the Load below and the
			' later XPath queries find that element.
			If Not File.Exists(mstrRecentFilesPath) Then
				mvarRecentFilesDOM.LoadXml("<?xml version='1.0' encoding='UTF-8'?><RecentLogFiles/>")
				mvarRecentFilesDOM.Save(mstrRecentFilesPath)
			End If

			Try
				mvarRecentFilesDOM.Load(mstrRecentFilesPath)
			Catch exIComp As System.Exception
				' RaiseError still has its default value of False inside the constructor, so a
				' failed load is swallowed here.
				If mvarbRaiseError Then Throw New System.Exception(exIComp.Message)
			End Try

		Catch exfwd As Exception
			' Any other failure, such as a folder that cannot be created, also ends construction
			' quietly; if it happens first, the recent-files document is left unset.
			If mvarbRaiseError Then Throw New System.Exception(exfwd.Message)
		End Try

	End Sub

	''' <summary>
	''' Does the same setup as the path-only constructor. Before it, the application name and
	''' version are checked and, when Log4NetLogging is True, so are the log4net and database
	''' settings, and log4net is then initialised.
	''' </summary>
	Public Sub New(ByVal strLogPath As String, ByVal strApplicationName As String, ByVal ApplicationVersion As String, Optional ByVal Log4NetLogging As Boolean = False, Optional ByVal Log4NetBuffer As Boolean = False, Optional ByVal Log4NetBufferSize As Integer = Nothing, Optional ByVal DatabaseServer As String = "", Optional ByVal DatabaseName As String = "", Optional ByVal DatabaseUser As String = "", Optional ByVal DatabasePassword As String = "")
		Try
			'Check App Name is passed or not if passed then validate and assign data to module global variables.
			If String.IsNullOrEmpty(strApplicationName) Then
				Throw New System.Exception("Application name is empty")
			Else
				mvarApplicationName = strApplicationName
			End If

			'Check ApplicationVersion is passed and then validate and assign data to module global variables.
			If String.IsNullOrEmpty(ApplicationVersion) Then
				Throw New System.Exception("ApplicationVersion is empty")
			Else
				mvarApplicationVersion = ApplicationVersion
			End If

			'Check XMLLogger is trying to invoke with Log4Net Logging. if so validate log4Net datapoints like Buffersize, Database connection string parameters
			'and assign accordingly to module global variables.
			If Log4NetLogging Then
				' When Log4NetLogging is False, the buffer and database arguments are ignored.
				mvarLog4NetLogging = Log4NetLogging
				mvarLog4NetBuffer = Log4NetBuffer
				' A buffer size is required, and must be positive, only when buffering is
				' requested; the optional default Nothing arrives as 0 and fails this check.
				If mvarLog4NetBuffer Then
					If (String.IsNullOrEmpty(Log4NetBufferSize) Or Log4NetBufferSize <= 0) Then
						Throw New System.Exception("Log4NetBufferSize is empty/invalid")
					Else
						mvarLog4NetBufferSize = Log4NetBufferSize
					End If
				End If

				If String.IsNullOrEmpty(DatabaseServer) Then
					Throw New System.Exception("DatabaseServer is empty")
				Else
					mvarDatabaseServer = DatabaseServer
				End If

				If String.IsNullOrEmpty(DatabaseName) Then
					Throw New System.Exception("DatabaseName is empty")
				Else
					mvarDatabaseName = DatabaseName
				End If

				If String.IsNullOrEmpty(DatabaseUser) Then
					Throw New System.Exception("DatabaseUser is empty")
				Else
					mvarDatabaseUser = DatabaseUser
				End If

				If String.IsNullOrEmpty(DatabasePassword) Then
					Throw New System.Exception("DatabasePassword is empty")
				Else
					mvarDatabasePassword = DatabasePassword
				End If

				'Create Connection String to Establish Connection with Database with the SQL Server login
				mvarXMLLoggerDatabaseConnectionString = New SqlConnectionStringBuilder With {.DataSource = mvarDatabaseServer, .InitialCatalog = mvarDatabaseName, .UserID = mvarDatabaseUser, .Password = mvarDatabasePassword}.ConnectionString
				' The same string feeds log4net and the direct SQL insert used by WriteToDatabase.
				mvarLog4NetSQLConnectionString = mvarXMLLoggerDatabaseConnectionString

				' Initialize Log4Net Configuration with constructed Log4Net Connection String.
				If Not InitializeLog4Net(mvarLog4NetSQLConnectionString) Then
					' InitializeLog4Net returns False when a logger already exists or the Log4Net
					' resource text is empty.
					Throw New System.Exception("Log4Net initialization Error")
				End If
			Else
				mvarLog4NetLogging = False
			End If

			If strLogPath = "" Then
				strLogPath = System.AppDomain.CurrentDomain.BaseDirectory()
			End If

			mvarCompleteLogFolderPath = strLogPath & "\Log\" & System.DateTime.Today.ToString("yyyy\\MM\\dd")
			mstrRecentFilesPath = strLogPath & RECENTFILES

			If Not Directory.Exists(mvarCompleteLogFolderPath) Then
				Directory.CreateDirectory(mvarCompleteLogFolderPath)
			End If

			mvarRecentFilesDOM = New XmlDocument()

			If Not File.Exists(mstrRecentFilesPath) Then
				mvarRecentFilesDOM.LoadXml("<?xml version='1.0' encoding='UTF-8'?><RecentLogFiles/>")
				mvarRecentFilesDOM.Save(mstrRecentFilesPath)
			End If

			Try
				mvarRecentFilesDOM.Load(mstrRecentFilesPath)
			Catch exIComp As System.Exception
				If mvarbRaiseError Then Throw New System.Exception(exIComp.Message)
			End Try

		Catch exfwd As Exception
			' Every validation throw above lands here and is swallowed because RaiseError is still
			' False; a throw before the folder setup leaves the folder path, the recent-files path
			' and the document unset.
			If mvarbRaiseError Then Throw New System.Exception(exfwd.Message)
		End Try
	End Sub

	''' <summary>
	''' Closing the log writes its footer before the recent-files document is dropped, and the
	''' disposed flag makes repeat calls do nothing.
	''' </summary>
	Protected Overridable Overloads Sub Dispose()

		If Not mvarbDisposed Then
			If Not mvarbLogClosed Then
				CloseLog()
			End If
			mvarRecentFilesDOM = Nothing
		End If
		mvarbDisposed = True

	End Sub

#End Region

#Region "CloseLog - writes Log file footer and closes the Log file"

	''' <summary>
	''' Strips &lt;/Log&gt; by rewriting the file, appends a closing line and a new &lt;/Log&gt;,
	''' then releases the writer; with no open writer it only marks the log closed.
	''' </summary>
	Public Sub CloseLog()

		Try
			If Not mvarTextWriterTS Is Nothing Then

				' Remove the closing log tag </Log>
				RemoveEndTag()

				' Uses the same dt/t layout as the opening line in OpenLog, so each session in the
				' file is bracketed by an sl element and a cl element.
				mvarTextWriterTS.WriteLine("<cl><c>Log closed at:</c><dt>" & System.DateTime.Today.ToString("yyyy-MM-dd") & "</dt><t>" & System.DateTime.Now.ToString("HH:mm:ss") & "</t></cl>")

				'Close the end tag
				mvarTextWriterTS.WriteLine("</Log>")
				mvarTextWriterTS.Flush()
				mvarTextWriterTS.Close()
				mvarTextWriterTS = Nothing

			End If
			' Set the file status to close so can be destroyed/reassigned
			mvarbLogClosed = True

		Catch exfwd As Exception
			If mvarbRaiseError Then Throw New System.Exception(exfwd.Message)
		Finally
			' Clearing the writer in Finally means that even a failed close leaves no writer
			' behind, so entry writes fail until OpenLog runs again.
			mvarTextWriterTS = Nothing
		End Try

	End Sub

#End Region

#Region "Private Sub RecentFileEntry() - add the name of the log file to the recent files XML log helper"

	''' <summary>
	''' Appends the full path of a newly created log file to RecentFiles.xml and saves it at once,
	''' so later runs and the mail methods see it.
	''' </summary>
	Private Sub RecentFileEntry()
		Dim MyElement As System.Xml.XmlElement
		Dim MyFileElement As System.Xml.XmlElement

		Try
			MyElement = mvarRecentFilesDOM.DocumentElement
			MyFileElement = mvarRecentFilesDOM.CreateElement("File")
			MyFileElement.InnerText = mvarstrFileName

			MyElement.AppendChild(MyFileElement)

			' Clear out the oldest file entry once the recent files log reaches 10 entries
			If Not (MyElement.ChildNodes.Count < RECENTFILECOUNT Or MyElement.ChildNodes.Count = 0) Then
				MyElement.RemoveChild(MyElement.FirstChild)
			End If

			mvarRecentFilesDOM.Save(mstrRecentFilesPath)

		Catch exfwd As Exception
			If mvarbRaiseError Then Throw New System.Exception(exfwd.Message)
		Finally
			MyFileElement = Nothing
			MyElement = Nothing
		End Try
	End Sub

#End Region

#Region "RemoveEndTag"

	''' <summary>
	''' Closes the shared writer, reads the whole file, deletes every &lt;/Log&gt;, trims the text
	''' and recreates the file with it behind a new writer, so the caller then writes after the old
	''' end of the root. Each entry therefore costs a full read and rewrite of the file.
	''' </summary>
	Private Sub RemoveEndTag()

		Try
			Dim strOpenLog As String

			Try
				' The writer must be closed first so the file can be read and recreated; with no
				' writer this throws, the outer catch swallows it, and the caller's writes then
				' meet a missing writer.
				mvarTextWriterTS.Close()
			Catch exClose As Exception
				Throw New System.Exception(exClose.Message)
			End Try

			Dim reader As New StreamReader(mvarstrFileName)
			strOpenLog = reader.ReadToEnd()
			reader.Close()
			' Replace removes every occurrence; entry text cannot contain the tag because
			' WriteInLogFile escapes < before it writes.
			If strOpenLog.IndexOf("</Log>") > -1 Then
				strOpenLog = strOpenLog.Replace("</Log>", "").Trim
			End If

			' CreateText truncates the file, so it now holds only the stripped text, and
			' mvarTextWriterTS is this new writer; any writer returned earlier by OpenLog is no
			' longer the one in use.
			mvarTextWriterTS = File.CreateText(mvarstrFileName)
			mvarTextWriterTS.Write(strOpenLog)
			mvarTextWriterTS.Flush()

		Catch exfwd As Exception
			If mvarbRaiseError Then Throw New System.Exception(exfwd.Message)
		Finally
		End Try

	End Sub

#End Region

#Region "Public Sub WriteToLog"

	''' <summary>
	''' Filters by the disabled flag and by importance, makes sure log4net is set up when it is
	''' asked for, then passes the entry to WriteInLogFile. strLogLevel picks the log4net method and
	''' fills the database Level column, while strProgress and intImportance go into the r and i
	''' elements.
	''' </summary>
	Public Sub WriteToLog(ByVal strModuleName As String, ByVal strProcedureName As String, ByVal strMessage As String, ByVal strLogLevel As String, Optional ByVal strProgress As String = "10 %", Optional ByVal blnFlg As LogOptions = LogOptions.None, Optional ByVal intImportance As Integer = 1, Optional ByVal strErrorStatus As String = "", _
	   Optional ByVal strErrorMessage As String = "", Optional ByVal strErrorStackTrace As String = "", _
	   Optional ByVal strImplementation As String = "", Optional ByVal strCustomer As String = "", _
	   Optional ByVal strUser As String = "")
		Try
			'Log Flag disable or not if flag is disable then don't go forward.
			If mvarDisabledLog Then
				Exit Sub
			End If

			'Logger importance is less than intImportance which is passed from applications then don't go forward
			If mvarImportance < intImportance Then
				' For example, LogLevel 2 with importance 3 returns here, while importance 1 or 2
				' is written.
				Exit Sub
			End If

			' Log4Net Logging is enabled. Check Log4Net Configuration is already initialized or not. If not then initialize Log4Net Instance here with XML Log4Net Configuration file
			If mvarLog4NetLogging Then
				' Initialisation is tried again on every call until it succeeds; a failure drops
				' this entry from the file as well as from log4net.
				If (Not mvarLog4NetInitialized) Then
					' CheckLog4NetInputs rebuilds the connection string from the current Database
					' properties, so values changed after construction take effect here.
					If Not CheckLog4NetInputs() Then
						Exit Sub
					End If
					If (Not InitializeLog4Net(mvarLog4NetSQLConnectionString)) Then
						Exit Sub
					End If
				End If
			End If

			WriteInLogFile(strModuleName, strProcedureName, strMessage, blnFlg, strProgress, intImportance, strErrorStatus, _
			strErrorMessage, strLogLevel, strErrorStackTrace, strImplementation, strCustomer, strUser)

		Catch exfwd As Exception
			If mvarbRaiseError Then Throw New System.Exception(exfwd.Message)
		End Try
	End Sub

#End Region

#Region "Private Sub WriteInLogFile"

	''' <summary>
	''' Builds one &lt;l&gt; element from the escaped arguments and writes it to the XML file
	''' between RemoveEndTag and a new &lt;/Log&gt;. It then optionally passes the composed message
	''' to log4net and inserts a row through the direct SQL connection. mvarstrFileName and
	''' mvarTextWriterTS must come from an earlier OpenLog; without them, the size lookup or the
	''' write throws and the entry is lost.
	''' </summary>
	Private Sub WriteInLogFile(ByVal strModuleName As String, ByVal strProcedureName As String, ByVal strMessage As String,
							   ByVal blnFlg As LogOptions, ByVal strProgress As String, ByVal intImportance As Integer,
							   ByVal strErrorStatus As String, ByVal strErrorMessage As String, ByVal strLogLevel As String,
							   ByVal strErrorStackTrace As String, ByVal strImplementation As String, ByVal strCustomer As String,
							   ByVal strUser As String)
		Try
			' Throw a Message Box at them if required
			If blnFlg = LogOptions.ShowMsgBox Then
				System.Windows.Forms.MessageBox.Show(strMessage, System.Windows.Forms.Application.ProductName)
			End If

			' Size in whole KB rounded by CInt: for example 102,000 bytes is 99.6 and becomes 100,
			' so a limit of 100 already triggers a rollover.
			Dim intCurrentFileLength = CInt(My.Computer.FileSystem.GetFileInfo(mvarstrFileName).Length / 1024)
			Dim strdate As String = ""
			Dim strtime As String = ""
			'declare these strings so that there are blanks stored in the xml log file
			Dim strblanked As String = "[blank]"
			' Host name, stored in the Machine column of the database row.
			Dim strmachine As String = System.Environment.MachineName
			Dim blnDBInsert As Boolean = False

			'Check Logger maximum File Size contraints and if file size is more than have maxlimit then close current file and reopen new one.
			' The name is cleared so that OpenLog builds a new one and starts a new file.
			If (mvarMaxFileSizeInKB > 0) And (intCurrentFileLength >= mvarMaxFileSizeInKB) Then
				CloseLog()
				mvarLogFileName = ""
				OpenLog()
			End If

			' Escaping runs before the composition below, so user text is escaped while the labels
			' and separators added later are not; a Nothing argument makes Replace throw and the
			' entry is dropped.
			strModuleName = ReplaceXMLKeywords(strModuleName)
			strProcedureName = ReplaceXMLKeywords(strProcedureName)
			strProgress = ReplaceXMLKeywords(strProgress)
			strErrorStatus = ReplaceXMLKeywords(strErrorStatus)
			strErrorMessage = ReplaceXMLKeywords(strErrorMessage)
			strErrorStackTrace = ReplaceXMLKeywords(strErrorStackTrace)
			strImplementation = ReplaceXMLKeywords(strImplementation)
			strCustomer = ReplaceXMLKeywords(strCustomer)
			strUser = ReplaceXMLKeywords(strUser)
			strMessage = ReplaceXMLKeywords(strMessage)

			' Only Nothing or empty strings become [blank]; a value made only of whitespace passes
			' through unchanged.
			If String.IsNullOrEmpty(strErrorStatus) Then
				strErrorStatus = strblanked
			End If
			If String.IsNullOrEmpty(strErrorMessage) Then
				strErrorMessage = strblanked
			End If
			If String.IsNullOrEmpty(strErrorStackTrace) Then
				strErrorStackTrace = strblanked
			End If
			If String.IsNullOrEmpty(strImplementation) Then
				strImplementation = strblanked
			End If
			If String.IsNullOrEmpty(strCustomer) Then
				strCustomer = strblanked
			End If
			If String.IsNullOrEmpty(strUser) Then
				strUser = strblanked
			End If

			' Each group (error details, then implementation, customer and user) is appended only
			' when at least one of its fields is not blank. For example, an error message alone
			' gives "Message: text :::: ErrorStatus: [blank] ::: ErrorMessage:  text :::
			' ErrorStackTrace: [blank]".
			If strErrorStatus <> "[blank]" Or strErrorMessage <> "[blank]" Or strErrorStackTrace <> "[blank]" Then
				If strImplementation <> "[blank]" Or strCustomer <> "[blank]" Or strUser <> "[blank]" Then
					strMessage = "Message: " & strMessage & " :::: " & "ErrorStatus: " & strErrorStatus & " ::: " & "ErrorMessage:  " & strErrorMessage & " ::: " & "ErrorStackTrace: " & strErrorStackTrace & " :::: " & "Implementation:  " & strImplementation & " ::: " & "Customer: " & strCustomer & " ::: " & "User: " & strUser
				Else
					strMessage = "Message: " & strMessage & " :::: " & "ErrorStatus: " & strErrorStatus & " ::: " & "ErrorMessage:  " & strErrorMessage & " ::: " & "ErrorStackTrace: " & strErrorStackTrace
				End If
			ElseIf strImplementation <> "[blank]" Or strCustomer <> "[blank]" Or strUser <> "[blank]" Then
				strMessage = "Message: " & strMessage & " :::: " & "Implementation:  " & strImplementation & " ::: " & "Customer: " & strCustomer & " ::: " & "User: " & strUser
			Else
				strMessage = "Message: " & strMessage
			End If

			strdate = System.DateTime.Today.ToString("yyyy-MM-dd")
			' Only the time goes into the file entry, since the date appears in the surrounding
			' session lines; the database row combines both.
			strtime = System.DateTime.Now.ToString("HH:mm:ss:fff")

			Dim strLogMessage As String = ""

			' After the [blank] substitution, the status and the message are empty only if they
			' were whitespace-only, so entries without error details usually take the last branch
			' and carry <s>[blank]</s><e>[blank]</e>.
			If strErrorStatus.Trim = "" And strErrorMessage.Trim = "" Then
				strLogMessage = "<l><t>" & strtime & "</t><m>" & strModuleName & "</m><p>" & strProcedureName & "</p><d>" & strMessage & "</d><r>" & strProgress & "</r><i>" + intImportance.ToString + "</i></l>"
			ElseIf strErrorMessage.Trim = "" Then
				strLogMessage = "<l><t>" & strtime & "</t><m>" & strModuleName & "</m><p>" & strProcedureName & "</p><d>" & strMessage & "</d><r>" & strProgress & "</r><i>" + intImportance.ToString + "</i><s>" & strErrorStatus & "</s></l>"
			ElseIf strErrorStatus.Trim = "" Then
				strLogMessage = "<l><t>" & strtime & "</t><m>" & strModuleName & "</m><p>" & strProcedureName & "</p><d>" & strMessage & "</d><r>" & strProgress & "</r><i>" + intImportance.ToString + "</i><e>" & strErrorMessage & "</e></l>"
			Else
				strLogMessage = "<l><t>" & strtime & "</t><m>" & strModuleName & "</m><p>" & strProcedureName & "</p><d>" & strMessage & "</d><r>" & strProgress & "</r><i>" + intImportance.ToString + "</i><s>" & strErrorStatus & "</s><e>" & strErrorMessage & "</e></l>"
			End If

			' RemoveEndTag replaces mvarTextWriterTS, so the writes below go to the recreated
			' file.
			RemoveEndTag()

			mvarTextWriterTS.WriteLine(strLogMessage)
			' Put back the end tag now we have written a new log entry
			mvarTextWriterTS.WriteLine("</Log>")
			mvarTextWriterTS.Flush()

			If mvarLog4NetLogging AndAlso mvarLog4Netlogger IsNot Nothing Then
				' The level is matched by case-insensitive substring in this order, so
				' "Information" maps to Info and a level matching none of them (for example Trace)
				' is not sent. A Nothing level throws here, after the file entry is written, and
				' skips the database insert.
				If strLogLevel.ToLower.Contains("info") Then
					mvarLog4Netlogger.Info(strMessage)
				ElseIf strLogLevel.ToLower.Contains("warn") Then
					mvarLog4Netlogger.Warn(strMessage)
				ElseIf strLogLevel.ToLower.Contains("error") Then
					mvarLog4Netlogger.Error(strMessage)
				ElseIf strLogLevel.ToLower.Contains("debug") Then
					mvarLog4Netlogger.Debug(strMessage)
				ElseIf strLogLevel.ToLower.Contains("fatal") Then
					mvarLog4Netlogger.Fatal(strMessage)
				End If

			End If

			' When RaiseError is True, errors inside this block are rethrown as they are, not
			' wrapped in a new exception.
			If (mvarWriteToDatabase) Then
				Try
					If (Not String.IsNullOrEmpty(mvarXMLLoggerDatabaseConnectionString)) Then
						' The connection is opened once and then reused; if the open fails, the
						' flag stays False and ExecuteNonQuery below throws on the closed
						' connection, so only the database row is lost.
						If (Not mvarXMLLoggerSQLConnectionOpen) Then
							OpenCloseConnection()
						End If

						Dim cmdSqlCommand As SqlCommand

						If blnDBInsert = True Then
							cmdSqlCommand = New SqlCommand("Logger_Insert", mvarSQLDBConnection)
							cmdSqlCommand.CommandType = CommandType.StoredProcedure
							Dim Parameters(4) As SqlParameter
							Parameters(0) = New SqlParameter("@Level", SqlDbType.VarChar, 64)
							Parameters(0).Value = strLogLevel
							Parameters(1) = New SqlParameter("@User", SqlDbType.VarChar, 20)
							Parameters(1).Value = strUser
							Parameters(2) = New SqlParameter("@Message", SqlDbType.VarChar, 1024)
							Parameters(2).Value = strMessage
							Parameters(3) = New SqlParameter("@Machine", SqlDbType.VarChar, 20)
							Parameters(3).Value = strmachine
							Parameters(4) = New SqlParameter("@Module", SqlDbType.VarChar, 20)
							Parameters(4).Value = strModuleName
							cmdSqlCommand.Parameters.AddRange(Parameters)
							cmdSqlCommand.ExecuteNonQuery()
						Else
							' Thread and Exception are stored empty, Logger as the literal SQL,
							' and TenantName and CustomerNumber as NULL; Date receives the date
							' and time as text, including milliseconds.
							Dim strSQLInsert As String = "Insert into [Logger] ([Date],[User] ,[Thread],[Level],[Logger],[Message],[Exception],[Machine],[Module],[TenantName],[CustomerNumber])Values(@Date,@User,'',@Level,'SQL',@Message,'',@Machine,@Module,NULL,NULL)"
							cmdSqlCommand = New SqlCommand(strSQLInsert, mvarSQLDBConnection)
							cmdSqlCommand.Parameters.AddWithValue("@Date", strdate & " " & strtime)
							cmdSqlCommand.Parameters.AddWithValue("@User", strUser)
							' If() turns a Nothing level into an empty string, so the parameter
							' always carries a value.
							cmdSqlCommand.Parameters.AddWithValue("@Level", If(strLogLevel, ""))
							cmdSqlCommand.Parameters.AddWithValue("@Message", strMessage)
							cmdSqlCommand.Parameters.AddWithValue("@Machine", strmachine)
							cmdSqlCommand.Parameters.AddWithValue("@Module", strModuleName)
							cmdSqlCommand.ExecuteNonQuery()
						End If
					End If
				Catch ex As Exception
					If mvarbRaiseError Then Throw ex
				End Try
			End If
		Catch exfwd As Exception
			If mvarbRaiseError Then Throw New System.Exception(exfwd.Message)
		End Try
	End Sub

#End Region

#Region "Public Sub SendEmail"

	''' <summary>
	''' Sends msgMail through the HTTP mail component to the support address, with high importance
	''' and an HTML body, attaching the newest one or two files from the recent-files list.
	''' intRecentFilecount must match that list's File node count, and the log is closed for the
	''' attachment step and reopened before sending.
	''' </summary>
	Private Sub MailAutomatic(ByVal intRecentFilecount As Integer, ByVal msgMail As System.Net.Mail.MailMessage, Optional ByVal intProxyPort As Integer = -1, Optional ByVal strProxyServer As String = "", Optional ByVal strProxyDomainName As String = "", Optional ByVal strProxyUserName As String = "", Optional ByVal strProxyPassword As String = "")

		Try

			Dim xEmail As New HTTPEmailWizard
			' StatusChange reports the send result to xEmail_StatusChange, which shows it in a
			' message box.
			AddHandler xEmail.StatusChange, AddressOf xEmail_StatusChange

			xEmail.TimeOutWait = 90000

			' The From address of the MailMessage is used when it has one; both callers here
			' always build one from the product name.
			If msgMail.From.Address.Length > 0 Then
				xEmail.From = msgMail.From.Address
			Else
				xEmail.From = "<" & System.Windows.Forms.Application.ProductName & "@vendor.example" & ">"
			End If

			' Proxy settings are applied only when a server is given; the port, domain, user and
			' password are each applied only when positive or non-blank.
			If strProxyServer.Trim.Length > 0 Then
				xEmail.ProxyServer = strProxyServer
				If intProxyPort > 0 Then
					xEmail.ProxyServerPort = intProxyPort
				End If
				If strProxyDomainName.Trim.Length > 0 Then
					xEmail.ProxyDomain = strProxyDomainName
				End If
				If strProxyUserName.Trim.Length > 0 Then
					xEmail.ProxyUserName = strProxyUserName
				End If
				If strProxyPassword.Trim.Length > 0 Then
					xEmail.ProxyPassword = strProxyPassword
				End If
			End If

			xEmail.ToEmail = MAILTO

			' Set Importance to High (by default, it is normal)
			xEmail.Importance = HTTPEmailWizard.emailImportance.emailImportanceHigh
			' Send Body in HTML format (by default, it sends in TEXT format)
			xEmail.BodyFormat = HTTPEmailWizard.emailBodyFormat.emailBodyFormatHTML

			xEmail.Subject = msgMail.Subject
			xEmail.Body = msgMail.Body

			' Closing first writes the footer and releases the writer, so the attached file is
			' complete and readable.
			CloseLog()

			' Entries are appended oldest first, so the last two nodes are the newest files: a
			' count of 5 attaches items 4 and 3 (zero-based), and a count of 0 attaches nothing.
			If intRecentFilecount = 1 Then
				xEmail.AttachFile(mvarRecentFilesDOM.SelectNodes("//RecentLogFiles/File").Item(0).InnerText)
			ElseIf intRecentFilecount >= 2 Then
				xEmail.AttachFile(mvarRecentFilesDOM.SelectNodes("//RecentLogFiles/File").Item(intRecentFilecount - 1).InnerText)
				xEmail.AttachFile(mvarRecentFilesDOM.SelectNodes("//RecentLogFiles/File").Item(intRecentFilecount - 2).InnerText)
			End If

			' With mvarLogFileName still set, OpenLog reopens the same file, strips its </Log> and
			' adds another opening line.
			OpenLog()

			xEmail.Send("https://www.vendor.example/programs/xmlhttpemail/SendHTTPEmail05.aspx", "DOMAIN\USER_PLACEHOLDER", "PASSWORD_PLACEHOLDER")

		Catch exfwd As Exception
			If mvarbRaiseError Then Throw New System.Exception(exfwd.Message)
		End Try
	End Sub

	''' <summary>
	''' Only number 200 together with the description YES counts as sent; anything else is shown as
	''' an error with its number.
	''' </summary>
	Public Sub xEmail_StatusChange(ByVal Number As Integer, ByVal Description As String)

		Try

			If Number = 200 And Description = "YES" Then
				System.Windows.Forms.MessageBox.Show("Email Sent Successfully.", System.Windows.Forms.Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
			Else
				System.Windows.Forms.MessageBox.Show("Email Not Sent.  (Error " & Number & ")", System.Windows.Forms.Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
			End If

		Catch exfwd As Exception
			If mvarbRaiseError Then Throw New System.Exception(exfwd.Message)
		End Try
	End Sub

	''' <summary>
	''' Builds the HTML support message (product and version, send time, machine, user and OS
	''' details) and passes it to MailAutomatic together with the proxy settings and the recent-file
	''' count.
	''' </summary>
	Public Sub SendEmailwithProxy(ByVal intProxyPort As Integer, ByVal strProxyServer As String, ByVal strProxyDomainName As String, ByVal strProxyUserName As String, ByVal strProxyPassword As String, Optional ByVal MailingOption As SendMailOptions = SendMailOptions.Automatic)

		Dim strtmpMessage As String
		Dim strOSName As String = ""
		Dim mVersion As System.OperatingSystem = System.Environment.OSVersion
		Dim mVerInfo As System.Version
		Dim strAppVersion As String

		'
		' find the application version
		'
		mVerInfo = My.Application.Info.Version
		' Only Major.Minor.Build of the assembly version is used, so parts 3, 2, 1 and 7 become
		' 3.2.1 in the body, the subject and the sender.
		strAppVersion = mVerInfo.Major.ToString() + "." + mVerInfo.Minor.ToString() & "." & mVerInfo.Build.ToString()

		strtmpMessage = "<!DOCTYPE HTML PUBLIC " & Chr(34) & "-//IETF//DTD HTML//EN" & Chr(34) & ">" & System.Environment.NewLine
		strtmpMessage = strtmpMessage & "<html><head><title>" & System.Windows.Forms.Application.ProductName & " Log File</title></head><body>"
		strtmpMessage = strtmpMessage & "<p style='font-family:verdana; font-size:8pt'>Hello Support Team,<br/><br/>This email is been sent from " & System.Windows.Forms.Application.ProductName & " " & strAppVersion & "; application.<br/><br/>Sent at: " & String.Format("{0:MMM dd yyyy  HH:mm:ss}", DateTime.Now) & " (Local Time)</p><hr/>"
		strtmpMessage = strtmpMessage & "<h4 style='font-family:verdana; font-weight:bold'>Machine Details</h4>"
		strtmpMessage = strtmpMessage & "<table border=" & Chr(39) & "1" & Chr(39) & " cellpadding=" & Chr(39) & "2" & Chr(39) & " cellspacing=" & Chr(39) & "2" & Chr(39) & " width=" & Chr(39) & "300" & Chr(39) & ">"
		strtmpMessage = strtmpMessage & "<tr><td style='font-family:verdana; font-size:9pt; font-weight:bold;' width='50%'>Machine Name</td><td style='font-family:verdana; font-size:8pt'>" & System.Windows.Forms.SystemInformation.ComputerName & "</td></tr>"
		strtmpMessage = strtmpMessage & "<tr><td style='font-family:verdana; font-size:9pt; font-weight:bold;'>User Name</td><td style='font-family:verdana; font-size:8pt'>" & System.Windows.Forms.SystemInformation.UserName & "</td></tr>"

		' Platforms not listed here leave the OS cell empty.
		Select Case mVersion.Platform
			Case PlatformID.Unix
				strOSName = "Unix"
			Case PlatformID.Win32S
				strOSName = "Windows 32s"
			Case PlatformID.Win32Windows
				strOSName = "Windows 95 or Later"
			Case PlatformID.Win32NT
				strOSName = "Windows NT or later"
			Case PlatformID.WinCE
				strOSName = "Windows CE"

		End Select

		strtmpMessage = strtmpMessage & "<tr><td style='font-family:verdana; font-size:9pt; font-weight:bold;'>OS</td><td style='font-family:verdana; font-size:8pt'>" & strOSName & "</td></tr>"
		strtmpMessage = strtmpMessage & "<tr><td style='font-family:verdana; font-size:9pt; font-weight:bold;'>Windows Version</td><td style='font-family:verdana; font-size:8pt'>" & mVersion.Version.Major.ToString() + "." + mVersion.Version.Minor.ToString() & "</td></tr>"
		strtmpMessage = strtmpMessage & "<tr><td style='font-family:verdana; font-size:9pt; font-weight:bold;'>Build</td><td style='font-family:verdana; font-size:8pt'>" & mVersion.Version.Build.ToString() & "</td></tr>"
		strtmpMessage = strtmpMessage & "<tr><td style='font-family:verdana; font-size:9pt; font-weight:bold;'>Service Pack</td><td style='font-family:verdana; font-size:8pt'>" & mVersion.ServicePack & "</td></tr>"

		Dim strFromEmail As String = ""
		Dim mNodeList As XmlNodeList = mvarRecentFilesDOM.SelectNodes("//RecentLogFiles/File")
		' strFromEmail is always empty at this point, so the sender is the product name without
		' spaces followed by the version: "My App" with 3.2.1 gives MyApp3.2.1 before the at sign.
		If strFromEmail.Length = 0 Then
			strFromEmail = "<" & System.Windows.Forms.Application.ProductName.Replace(" ", "") & strAppVersion & "@vendor.example" & ">"
		End If
		Dim msgMail As New System.Net.Mail.MailMessage(strFromEmail, MAILTO, "Log File Generated from " & System.Windows.Forms.Application.ProductName & " " & strAppVersion, strtmpMessage)

		Try

			Select Case MailingOption
				Case SendMailOptions.Automatic
					Try
						' The mail method's errors are wrapped here and then reach the outer
						' catch, which rethrows only when RaiseError is True.
						Call MailAutomatic(mNodeList.Count, msgMail, intProxyPort, strProxyServer, strProxyDomainName, strProxyUserName, strProxyPassword)
					Catch exICom As System.Exception
						Throw New System.Exception(exICom.Message)
					End Try
			End Select

		Catch exfwd As Exception
			If mvarbRaiseError Then Throw New System.Exception(exfwd.Message)
		End Try
	End Sub

	''' <summary>
	''' Builds the same support message as SendEmailwithProxy but passes no proxy; MailAutomatic's
	''' defaults then skip every proxy setting.
	''' </summary>
	Public Sub SendEmail(Optional ByVal MailingOption As SendMailOptions = SendMailOptions.Automatic)

		Dim strtmpMessage As String
		Dim strOSName As String = ""
		Dim mVersion As System.OperatingSystem = System.Environment.OSVersion
		Dim mVerInfo As System.Version
		Dim strAppVersion As String
		'
		' find the application version
		'
		mVerInfo = My.Application.Info.Version
		strAppVersion = mVerInfo.Major.ToString() + "." + mVerInfo.Minor.ToString & "." & mVerInfo.Build.ToString()

		strtmpMessage = "<!DOCTYPE HTML PUBLIC " & Chr(34) & "-//IETF//DTD HTML//EN" & Chr(34) & ">" & System.Environment.NewLine
		strtmpMessage = strtmpMessage & "<html><head><title>" & System.Windows.Forms.Application.ProductName & " Log File</title></head><body>"
		strtmpMessage = strtmpMessage & "<p style='font-family:verdana; font-size:8pt'>Hello Support Team,<br/><br/>This email is been sent from " & System.Windows.Forms.Application.ProductName & " " & strAppVersion & "; application.<br/><br/>Sent at: " & String.Format("{0:MMM dd yyyy  HH:mm:ss}", DateTime.Now) & " (Local Time)</p><hr/>"
		strtmpMessage = strtmpMessage & "<h4 style='font-family:verdana; font-weight:bold'>Machine Details</h4>"
		strtmpMessage = strtmpMessage & "<table border=" & Chr(39) & "1" & Chr(39) & " cellpadding=" & Chr(39) & "2" & Chr(39) & " cellspacing=" & Chr(39) & "2" & Chr(39) & " width=" & Chr(39) & "300" & Chr(39) & ">"
		strtmpMessage = strtmpMessage & "<tr><td style='font-family:verdana; font-size:9pt; font-weight:bold;' width='50%'>Machine Name</td><td style='font-family:verdana; font-size:8pt'>" & System.Windows.Forms.SystemInformation.ComputerName & "</td></tr>"
		strtmpMessage = strtmpMessage & "<tr><td style='font-family:verdana; font-size:9pt; font-weight:bold;'>User Name</td><td style='font-family:verdana; font-size:8pt'>" & System.Windows.Forms.SystemInformation.UserName & "</td></tr>"

		Select Case mVersion.Platform
			Case PlatformID.Unix
				strOSName = "Unix"
			Case PlatformID.Win32S
				strOSName = "Windows 32s"
			Case PlatformID.Win32Windows
				strOSName = "Windows 95 or Later"
			Case PlatformID.Win32NT
				strOSName = "Windows NT or later"
			Case PlatformID.WinCE
				strOSName = "Windows CE"

		End Select

		strtmpMessage = strtmpMessage & "<tr><td style='font-family:verdana; font-size:9pt; font-weight:bold;'>OS</td><td style='font-family:verdana; font-size:8pt'>" & strOSName & "</td></tr>"
		strtmpMessage = strtmpMessage & "<tr><td style='font-family:verdana; font-size:9pt; font-weight:bold;'>Windows Version</td><td style='font-family:verdana; font-size:8pt'>" & mVersion.Version.Major.ToString() + "." + mVersion.Version.Minor.ToString & "</td></tr>"
		strtmpMessage = strtmpMessage & "<tr><td style='font-family:verdana; font-size:9pt; font-weight:bold;'>Build</td><td style='font-family:verdana; font-size:8pt'>" & mVersion.Version.Build.ToString() & "</td></tr>"
		strtmpMessage = strtmpMessage & "<tr><td style='font-family:verdana; font-size:9pt; font-weight:bold;'>Service Pack</td><td style='font-family:verdana; font-size:8pt'>" & mVersion.ServicePack & "</td></tr>"

		Dim strFromEmail As String = ""
		strtmpMessage = strtmpMessage & "</table>"

		strtmpMessage = strtmpMessage & "</table></body></html>"

		' Read before MailAutomatic runs; its count decides how many files are attached.
		Dim mNodeList As XmlNodeList = mvarRecentFilesDOM.SelectNodes("//RecentLogFiles/File")
		If strFromEmail.Length = 0 Then
			strFromEmail = "<" & System.Windows.Forms.Application.ProductName.Replace(" ", "") & strAppVersion & "@vendor.example" & ">"
		End If
		Dim msgMail As New System.Net.Mail.MailMessage(strFromEmail, MAILTO, "Log File Generated From " & System.Windows.Forms.Application.ProductName & " " & strAppVersion, _
		strtmpMessage)

		Try

			Select Case MailingOption
				Case SendMailOptions.Automatic
					Try
						Call MailAutomatic(mNodeList.Count, msgMail)
					Catch exICom As System.Exception
						Throw New System.Exception(exICom.Message)
					End Try
			End Select

		Catch exfwd As Exception
			If mvarbRaiseError Then Throw New System.Exception(exfwd.Message)
		End Try

	End Sub

	Private Sub MailFromOutlook(ByVal intRecentFilecount As Integer, ByVal msgMail As System.Net.Mail.MailMessage)

		Dim ol As Object
		Try

			ol = CreateObject("Outlook.Application")
			ol.CreateItem(ol.OlItemType.olMailItem)
			If Not ol Is Nothing Then
				Dim MailItem As Object
				MailItem = ol.CreateItem(ol.OlItemType.olMailItem)
				MailItem.To = MAILTO
				MailItem.Subject = msgMail.Subject

				MailItem.HTMLBody = msgMail.Body

				If intRecentFilecount = 1 Then
					MailItem.Attachments.Add(mvarRecentFilesDOM.SelectNodes("//RecentLogFiles/File").Item(0).InnerText)
				End If
				If intRecentFilecount >= 2 Then
					MailItem.Attachments.Add(mvarRecentFilesDOM.SelectNodes("//RecentLogFiles/File").Item(intRecentFilecount - 1).InnerText)
					MailItem.Attachments.Add(mvarRecentFilesDOM.SelectNodes("//RecentLogFiles/File").Item(intRecentFilecount - 2).InnerText)
				End If

				MailItem.Display(True)
				MailItem = Nothing
				ol.Quit()
				ol = Nothing
			End If

			msgMail.Dispose()

		Catch exICom As System.MissingMemberException
			If mvarbRaiseError Then System.Windows.Forms.MessageBox.Show(exICom.Message, System.Windows.Forms.Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)

		Catch exfwd As Exception
			If mvarbRaiseError Then
				If mvarbRaiseError Then System.Windows.Forms.MessageBox.Show(exfwd.Message, System.Windows.Forms.Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
			End If

		Finally
			msgMail = Nothing
		End Try
	End Sub

	''' <summary>
	''' Escapes the five XML special characters so entry text cannot break the log's markup. &amp;
	''' is replaced first so the entities added afterwards are not escaped again, e.g. a&lt;b &amp;
	''' c becomes a&amp;lt;b &amp;amp; c; a Nothing argument throws.
	''' </summary>
	Private Function ReplaceXMLKeywords(ByVal strMessage As String) As String

		strMessage = strMessage.Replace("&", "&amp;")
		strMessage = strMessage.Replace("<", "&lt;")
		strMessage = strMessage.Replace(">", "&gt;")
		strMessage = strMessage.Replace(Chr(34), "&quot;")
		strMessage = strMessage.Replace("'", "&#39;")

		Return strMessage
	End Function

#End Region

#Region "Public Function OpenLog(ByVal strFileNamePrefix As String) As TextWriter"

	''' <summary>
	''' Builds the file name when none is set, strips the end tag of an existing file and opens an
	''' appending writer. For a new file only, it writes a recent-files entry and the &lt;Log&gt;
	''' header; it then writes an opening line and &lt;/Log&gt;. Returns the shared writer, which
	''' the next RemoveEndTag closes and replaces, or Nothing when logging is disabled or opening
	''' fails with RaiseError off.
	''' </summary>
	Public Function OpenLog(Optional ByVal strFileNamePrefix As String = "") As TextWriter
		If mvarDisabledLog Then
			Return Nothing
		End If

		' can open a closed log so we need to reset status
		mvarbLogClosed = False
		Try
			' Set File Name Information
			Dim blnLogFileAlreadExist As Boolean = False
			' A non-blank prefix argument replaces the stored prefix for this open and for later
			' ones.
			If strFileNamePrefix.Trim.Length > 0 Then
				mvarFileNamePrefix = strFileNamePrefix.Trim
			End If

			Dim strFileNameSuffix As String = ""
			' The stored suffix is joined with an underscore: prefix Orders and suffix eu give
			' Orders, then the date part, then _eu.xml.
			If mvarFileNameSuffix.Trim.Length > 0 Then
				strFileNameSuffix = "_" & mvarFileNameSuffix
			End If

			' Any other frequency value leaves mvarstrFileName as it was.
			If mvarLogFrequency = FileFrequency.Daily Then
				' The date is taken only when the name is first built; while mvarLogFileName keeps
				' its value, later opens reuse it.
				If mvarLogFileName.Trim.Length = 0 Then
					If mvarFileNamePrefix.Trim.Length > 0 Then
						mvarLogFileName = mvarFileNamePrefix & "_" & System.DateTime.Now.ToString("yyyy_MM_dd") & strFileNameSuffix & ".xml"
					Else
						' Without a prefix, the name starts with the product name with its spaces
						' removed.
						mvarLogFileName = System.Windows.Forms.Application.ProductName.Replace(" ", "") & "_" & System.DateTime.Now.ToString("yyyy_MM_dd") & strFileNameSuffix & ".xml"
					End If
				End If
				mvarstrFileName = mvarCompleteLogFolderPath + "\" + mvarLogFileName
			ElseIf mvarLogFrequency = FileFrequency.AppStart Then
				If mvarLogFileName.Trim.Length = 0 Then
					If mvarFileNamePrefix.Trim.Length > 0 Then
						' The timestamp down to milliseconds gives each newly built name its own
						' file.
						mvarLogFileName = mvarFileNamePrefix & System.DateTime.Now.ToString("_yyyy_MM_dd_HH_mm_ss_fff") & strFileNameSuffix & ".xml"
					Else
						mvarLogFileName = System.Windows.Forms.Application.ProductName.Replace(" ", "") & System.DateTime.Now.ToString("_yyyy_MM_dd_HH_mm_ss_fff") & strFileNameSuffix & ".xml"
					End If
				End If
				mvarstrFileName = mvarCompleteLogFolderPath + "\" + mvarLogFileName
			End If

			' An earlier session, or this one before CloseLog (as when sending e-mail), left
			' "</Log>" at the end of the file. It is stripped here so the new lines land inside
			' the same root element, and the header below is skipped.
			If File.Exists(mvarstrFileName) Then
				' file already exists
				blnLogFileAlreadExist = True

				' Remove end tag from log file
				Dim reader As New StreamReader(mvarstrFileName)
				Dim strOpenLog As String
				strOpenLog = reader.ReadToEnd()
				reader.Close()
				If strOpenLog.IndexOf("</Log>") > -1 Then
					strOpenLog = strOpenLog.Replace("</Log>", "").TrimEnd
				End If

				' StreamWriter overwrites by default, so the stripped text replaces the old
				' content before AppendText reopens the file.
				Dim SW As New StreamWriter(mvarstrFileName)
				SW.Write(strOpenLog)
				SW.Close()

			End If

			' File.AppendText creates the file when it is missing. A <Log> header and a
			' recent-files entry are written for a new file. An existing file already has its
			' header, so only a new "Log opened at" line is added inside the existing root.
			mvarTextWriterTS = File.AppendText(mvarstrFileName)
			' Add a start tag for the XML file if file is not already exist
			If blnLogFileAlreadExist = False Then
				' Write to the recent files Log Helper
				RecentFileEntry()
				' The root carries the product name (spaces removed) and version in its app
				' attribute, plus a default namespace that every later l, sl and cl element falls
				' under.
				mvarTextWriterTS.WriteLine("<Log app=" & Chr(34) + System.Windows.Forms.Application.ProductName.Replace(" ", "") & " " & System.Windows.Forms.Application.ProductVersion & Chr(34) & " xmlns =" + Chr(34) + "http://www.vendor.example/Schema/Vendor/Programs/xmlLogger/Log/Test01/" + Chr(34) + ">")
			End If

			' Add the open line
			mvarTextWriterTS.WriteLine("<sl><o>Log opened at:</o><dt>" & System.DateTime.Today.ToString("yyyy-MM-dd") & "</dt><t>" & System.DateTime.Now.ToString("HH:mm:ss") & "</t></sl>")

			'Write out an End Tag
			mvarTextWriterTS.WriteLine("</Log>")
			' Flushing at once leaves the file well-formed on disk even if no entry is ever
			' written.
			mvarTextWriterTS.Flush()

			Return mvarTextWriterTS
		Catch exfwd As Exception
			If mvarbRaiseError Then Throw New System.Exception(exfwd.Message)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Reads the default value of the executable's App Paths key under HKEY_LOCAL_MACHINE; an empty
	''' string comes back when the key or the value is missing.
	''' </summary>
	Public Function GetApplicationPath(ByVal ExeName As String) As String
		Dim strValue As String

		strValue = GetRegistryValue("Software\Microsoft\Windows\CurrentVersion\App Paths\" & ExeName, "", "")
		Return strValue

	End Function

	''' <summary>
	''' strSubKey is a value name within strKey, and an empty name means the key's default value.
	''' The key is opened read-only, and objDefaultValue is returned when the key or value is
	''' missing, or when reading fails with RaiseError off.
	''' </summary>
	Public Function GetRegistryValue(ByVal strKey As String, ByVal strSubKey As String, ByVal objDefaultValue As Object) As Object

		Try
			Dim objRegistry As Microsoft.Win32.RegistryKey
			GetRegistryValue = objDefaultValue

			objRegistry = My.Computer.Registry.LocalMachine.OpenSubKey(strKey, False)

			If Not objRegistry Is Nothing Then
				GetRegistryValue = objRegistry.GetValue(strSubKey, objDefaultValue)
				objRegistry.Close()
			End If

		Catch exfwd As Exception

			If mvarbRaiseError Then Throw New System.Exception(exfwd.Message)

			GetRegistryValue = objDefaultValue

		End Try

	End Function

	''' <summary>
	''' Closes the log, then deletes folders with their contents under the Log folder of the
	''' application base directory, whatever path was given to the constructor: every year folder
	''' other than the current year, and every month folder of the current year other than the
	''' current month.
	''' </summary>
	Public Function DeleteLogFiles() As Boolean
		Dim mNodeList As XmlNodeList = Nothing
		mNodeList = mvarRecentFilesDOM.SelectNodes("//RecentLogFiles/File")
		' Close the current log so can be deleted
		CloseLog()

		Dim strLogFolderPath As String = System.AppDomain.CurrentDomain.BaseDirectory() + "Log\"

		Dim DirInfo As New DirectoryInfo(strLogFolderPath)
		Dim YearFolder As DirectoryInfo
		For Each YearFolder In DirInfo.GetDirectories
			If YearFolder.Name = Now.Year Then
				Dim inDirInfo As New DirectoryInfo(YearFolder.FullName)
				Dim MonthFolder As DirectoryInfo
				For Each MonthFolder In inDirInfo.GetDirectories
					If MonthFolder.Name = Now.Month Then
						Dim inDirInfo1 As New DirectoryInfo(YearFolder.FullName)
						inDirInfo1.GetDirectories()
					Else
						' Setting the attribute to Archive alone clears any read-only flag on the
						' folder before the recursive delete.
						MonthFolder.Attributes = FileAttributes.Archive
						Directory.Delete(MonthFolder.FullName, True)
					End If
				Next
			Else
				YearFolder.Attributes = FileAttributes.Archive
				Directory.Delete(YearFolder.FullName, True)
			End If

		Next
	End Function

#End Region

#Region "Log4Net - Database Logging with WriteToDatabase Option to True"

	''' <summary>
	''' Closes the shared connection if it is open, applies the current connection string and opens
	''' it again, returning True only on success. Failures are swallowed whatever RaiseError is, and
	''' an empty connection string returns False without touching the connection.
	''' </summary>
	Private Function OpenCloseConnection() As Boolean

		Dim blnSQLConnectionOpen As Boolean = False

		Try
			'check the database connection string is available; if available then only open the connection
			If Not String.IsNullOrEmpty(mvarXMLLoggerDatabaseConnectionString) Then

				If mvarSQLDBConnection Is Nothing Then
					mvarSQLDBConnection = New SqlConnection
				End If

				' ConnectionString can only be changed while the connection is closed, which is
				' why it is closed first.
				If mvarSQLDBConnection.State = ConnectionState.Open Then
					mvarSQLDBConnection.Close()
				End If

				mvarSQLDBConnection.ConnectionString = mvarXMLLoggerDatabaseConnectionString
				mvarSQLDBConnection.Open()

				blnSQLConnectionOpen = True

				mvarXMLLoggerSQLConnectionOpen = True

			End If
		Catch exfwd As Exception

		End Try
		Return blnSQLConnectionOpen
	End Function

	''' <summary>
	''' Checks the buffer and database settings stored in the properties and, when all pass,
	''' rebuilds both connection strings from them. Returns False when log4net logging is off, or
	''' when a check fails with RaiseError off.
	''' </summary>
	Private Function CheckLog4NetInputs() As Boolean
		Dim blnRetValue As Boolean = False
		Try
			' Check Log4Net instance is enable or not if enable then validate log4Net input values
			If mvarLog4NetLogging Then
				If mvarLog4NetBuffer Then
					If (String.IsNullOrEmpty(mvarLog4NetBufferSize) Or mvarLog4NetBufferSize <= 0) Then
						Throw New System.Exception("Log4NetBufferSize is empty/invalid")
					End If
				End If

				If String.IsNullOrEmpty(mvarDatabaseServer) Then
					Throw New System.Exception("DatabaseServer is empty")
				End If

				If String.IsNullOrEmpty(mvarDatabaseName) Then
					Throw New System.Exception("DatabaseName is empty")
				End If

				If String.IsNullOrEmpty(mvarDatabaseUser) Then
					Throw New System.Exception("DatabaseUser is empty")
				End If

				If String.IsNullOrEmpty(mvarDatabasePassword) Then
					Throw New System.Exception("DatabasePassword is empty")
				End If
				' Construct Actual Connection String and Log4Net Connection String here with Actual Database Name
				mvarXMLLoggerDatabaseConnectionString = New SqlConnectionStringBuilder With {.DataSource = mvarDatabaseServer, .InitialCatalog = mvarDatabaseName, .UserID = mvarDatabaseUser, .Password = mvarDatabasePassword}.ConnectionString
				mvarLog4NetSQLConnectionString = mvarXMLLoggerDatabaseConnectionString
				blnRetValue = True
			End If
		Catch exfwd As Exception
			If mvarbRaiseError Then Throw New System.Exception(exfwd.Message)
			blnRetValue = False
		End Try
		Return blnRetValue
	End Function

	''' <summary>
	''' log4net is configured only while this instance has no logger, and only when neither the
	''' connection string nor the Log4Net resource is empty; otherwise this returns False. Unlike
	''' the other methods, it rethrows whatever RaiseError is set to.
	''' </summary>
	Private Function InitializeLog4Net(ByVal strConnectionString As String) As Boolean
		Dim blnRetValue As Boolean = False
		Try
			' Check Log4Net Instance and ConnectionString is Null then only Create Log4Net configuration instance
			If (mvarLog4Netlogger Is Nothing) AndAlso (Not String.IsNullOrEmpty(strConnectionString)) Then
				' Declare String variable to Hold Log4Net XML Configuration
				Dim strLog4NetXML As String = ""
				Dim doc As XmlDocument = New XmlDocument()
				' Read Log4Net configuration XML from resources
				strLog4NetXML = My.Resources.Log4Net
				' Check Configuration File is not empty then continue otherwise don't load logger instance
				If (Not String.IsNullOrEmpty(strLog4NetXML) AndAlso strLog4NetXML <> "") Then
					' Load Configuration XML String to XML Object
					doc.LoadXml(strLog4NetXML)
					' Construct ConnectionString and Update it Log4Net.config connectionString parameter
					If doc.SelectSingleNode("//connectionString/@value") IsNot Nothing Then
						' SelectSingleNode finds only the first connectionString value attribute
						' in the resource XML; if there is none, the resource's own setting stays.
						doc.SelectSingleNode("//connectionString/@value").InnerText = strConnectionString.Trim
					End If
					' Initialize Log4Net Configuration instance with XML object
					log4net.Config.XmlConfigurator.Configure(doc.DocumentElement)
					' Initialize the logger with the created Log4Net configuration
					mvarLog4Netlogger = LogManager.GetLogger("SQL")
					' By this point XmlConfigurator.Configure has configured log4net's shared
					' repository, so the settings reach any other logger obtained from it in the
					' process, not only this instance's.
					blnRetValue = True
					mvarLog4NetInitialized = True
				End If
			End If

		Catch exfwd As Exception
			Throw New System.Exception(exfwd.Message)
		End Try
		Return blnRetValue
	End Function

	Private Function getConfigStringUsingString(ByVal strConnectionString As String) As String
		Dim strLog4NetXML As String = ""
		Try
			strLog4NetXML = "<log4net name=""log4net""><appender name=""SQLAppender"" type=""log4net.Appender.ADONetAppender""><bufferSize value=""1""/><connectionString value=""LOG4NETSQLCONNECTIONSTRING""/><connectionType value=""System.Data.SqlClient.SqlConnection, System.Data, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089""/><commandText value=""INSERT INTO Logger ([Date],[Thread],[Level],[Logger],[Message],[Exception],[User],[TenantName],[CustomerNumber],[Machine],[Module]) VALUES (@log_date, @thread, @log_level, @logger, @message, @exception, @user, @tenantName, @customerNumber, @machine, 'CP')""/><parameter><parameterName value=""@machine""/><dbType value=""String""/><size value=""255""/><layout type=""log4net.Layout.PatternLayout""><conversionPattern value=""%property{log4net:HostName}""/></layout></parameter><parameter><parameterName value=""@log_date""/><dbType value=""DateTime""/><layout type=""log4net.Layout.RawTimeStampLayout""/></parameter><parameter><parameterName value=""@thread""/><dbType value=""String"" /><size value=""255""/><layout type=""log4net.Layout.PatternLayout""><conversionPattern value=""%thread""/></layout></parameter><parameter><parameterName value=""@log_level""/><dbType value=""String""/><size value=""50""/><layout type=""log4net.Layout.PatternLayout""><conversionPattern value=""%level"" /></layout></parameter><parameter><parameterName value=""@logger""/><dbType value=""String""/><size value=""255""/><layout type=""log4net.Layout.PatternLayout""><conversionPattern value=""%logger""/></layout></parameter><parameter><parameterName value=""@user""/><dbType value=""String""/><size value=""50""/><layout type=""log4net.Layout.PatternLayout""><conversionPattern value=""%X{user}""/></layout></parameter><parameter><!-- RL-2713 --><parameterName value=""@tenantName""/><dbType value=""String""/><size value=""50""/><layout type=""log4net.Layout.PatternLayout""><conversionPattern value=""%X{tenantName}""/></layout></parameter><parameter><!-- RL-2713 --><parameterName value=""@customerNumber""/><dbType value=""String""/><size value=""50""/><layout type=""log4net.Layout.PatternLayout""><conversionPattern value=""%X{customerNumber}""/></layout></parameter><parameter><parameterName value=""@message""/><dbType value=""String""/><size value=""4000""/><layout type=""log4net.Layout.PatternLayout""><conversionPattern value=""%message""/></layout></parameter><parameter><parameterName value=""@exception""/><dbType value=""String""/><size value=""2000""/><layout type=""log4net.Layout.ExceptionLayout""/></parameter></appender><logger name=""SQL""><level value=""All""/><appender-ref ref=""SQLAppender""/></logger></log4net>"
		Catch exfwd As Exception
			Throw New System.Exception(exfwd.Message)
		End Try

		Return strLog4NetXML.Replace("LOG4NETSQLCONNECTIONSTRING", strConnectionString.Trim)
	End Function

#End Region

End Class
