' Maps rows of the DT_Action table to cls_DT_Action objects and back, building every SQL statement
' as a concatenated string and running it through the connector held by the IConnectionVars
' argument. Reads go from GetDT_Action or GetDT_Action_ByJobID, through GetSQL_DT_Action and the
' connector's dataset call, into Populate_DT_Action. Writes go from InsertDT_Action or
' UpdateDT_Action, through their SQL builder, into ExecSQL. Every method catches its own
' exceptions, reports them through chlHandler.Err_Handler, and returns a default value (a blank
' object, False, an empty string or an empty collection) rather than throwing.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums

Public Class clsDT_Action

#Region "Populate DT_Action"
	''' <summary>
	''' Reads row lRow (default 0) of the first table into a new cls_DT_Action, so the column names
	''' must match the select list of GetSQL_DT_Action. On an empty dataset the blank object comes
	''' back unchanged, and on a connector error the error is reported first. Text columns use
	''' ToString, so a DBNull becomes an empty string. The other columns must convert to their
	''' property types, and a failed conversion or a bad row index jumps to the Catch, leaving t
	''' only partly filled.
	''' </summary>
	Friend Shared Function Populate_DT_Action(ByVal typConnection As IConnectionVars, ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_DT_Action

		Dim t As New cls_DT_Action
		Try

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error_
					Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

				Case TrueFalseErrorType.True_

				Case TrueFalseErrorType.False_
					With dtsDataset.Tables(0).Rows(lRow)
						t.ID = .Item("ID")
						t.Action = .Item("Action")
						t.SourceDirectory = .Item("SourceDirectory").ToString
						t.SourceFile = .Item("SourceFile").ToString
						t.TargetDirectory = .Item("TargetDirectory").ToString
						t.TargetFile = .Item("TargetFile").ToString
						t.SequenceNo = .Item("SequenceNo")
						t.IPAddress = .Item("IPAddress").ToString
						t.PortNo = .Item("PortNo")
						t.UseSSLEncryption = .Item("UseSSLEncryption")
						t.Username = .Item("Username").ToString
						t.Password = .Item("Password").ToString
						t.TransferType = .Item("TransferType")
						t.JobID = .Item("JobID")
					End With

			End Select

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

		End Try
		Return t
	End Function

#End Region

#Region "Update DT_Action"
	''' <summary>
	''' Process the update of the row in the database.
	''' </summary>
	''' <param name="typDT_Action">The DT_Action object containing all data.</param>
	''' <returns>Returns True if successful, False if not.</returns>
	Friend Shared Function UpdateDT_Action(ByVal typConnection As IConnectionVars, ByVal typDT_Action As cls_DT_Action) As Boolean
		' Starts as False, so any exception before ExecSQL returns makes the method report
		' failure.
		Dim bOK As Boolean = False
		Try
			Dim sSQL As String = ""

			'get the update SQL
			sSQL = GetSQL_Update_DT_Action(typConnection, typDT_Action)
			' If building the SQL failed, the builder has already reported it and may hand back an
			' empty or partial string, which is still passed to ExecSQL.
			bOK = typConnection.dbcConnector.ExecSQL(sSQL)
			If bOK = False Then
				' ExecSQL signals failure by returning False, so the details come from the
				' connector's stored exception rather than from a thrown one.
				Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bOK
	End Function
#End Region

#Region "Insert DT_Action"
	''' <summary>
	''' Process the insert of the DT_Action in the database.
	''' </summary>
	''' <param name="typDT_Action">The DT_Action object containing all data.</param>
	''' <returns>Returns True if successful, False if not.</returns>
	Friend Shared Function InsertDT_Action(ByVal typConnection As IConnectionVars, ByVal typDT_Action As cls_DT_Action) As Boolean
		Dim bOK As Boolean = False
		Try
			Dim sSQL As String = ""

			'get the insert SQL
			sSQL = GetSQL_Insert_DT_Action(typConnection, typDT_Action)
			' ID is not part of the insert, and nothing reads it back, so typDT_Action.ID keeps
			' whatever value it had before the call.
			bOK = typConnection.dbcConnector.ExecSQL(sSQL)
			If bOK = False Then
				' Same reporting path as in UpdateDT_Action, using the connector's last stored
				' exception.
				Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bOK
	End Function
#End Region

#Region "SQL Functions DT_Action"
	''' <summary>
	''' Get the Insert SQL for the DT_Action.
	''' </summary>
	''' <param name="typDT_Action">The DT_Action object containing all data.</param>
	''' <returns>Returns a string containing the SQL statement.</returns>
	Friend Shared Function GetSQL_Insert_DT_Action(ByVal typConnection As IConnectionVars, ByVal typDT_Action As cls_DT_Action) As String
		Dim sSQL As String = ""
		Try
			With typDT_Action
				' The column list and the VALUES list are matched by position, so adding or
				' reordering a column means changing both lists in the same order.
				sSQL = " INSERT INTO [DT_Action] "
				sSQL &= " ( "
				sSQL &= "  [Action] "
				sSQL &= ", [SourceDirectory] "
				sSQL &= ", [SourceFile] "
				sSQL &= ", [TargetDirectory] "
				sSQL &= ", [TargetFile] "
				sSQL &= ", [SequenceNo] "
				sSQL &= ", [IPAddress] "
				sSQL &= ", [PortNo] "
				sSQL &= ", [UseSSLEncryption] "
				sSQL &= ", [Username] "
				sSQL &= ", [Password] "
				sSQL &= ", [TransferType] "
				sSQL &= ", [JobID] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				' Numeric and Boolean fields are appended through VB's default string conversion.
				' For example, PortNo 21 gives "21" and UseSSLEncryption gives "True" or "False".
				' String fields go through the connector's Str2SQL first.
				sSQL &= "  " & .Action
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SourceDirectory)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SourceFile)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TargetDirectory)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TargetFile)
				sSQL &= ", " & .SequenceNo
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.IPAddress)
				sSQL &= ", " & .PortNo
				sSQL &= ", " & .UseSSLEncryption
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Username)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Password)
				sSQL &= ", " & .TransferType
				sSQL &= ", " & .JobID
				sSQL &= " ) "
			End With
		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' Get the Update SQL for the DT_Action.
	''' </summary>
	''' <param name="typDT_Action">The DT_Action object containing all data.</param>
	''' <returns>Returns a string containing the SQL statement.</returns>
	Friend Shared Function GetSQL_Update_DT_Action(ByVal typConnection As IConnectionVars, ByVal typDT_Action As cls_DT_Action) As String
		Dim sSQL As String = ""
		Try
			With typDT_Action
				' Every column except ID is overwritten, so the object should come from a full
				' read, or unset fields will replace the stored values.
				sSQL = " UPDATE [DT_Action] "
				sSQL &= " SET "
				sSQL &= "  [Action] = " & .Action
				sSQL &= ", [SourceDirectory] = " & typConnection.dbcConnector.Str2SQL(.SourceDirectory)
				sSQL &= ", [SourceFile] = " & typConnection.dbcConnector.Str2SQL(.SourceFile)
				sSQL &= ", [TargetDirectory] = " & typConnection.dbcConnector.Str2SQL(.TargetDirectory)
				sSQL &= ", [TargetFile] = " & typConnection.dbcConnector.Str2SQL(.TargetFile)
				sSQL &= ", [SequenceNo] = " & .SequenceNo
				sSQL &= ", [IPAddress] = " & typConnection.dbcConnector.Str2SQL(.IPAddress)
				sSQL &= ", [PortNo] = " & .PortNo
				sSQL &= ", [UseSSLEncryption] = " & .UseSSLEncryption
				sSQL &= ", [Username] = " & typConnection.dbcConnector.Str2SQL(.Username)
				sSQL &= ", [Password] = " & typConnection.dbcConnector.Str2SQL(.Password)
				sSQL &= ", [TransferType] = " & .TransferType
				sSQL &= ", [JobID] = " & .JobID
				' With ID 42, the string ends in " WHERE  [ID]  =  42", so only the row with that
				' key is changed.
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= .ID
			End With
		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Only builds the statement and does not run it. For example, JobID 7 gives " DELETE
	''' [DT_Action]  WHERE [JobID] = 7", which removes every action of that job.
	''' </summary>
	Friend Shared Function GetSQL_Delete_DT_Action_ByJobID(ByVal typConnection As IConnectionVars, ByVal lJobID As Long) As String
		Dim sSQL As String = ""
		Try
			sSQL = " DELETE [DT_Action] "
			sSQL &= " WHERE [JobID] = " & lJobID
		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Only builds the statement and does not run it. It uses nothing from the object except ID.
	''' </summary>
	Friend Shared Function GetSQL_Delete_DT_Action(ByVal typConnection As IConnectionVars, ByVal typDT_Action As cls_DT_Action) As String
		Dim sSQL As String = ""
		Try
			sSQL = " DELETE [DT_Action] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typDT_Action.ID
		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' Returns the SQL to get a list of DT_Actions from the database.
	''' </summary>
	''' <param name="sCondition">Optional condition.</param>
	''' <returns>A string containing the SQL statement.</returns>
	Friend Shared Function GetSQL_DT_Action(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""
		Try
			' The joined select is wrapped in a derived table aliased DT_Action, so the appended
			' condition can use plain column names such as JobID or SequenceNo without the Act
			' prefix.
			sSQL = " SELECT "
			sSQL &= " * "
			sSQL &= " FROM "
			sSQL &= " ( "
			sSQL &= " SELECT "
			sSQL &= "  Act.[ID] "
			sSQL &= ", Act.[Action] "
			sSQL &= ", Act.[SourceDirectory] "
			sSQL &= ", Act.[SourceFile] "
			sSQL &= ", Act.[TargetDirectory] "
			sSQL &= ", Act.[TargetFile] "
			sSQL &= ", Act.[SequenceNo] "
			sSQL &= ", Act.[IPAddress] "
			sSQL &= ", Act.[PortNo] "
			sSQL &= ", Act.[Username] "
			sSQL &= ", Act.[Password] "
			sSQL &= ", Act.[TransferType] "
			sSQL &= ", Act.[JobID] "
			sSQL &= ", Act.[UseSSLEncryption] "
			sSQL &= ", ActType.[Code] As Action_Description"
			sSQL &= ", TransferType.[Code] As TransferType_Desc"
			sSQL &= " FROM [DT_Action] Act "
			' The LEFT JOINs keep actions whose Action or TransferType value has no matching Enum
			' row, and Action_Description or TransferType_Desc is then null.
			sSQL &= " LEFT JOIN [DT_ActionType] ActType ON Act.Action = ActType.Enum "
			sSQL &= " LEFT JOIN [DT_TransferType] TransferType ON Act.TransferType = TransferType.Enum "

			sSQL &= " ) AS DT_Action "

			' The condition is appended as is, so it must begin with a space and its own WHERE or
			' ORDER BY keyword. An empty string returns all rows.
			sSQL &= sCondition

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
#End Region
#Region "Read DT_Action"
	''' <summary>
	''' Get a DT_Action with a specific ID.
	''' </summary>
	''' <param name="lDT_ActionID">The ID which is to be read.</param>
	''' <returns>Returns the data in an DT_Action object.</returns>
	Friend Shared Function GetDT_Action(ByVal typConnection As IConnectionVars, ByVal lDT_ActionID As Long) As cls_DT_Action

		Dim t As New cls_DT_Action
		Try

			' A Long ID selects this overload, and the String argument here sends the call to the
			' search-clause overload below.
			t = GetDT_Action(typConnection, " WHERE [ID] = " & lDT_ActionID)

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

		End Try
		Return t
	End Function
	''' <summary>
	''' Get DT_Action data from a search clause.
	''' </summary>
	''' <param name="sSearchClause">The search clause.</param>
	''' <returns>Returns the data in an DT_Action object.</returns>
	Friend Shared Function GetDT_Action(ByVal typConnection As IConnectionVars, ByVal sSearchClause As String) As cls_DT_Action

		Dim t As New cls_DT_Action

		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_DT_Action(typConnection, sSearchClause)
			Dim dts = typConnection.dbcConnector.GetDataSet(sSQL)
			' Only the first returned row is mapped. If the clause matches several rows, the
			' others are ignored, and if it matches none, a blank object comes back.
			t = Populate_DT_Action(typConnection, dts)
		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return t
	End Function

	''' <summary>
	''' Returns the raw DataTable, including the two description columns that Populate_DT_Action
	''' does not read. No ORDER BY is given, so the row order is whatever the database returns.
	''' </summary>
	Public Shared Function GetDTAction_Grid(ByVal typConnection As IConnectionVars, ByVal lJobID As Long) As DataTable

		Dim dma As New DataTable
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_DT_Action(typConnection, " WHERE JobID = " & lJobID)
			dma = typConnection.dbcConnector.GetDataTable(sSQL)
		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return dma
	End Function

	Friend Shared Function GetDT_Action_ByJobID(ByVal typConnection As IConnectionVars, ByVal lJobID As Long) As List(Of cls_DT_Action)
		Dim oClass As New List(Of cls_DT_Action)

		Try
			Dim sSQL As String = ""
			' The ORDER BY makes the list come back in SequenceNo order, for example 1, 2, 3,
			' whatever the insertion order was.
			sSQL = GetSQL_DT_Action(typConnection, " WHERE JobID = " & lJobID & " ORDER BY SequenceNo")
			Dim dts = typConnection.dbcConnector.GetDataSet(sSQL)

			With typConnection.dbcConnector
				Select Case .DatasetIsEmpty(dts)
					Case TrueFalseErrorType.Error_
						Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)

					' No rows, or an error, leaves the list empty instead of returning Nothing.
					Case TrueFalseErrorType.True_

					Case TrueFalseErrorType.False_
						For i = 0 To dts.Tables(0).Rows.Count - 1
							' Each call re-checks the same dataset for emptiness and then maps row
							' i, so the list index matches the row position in the ordered result.
							oClass.Add(Populate_DT_Action(typConnection, dts, i))
						Next
				End Select
			End With

		Catch ex As Exception
			Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return oClass
	End Function

#End Region

End Class
