Imports CommonLibrary

''' <summary>
''' The tool's start. It opens the set-up form that the settings imply: DBTYPE=1 (MS Access, as
''' frmServerConfig_MSAccess writes it) opens frmServerConfig_MSAccess, more than one database
''' (DBCOUNT) opens frmServerConfig_MultiSQLServer, anything else frmServerConfig_MSSQLSERVER.
''' A DBTYPE= or DBCOUNT= piece on the command line goes before the one in Server.dat, and a
''' command line for the SQL Server forms (SERVERNAME=, CREATENEWDB=) goes to them.
''' </summary>
Friend Module Mod_Start

	Friend Sub Main()
		Try
			Application.EnableVisualStyles()
			Application.SetCompatibleTextRenderingDefault(False)

			Dim saSettings() As String = Split(Replace(Environment.CommandLine, "|", " "), " ")
			Dim sDBType As String = gcmlFunction.GetValueFromArray(saSettings, "DBTYPE=")
			Dim sDBCount As String = gcmlFunction.GetValueFromArray(saSettings, "DBCOUNT=")
			Dim sIniFileString As String = ""
			If sDBType = "" AndAlso (gcmlFunction.GetValueFromArray(saSettings, "SERVERNAME=") <> "" OrElse gcmlFunction.GetValueFromArray(saSettings, "CREATENEWDB=") <> "") Then sDBType = "0"

			If IO.File.Exists(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Server.dat")) Then
				sIniFileString = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Server.dat"))
				If New Encryption("CommonLibrary.Encryption").Decrypt(sIniFileString) = True Then
					saSettings = Split(sIniFileString, vbCrLf)
					If sDBType = "" Then sDBType = gcmlFunction.GetValueFromArray(saSettings, "DBTYPE=")
					If sDBCount = "" Then sDBCount = gcmlFunction.GetValueFromArray(saSettings, "DBCOUNT=")
				End If
			End If

			If Val(sDBType) = frmServerConfig_MSAccess.EnumDatabaseType.MS_Access_Database Then
				Application.Run(New frmServerConfig_MSAccess)
			ElseIf Val(sDBCount) > 1 Then
				Application.Run(New frmServerConfig_MultiSQLServer)
			Else
				Application.Run(New frmServerConfig_MSSQLSERVER)
			End If
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

End Module
