'------------------------------------------------------------------------------
' Strongly typed access to the project's resources in My Project\Resources.resx,
' in the form that Visual Studio's resource designer keeps.
'------------------------------------------------------------------------------

Namespace My.Resources

	<Global.Microsoft.VisualBasic.HideModuleName()>
	Friend Module Resources

		Private resourceMan As Global.System.Resources.ResourceManager

		Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
			Get
				If resourceMan Is Nothing Then
					resourceMan = New Global.System.Resources.ResourceManager("solraTra.Logger.Core.Resources", GetType(Resources).Assembly)
				End If
				Return resourceMan
			End Get
		End Property

		''' <summary>
		''' The log4net configuration that cLog.InitializeLog4Net loads; its connectionString
		''' value is replaced there.
		''' </summary>
		Friend ReadOnly Property Log4Net() As String
			Get
				Return ResourceManager.GetString("Log4Net")
			End Get
		End Property

	End Module

End Namespace
