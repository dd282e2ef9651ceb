' Shared steps of the tests: a fresh folder, the open log file read back, and the closing of a
' message box that the library shows.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestSupport

	Function NewFolder() As String
		Return Path.Combine(Path.GetTempPath(), "solraTraTests", Guid.NewGuid().ToString("N"))
	End Function

	''' <summary>A port of 127.0.0.1 that nothing listens on now.</summary>
	Function FreePort() As Integer
		Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
		listener.Start()
		FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
		listener.Stop()
	End Function

	Function DayFolder(ByVal strFolder As String) As String
		Return Path.Combine(strFolder, "Log", Today.ToString("yyyy"), Today.ToString("MM"), Today.ToString("dd"))
	End Function

	''' <summary>Loads the logger's current file; a file that is not well-formed fails here.</summary>
	Function ReadLog(ByVal log As cLog, ByVal strFolder As String) As XmlDocument
		Dim doc As New XmlDocument()
		doc.LoadXml(File.ReadAllText(Path.Combine(DayFolder(strFolder), log.LogFileName)))
		Return doc
	End Function

	Function RecentFiles(ByVal strFolder As String) As String()
		Dim doc As New XmlDocument()
		doc.Load(Path.Combine(strFolder, "Log", "RecentFiles.xml"))
		Return doc.SelectNodes("//File").Cast(Of XmlNode).Select(Function(n) n.InnerText).ToArray()
	End Function

	''' <summary>
	''' Waits for the next message box, closes it, and gives its text (kept by Mono's message box
	''' form in the field msgbox_text).
	''' </summary>
	Function CloseNextBox() As Task(Of String)
		Return Task.Run(Function()
							For intTry As Integer = 1 To 300
								Threading.Thread.Sleep(100)
								For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
									Dim field = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
									If field IsNot Nothing Then
										box.Invoke(Sub() box.Close())
										Return CStr(field.GetValue(box))
									End If
								Next
							Next
							Return Nothing
						End Function)
	End Function

End Module
