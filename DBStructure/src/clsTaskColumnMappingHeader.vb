' Loads rows of the TaskColumnMappingHeader table into cls_TaskColumnMappingHeader objects and
' writes headers back together with their TaskColumnMapping child rows. Reads go from
' GetTaskColumnMappingHeader by ID, to the search-clause overload, to
' GetSQL_TaskColumnMappingHeader for the SELECT, then dbcConnector.GetDataSet, then
' Populate_TaskColumnMappingHeader for one row. Insert and Update open a transaction on
' typConnection.dbcConnector and run the header statement. They then run the child statements
' built by clsTaskColumnMapping and commit only if every step returned True, otherwise they roll
' back. Exceptions are caught in each method and passed to chlHandler.Err_Handler, after which the
' method returns its default object, empty string or False.
#Region " Option Statements "

Option Explicit On
Option Strict On
Option Infer Off

#End Region

#Region " Imports "
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary.IHandler
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
#End Region

''' <summary>
''' Every member is Shared and the class keeps no state; the connector, the current user and error
''' reporting all come from the IConnectionVars passed into each call.
''' </summary>
Public Class clsTaskColumnMappingHeader
#Region "TaskColumnMappingHeader Functions"

#Region "Populate_TaskColumnMappingHeader"
	''' <summary>
	''' When the dataset is empty, the new object comes back with its default values. A dataset
	''' error or a failed cast is reported, and the object is returned as filled so far.
	''' </summary>
	Public Overloads Shared Function Populate_TaskColumnMappingHeader( _
	  ByVal dtsDataset As DataSet, _
	  ByVal typConnection As IConnectionVars, _
	  Optional ByVal iRow As Integer = 0) As cls_TaskColumnMappingHeader

		Dim typTaskColumnMappingHeader As New cls_TaskColumnMappingHeader

		Try
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.True
				Case TrueFalseErrorType.False
					' iRow must be a valid index into the first table; an out-of-range row raises
					' and ends up in the Catch below.
					Dim dtrRow As DataRow = dtsDataset.Tables(0).Rows(iRow)
					With typTaskColumnMappingHeader
						.ID = CType(dtrRow("ID"), Long)
						.ScheduledTaskID = CType(dtrRow("ScheduledTaskID"), Long)
						.PrincipalID = CType(dtrRow("PrincipalID"), Long)
						.FileFormat = dtrRow("FileFormat").ToString
						' Only the two date columns are checked for DBNull; a DBNull in any other
						' cast column makes CType throw, so the remaining fields keep their
						' defaults.
						If Not IsDBNull(dtrRow("CreatedDate")) Then
							.CreatedDate = CType(dtrRow("CreatedDate"), Date)
						End If

						.CreatedByID = CType(dtrRow("CreatedByID"), Long)
						If Not IsDBNull(dtrRow("LastUpdated")) Then
							.LastUpdated = CType(dtrRow("LastUpdated"), Date)
						End If

						.LastUpdatedByID = CType(dtrRow("LastUpdatedByID"), Long)
						' Active is stored as the enum's integer value, the same form the insert
						' and update SQL write with CType(.Active, Integer).
						.Active = CType(dtrRow("Active"), YesNoType)


					End With
					dtrRow = Nothing
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
		Catch exExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
		End Try

		Return typTaskColumnMappingHeader
	End Function

#End Region

