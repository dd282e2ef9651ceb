' Registry look-ups and the clean-up of old log folders.
Public Class MachineTests

	<Fact>
	Public Sub RegistryValuesAndApplicationPathAreRead()
		' A new GUID in the name keeps this key clear of any real App Paths entry.
		Dim strExe As String = "solraTraTest" & Guid.NewGuid().ToString("N") & ".exe"
		Dim strKey As String = "Software\Microsoft\Windows\CurrentVersion\App Paths\" & strExe
		Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(strKey)
			' The key's default value is what GetApplicationPath returns.
			key.SetValue("", "/opt/tools/" & strExe)
			key.SetValue("Path", "/opt/tools")
		End Using
		Try
			Dim log As New cLog(NewFolder())
			Assert.Equal("/opt/tools/" & strExe, log.GetApplicationPath(strExe))
			Assert.Equal("/opt/tools", log.GetRegistryValue(strKey, "Path", "none"))
			Assert.Equal("none", log.GetRegistryValue(strKey, "Missing", "none"))
			' A missing subkey gives the default, just as a missing value does.
			Assert.Equal("none", log.GetRegistryValue(strKey & "\Missing", "Path", "none"))
			' An application with no key gives an empty string.
			Assert.Equal("", log.GetApplicationPath("missing" & strExe))
		Finally
			' The key is removed even when an assertion fails.
			Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(strKey)
		End Try
	End Sub

	<Fact>
	Public Sub DeleteLogFilesRemovesPastYearsAndMonths()
		' A program's BaseDirectory ends with a separator and the test host's does not, so the
		' clean-up runs in a domain set up as a program's.
		Dim setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"}
		Dim domain As AppDomain = AppDomain.CreateDomain("Program", Nothing, setup)
		Try
			domain.DoCallBack(AddressOf CleanUpAsAProgram)
			' The callback cannot return a value, so the results come back through domain data:
			' past year and past month deleted, today's folder kept.
			Assert.Equal({False, False, True}, CType(domain.GetData("Exists"), Boolean()))
		Finally
			AppDomain.Unload(domain)
		End Try
	End Sub

	Private Shared Sub CleanUpAsAProgram()
		Dim strLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log")
		Dim strPastYear As String = Path.Combine(strLog, (Today.Year - 1).ToString())
		' In January the previous month lies in last year, so the next month stands in as another
		' month of the current year.
		Dim strPastMonth As String = Path.Combine(strLog, Today.ToString("yyyy"), Today.AddMonths(If(Today.Month = 1, 1, -1)).ToString("MM"))
		Directory.CreateDirectory(Path.Combine(strPastYear, "05", "01"))
		Directory.CreateDirectory(Path.Combine(strPastMonth, "01"))
		' An empty path puts the log under the base directory and creates today's folder, which
		' must survive the clean-up.
		Dim log As New cLog("")

		log.DeleteLogFiles()
		AppDomain.CurrentDomain.SetData("Exists", {Directory.Exists(strPastYear), Directory.Exists(strPastMonth), Directory.Exists(DayFolder(AppDomain.CurrentDomain.BaseDirectory))})
	End Sub

End Class