#Region "UpdateTaskColumnMappingHeader"
	''' <summary>
	''' Children are replaced, not merged: the header is updated, every mapping row for its ID is
	''' deleted, and each mapping in the in-memory list is inserted again, all in one transaction.
	''' </summary>
	Public Overloads Shared Function UpdateTaskColumnMappingHeader( _
	  ByVal typTaskColumnMappingHeader As cls_TaskColumnMappingHeader, _
	  ByVal typConnection As IConnectionVars) As Boolean

		Dim bResult As Boolean = False

		Try
			Dim sSQL As String

			' Each ExecTransaction call below runs inside this transaction, and every path after
			' it ends in a commit or a rollback.
			typConnection.dbcConnector.BeginTransaction()

			' Update Header
			sSQL = clsTaskColumnMappingHeader.GetSQL_Update_TaskColumnMappingHeader(typTaskColumnMappingHeader, typConnection)
			bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

			' If the header save is successful
			If bResult = True Then
				' Delete Children
				sSQL = clsTaskColumnMapping.GetSQL_Delete_TaskColumnMapping(typTaskColumnMappingHeader.ID, typConnection)
				' Once this delete runs, the in-memory list becomes the full set of mappings; an
				' empty list leaves the header with none.
				bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

			End If

			' If we're still okay to save
			If bResult = True Then
				' Process all Children of Type "TaskColumnMapping"
				With typTaskColumnMappingHeader
					Dim intIndex As Integer
           ' Unlike the insert path, this loop does not set HeaderID, so each mapping must already
           ' carry the header's ID.
           For intIndex = 0 To .TaskColumnMapping.Count - 1
           sSQL = clsTaskColumnMapping.GetSQL_Insert_TaskColumnMapping(.TaskColumnMapping(intIndex), typConnection)
           bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
           ' Stops at the first failed child insert so bResult stays False and the rollback below
           ' runs; with three mappings where the second fails, the third is never sent and the
           ' header update is undone too.
           If bResult = False Then Exit For
				  Next
				End With
			End If

			' If we're good so far...
			If bResult = True Then
				' The commit's own result is checked, so a failed commit also falls through to the
				' rollback and report.
				bResult = typConnection.dbcConnector.CommitTransaction
			End If

			If bResult = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch exExcept As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
		End Try

		Return bResult
	End Function

#End Region

#Region "InsertTaskColumnMappingHeader"
	''' <summary>
	''' Inserts the header and its mappings in one transaction; the header's new ID is only known
	''' after its INSERT runs, which is why the children are written afterwards.
	''' </summary>
	Public Overloads Shared Function InsertTaskColumnMappingHeader( _
	  ByVal typTaskColumnMappingHeader As cls_TaskColumnMappingHeader, _
	  ByVal typConnection As IConnectionVars) As Boolean

		Dim bResult As Boolean = False

		Try
			Dim sSQL As String

			typConnection.dbcConnector.BeginTransaction()

			' Insert Header
			sSQL = clsTaskColumnMappingHeader.GetSQL_Insert_TaskColumnMappingHeader(typTaskColumnMappingHeader, typConnection)
			bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

			' If we inserted it, get and set the ID, then insert the children.
			If bResult = True Then
				' Process all elements of Type "TaskColumnMapping" 
				With typTaskColumnMappingHeader
					' Identity is read straight after the header insert and stored on the object,
					' so callers see the new ID and each child can be linked to it. If a later
					' child insert fails and the transaction is rolled back, .ID keeps this value.
					.ID = typConnection.dbcConnector.Identity
					Dim intIndex As Integer
           For intIndex = 0 To .TaskColumnMapping.Count - 1
           .TaskColumnMapping(intIndex).HeaderID = typTaskColumnMappingHeader.ID
           sSQL = clsTaskColumnMapping.GetSQL_Insert_TaskColumnMapping(.TaskColumnMapping(intIndex), typConnection)
           bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
           If bResult = False Then Exit For
				  Next
				End With
			End If

			' If we're good so far...
			If bResult = True Then
				bResult = typConnection.dbcConnector.CommitTransaction
			End If

			If bResult = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				' Clears the connector's stored error once it has been reported.
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch exExcept As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
		End Try

		Return bResult
	End Function
#End Region

#Region "GetSQL_Insert_TaskColumnMappingHeader"
	''' <summary>
	''' ID is left out so the database assigns it. Both date columns use the server's getdate(), and
	''' both user columns use chlHandler.UserID, so the object's own values for those four fields
	''' are ignored. With ScheduledTaskID 12 and PrincipalID 5, the list starts "( 12, 5, " followed
	''' by the Str2SQL form of FileFormat.
	''' </summary>
	Public Overloads Shared Function GetSQL_Insert_TaskColumnMappingHeader( _
	  ByVal typTaskColumnMappingHeader As cls_TaskColumnMappingHeader, _
	  ByVal typConnection As IConnectionVars) As String

		Dim sSQL As String = ""

		Try
			With typTaskColumnMappingHeader
				sSQL = " INSERT INTO [TaskColumnMappingHeader] "
				sSQL &= " ( "
				sSQL &= "  [ScheduledTaskID] "
				sSQL &= ", [PrincipalID] "
				sSQL &= ", [FileFormat] "
				sSQL &= ", [CreatedDate] "
				sSQL &= ", [CreatedByID] "
				sSQL &= ", [LastUpdated] "
				sSQL &= ", [LastUpdatedByID] "
				sSQL &= ", [Active] "


				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				sSQL &= "  " & .ScheduledTaskID
				sSQL &= ", " & .PrincipalID
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FileFormat)
				sSQL &= ", " & "getdate() "
				sSQL &= ", " & CStr(typConnection.chlHandler.UserID)
				sSQL &= ", " & "getdate() "
				sSQL &= ", " & CStr(typConnection.chlHandler.UserID)
				sSQL &= ", " & CType(.Active, Integer).ToString
				sSQL &= " ) "
			End With
		Catch exExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
			' An empty string is returned instead of partial SQL when building fails.
			sSQL = ""
		End Try

		Return sSQL
	End Function

#End Region

#Region "GetSQL_Update_TaskColumnMappingHeader"
	''' <summary>
	''' Leaves CreatedDate and CreatedByID untouched and stamps LastUpdated with getdate() and
	''' LastUpdatedByID with the current user; the row is chosen by the object's ID.
	''' </summary>
	Public Overloads Shared Function GetSQL_Update_TaskColumnMappingHeader( _
	  ByVal typTaskColumnMappingHeader As cls_TaskColumnMappingHeader, _
	  ByVal typConnection As IConnectionVars) As String

		Dim sSQL As String = ""

		Try
			With typTaskColumnMappingHeader
				sSQL = " UPDATE [TaskColumnMappingHeader] "
				sSQL &= " SET "
				sSQL &= "  [ScheduledTaskID] = " & .ScheduledTaskID
				sSQL &= ", [PrincipalID] = " & .PrincipalID
				sSQL &= ", [FileFormat] = " & typConnection.dbcConnector.Str2SQL(.FileFormat)
				sSQL &= ", [LastUpdated] = " & "getdate() "
				sSQL &= ", [LastUpdatedByID] = " & CStr(typConnection.chlHandler.UserID)
				sSQL &= ", [Active] = " & CType(.Active, Integer).ToString

				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= .ID


			End With
		Catch exExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
			sSQL = ""
		End Try

		Return sSQL
	End Function

#End Region

#Region "GetSQL_Delete"

	''' <summary>
	''' Removes only the header row; mapping rows keyed by its ID are deleted separately through
	''' clsTaskColumnMapping.GetSQL_Delete_TaskColumnMapping, as the update path does.
	''' </summary>
	Public Overloads Shared Function GetSQL_Delete_TaskColumnMappingHeader(ByVal typTaskColumnMappingHeader As cls_TaskColumnMappingHeader, ByVal typConnection As IConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " DELETE [TaskColumnMappingHeader] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typTaskColumnMappingHeader.ID
		Catch exExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
			sSQL = ""
		End Try
		Return sSQL
	End Function

#End Region

#Region "GetSQL_TaskColumnMappingHeader"
	''' <summary>
	''' sCondition is appended verbatim after the FROM clause, so it must start with its own
	''' keyword, as in " WHERE [ID] = 7"; the default empty string selects every row.
	''' </summary>
	Public Overloads Shared Function GetSQL_TaskColumnMappingHeader( _
	  ByVal typConnection As IConnectionVars, _
	  Optional ByVal sCondition As String = "") As String

		Dim sSQL As String = ""

		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [ScheduledTaskID] "
			sSQL &= ", [PrincipalID] "
			sSQL &= ", [FileFormat] "
			sSQL &= ", [CreatedDate] "
			sSQL &= ", [CreatedByID] "
			sSQL &= ", [LastUpdated] "
			sSQL &= ", [LastUpdatedByID] "
			sSQL &= ", [Active] "

			sSQL &= " FROM [TaskColumnMappingHeader] "
			sSQL &= sCondition


		Catch exExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
			sSQL = ""
		End Try

		Return sSQL
	End Function

#End Region

#Region "GetTaskColumnMappingHeader"
	Public Overloads Shared Function GetTaskColumnMappingHeader( _
	  ByVal lTaskColumnMappingHeaderID As Long, _
	  ByVal typConnection As IConnectionVars) As cls_TaskColumnMappingHeader
		Dim typTaskColumnMappingHeader As New cls_TaskColumnMappingHeader
		Try
			' Builds the condition " WHERE [ID] = n" and delegates to the search-clause overload,
			' so both lookups share one query and populate path.
			typTaskColumnMappingHeader = clsTaskColumnMappingHeader.GetTaskColumnMappingHeader(" WHERE [ID] = " & lTaskColumnMappingHeaderID, typConnection)
		Catch exExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
		End Try
		Return typTaskColumnMappingHeader
	End Function

	Public Overloads Shared Function GetTaskColumnMappingHeader( _
	  ByVal sSearchClause As String, _
	  ByVal typConnection As IConnectionVars) As cls_TaskColumnMappingHeader

		Dim typTaskColumnMappingHeader As New cls_TaskColumnMappingHeader

		Try
			Dim sSQL As String = ""
			sSQL = clsTaskColumnMappingHeader.GetSQL_TaskColumnMappingHeader(typConnection, sSearchClause)
			' Only row 0 is used: extra matches are ignored, and no match gives a default object.
			typTaskColumnMappingHeader = clsTaskColumnMappingHeader.Populate_TaskColumnMappingHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
		Catch exExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
		End Try

		Return typTaskColumnMappingHeader
	End Function

#End Region

#Region "IsExist_TaskColumnMapping"
	''' <summary>
	''' Returns True when a different header already has the same ScheduledTaskID, PrincipalID and
	''' FileFormat. When editing header 7, pass lExceptID = 7 so the row does not match itself; for
	''' a new header the default 0 excludes nothing that has a real ID.
	''' </summary>
	Public Shared Function IsExist_TaskColumnMapping( _
	  ByVal lScheduledTaskID As Long, _
	  ByVal lPrincipalID As Long, _
	  ByVal sFileFormat As String, _
	  ByVal typConnection As IConnectionVars, _
	  Optional ByVal lExceptID As Long = 0) _
	  As Boolean

		' Nothing converts to False for a Boolean; this value is only returned when the Catch
		' block ran.
		Const bDEFAULT_RESULT As Boolean = Nothing

		Dim bResult As Boolean = bDEFAULT_RESULT

		Try
			Dim sSQL As String = ""
			Dim sCondition As String = ""
			sCondition &= " WHERE [ScheduledTaskID] = " & lScheduledTaskID
			sCondition &= " AND   [PrincipalID] = " & lPrincipalID
			sCondition &= " AND   [FileFormat] = " & typConnection.dbcConnector.Str2SQL(sFileFormat)
			sCondition &= " AND   [ID] <> " & lExceptID

			sSQL = clsTaskColumnMappingHeader.GetSQL_TaskColumnMappingHeader(typConnection, sCondition)

			Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			' A non-empty result means a duplicate exists. A query error is reported and answered
			' with False.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False
				Case TrueFalseErrorType.False
					Return True
				Case TrueFalseErrorType.True
					Return False
			End Select

		Catch exExcept As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exExcept, MsgBoxStyle.Critical)
		End Try

		Return bResult
	End Function
#End Region

#End Region

End Class
