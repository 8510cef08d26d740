' Converts rows of the TMS_ManualTripPlanLine table into cls_TMS_ManualTripPlanLine entities and
' back, by building SQL text and running it through the connection's dbcConnector. Reads go
' through the SELECT builder, then GetDataSet, then Populate_TMS_ManualTripPlanLineList. Writes go
' through SaveTMS_ManualTripPlanLine, which looks up the ID and then runs Insert or Update; each
' runs one built statement inside a transaction that is committed only when execution succeeds.
' Errors are handed to chlHandler.Err_Handler rather than rethrown, so callers get False, an empty
' list or a blank entity. When a SQL builder fails, it returns an EXEC LogCriticalError statement
' in place of the statement it was meant to build.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Public Class clsManualTripPlanLine
#Region "Entity Population"

	''' <summary>
	''' Performs Static operation(s) for clsManualTripPlanLine.vb.
	''' </summary>
	Public Shared Function Populate_TMS_ManualTripPlanLineList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_TMS_ManualTripPlanLine)
		' The list is created before the Try, so an empty dataset, a connector error or an
		' exception all still return a list. After an exception partway through, the rows loaded
		' before the failure stay in it.
		Dim typList_TMS_ManualTripPlanLine As New List(Of cls_TMS_ManualTripPlanLine)
		Dim enuResult As LANTAVIA.Enums.TrueFalseErrorType

		Try
			' DatasetIsEmpty is three-valued. FALSE means there are rows to load, True means there
			' are none and an empty list is returned without reporting anything, and ErrorDetected
			' reports the connector's stored exception.
			enuResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			If enuResult <> TrueFalseErrorType.ErrorDetected Then
				If enuResult = TrueFalseErrorType.FALSE Then
					' Only the first table of the dataset is read; any further tables are ignored.
					For Each datRow As DataRow In dtsDataset.Tables(0).Rows
						'  Load the clsTMS_ManualTripPlanLine entity object with values from the table 
						Dim typTMS_ManualTripPlanLine As New cls_TMS_ManualTripPlanLine
						' CLng and CDec throw on a DBNull value, so a null in any of these columns
						' ends the loop in the Catch below. Only the three time columns are
						' guarded against null.
						typTMS_ManualTripPlanLine.ID = CLng(datRow("ID"))
						typTMS_ManualTripPlanLine.ManualTripPlanID = CLng(datRow("ManualTripPlanID"))
						' ToString on DBNull yields an empty string, so null text columns arrive
						' as "" rather than Nothing.
						typTMS_ManualTripPlanLine.LocationStart = datRow("LocationStart").ToString
						typTMS_ManualTripPlanLine.LocationEnd = datRow("LocationEnd").ToString
						typTMS_ManualTripPlanLine.ActivityID = CLng(datRow("ActivityID"))
						typTMS_ManualTripPlanLine.Km = CDec(datRow("Km"))
						typTMS_ManualTripPlanLine.TravelTime = CDec(datRow("TravelTime"))
						typTMS_ManualTripPlanLine.ActivityTime = CDec(datRow("ActivityTime"))
						' A null time leaves the property at whatever value the new entity already
						' holds.
						If IsDBNull(datRow("StartTime")) = False Then
							typTMS_ManualTripPlanLine.StartTime = CDate(datRow("StartTime"))
						End If
						If IsDBNull(datRow("ArriveTime")) = False Then
							typTMS_ManualTripPlanLine.ArriveTime = CDate(datRow("ArriveTime"))
						End If
						If IsDBNull(datRow("EndTime")) = False Then
							typTMS_ManualTripPlanLine.EndTime = CDate(datRow("EndTime"))
						End If
						typTMS_ManualTripPlanLine.ConsignmentID = CLng(datRow("ConsignmentID"))
						typTMS_ManualTripPlanLine.Notes = datRow("Notes").ToString
						typTMS_ManualTripPlanLine.Position = CLng(datRow("Position"))
						typList_TMS_ManualTripPlanLine.Add(typTMS_ManualTripPlanLine)
						datRow = Nothing
					Next
				End If
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End If

		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try

		Return typList_TMS_ManualTripPlanLine
	End Function
#End Region
#Region "Entity Commands"
	''' <summary>
	''' Performs Static operation(s) for clsManualTripPlanLine.vb.
	''' </summary>
	Public Shared Function UpdateTMS_ManualTripPlanLine(ByVal typTMS_ManualTripPlanLine As cls_TMS_ManualTripPlanLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Dim bResult As Boolean = False
		Dim sSQL As String

		Try
			' The transaction is opened before the SQL is built. If the builder fails, its
			' LogCriticalError fallback text is what runs inside this transaction.
			Call typConnection.dbcConnector.BeginTransaction()

			'  Build the Update SQL
			sSQL = GetSQL_Update_TMS_ManualTripPlanLine(typTMS_ManualTripPlanLine, typConnection)
			bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

			If bResult = True Then
				' The commit result overwrites bResult, so a failed commit also falls into the
				' rollback-and-report branch below.
				bResult = typConnection.dbcConnector.CommitTransaction()
			End If

			' This branch covers both a failed ExecTransaction and a failed commit. In each case
			' the caller gets False after a rollback.
			If bResult = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End If

		Catch ex As System.Exception
			' An exception also rolls back, so a half-run statement never stays pending on the
			' connector.
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try

		Return bResult
	End Function

	''' <summary>
	''' Performs Static operation(s) for clsManualTripPlanLine.vb.
	''' </summary>
	Public Shared Function InsertTMS_ManualTripPlanLine(ByVal typTMS_ManualTripPlanLine As cls_TMS_ManualTripPlanLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Dim bResult As Boolean = False
		Dim sSQL As String

		Try
			typConnection.dbcConnector.BeginTransaction()

			' The INSERT text refers to @TripPlanID instead of the entity value, so it must be
			' prefixed by this declaration. For example, ManualTripPlanID 42 gives "DECLARE
			' @TripPlanID AS BIGINT", then "SELECT @TripPlanID = 42", then the INSERT, all sent as
			' one batch.
			sSQL = "DECLARE @TripPlanID AS BIGINT" & vbNewLine
			sSQL = sSQL & String.Format("SELECT @TripPlanID = {0}", typTMS_ManualTripPlanLine.ManualTripPlanID) & vbNewLine

			'  Build the Insert SQL 
			sSQL = sSQL & GetSQL_Insert_TMS_ManualTripPlanLine(typTMS_ManualTripPlanLine, typConnection)

			bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

			If bResult = True Then
				bResult = typConnection.dbcConnector.CommitTransaction()
			End If

			If bResult = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
				' The stored connector error is cleared after it has been reported, so it is not
				' reported again by a later caller.
				typConnection.dbcConnector.ClearErrorException()
			End If

		Catch ex As System.Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try

		Return bResult
	End Function


	''' <summary>
	''' Checks the primarykey(s) and automatically determines to perform an Insert Or Update.
	''' </summary>
	Public Shared Function SaveTMS_ManualTripPlanLine(ByVal typTMS_ManualTripPlanLine As cls_TMS_ManualTripPlanLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Dim bResult As Boolean = False

		Try
			' The entity's ID is looked up first. A miss returns a freshly constructed entity, and
			' an ID of 0 there selects Insert. A match selects Update, which is keyed on the
			' caller's ID.
			If GetTMS_ManualTripPlanLine(typTMS_ManualTripPlanLine.ID, typConnection).ID = 0 Then
				bResult = InsertTMS_ManualTripPlanLine(typTMS_ManualTripPlanLine, typConnection)
			Else
				bResult = UpdateTMS_ManualTripPlanLine(typTMS_ManualTripPlanLine, typConnection)
			End If

		Catch ex As System.Exception
			' If the lookup throws, neither Insert nor Update runs and False is returned.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try

		Return bResult
	End Function
#End Region
#Region "SQL Builders"

	''' <summary>
	''' Performs Static operation(s) for clsManualTripPlanLine.vb.
	''' </summary>
	Public Shared Function GetSQL_Insert_TMS_ManualTripPlanLine(ByVal typTMS_ManualTripPlanLine As cls_TMS_ManualTripPlanLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typTMS_ManualTripPlanLine
				' ID is not in the column list, so the new row's ID is left to the database and
				' the entity's ID is never written.
				sSQL = " INSERT INTO [TMS_ManualTripPlanLine] "
				sSQL &= " ( "
				sSQL &= "  [ManualTripPlanID] "
				sSQL &= ", [LocationStart] "
				sSQL &= ", [LocationEnd] "
				sSQL &= ", [ActivityID] "
				sSQL &= ", [Km] "
				sSQL &= ", [TravelTime] "
				sSQL &= ", [ActivityTime] "
				sSQL &= ", [StartTime] "
				sSQL &= ", [ArriveTime] "
				sSQL &= ", [EndTime] "
				sSQL &= ", [ConsignmentID] "
				sSQL &= ", [Notes] "
				sSQL &= ", [Position] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				' @TripPlanID takes its value from the declaration that
				' InsertTMS_ManualTripPlanLine puts in front of this text. Run on its own, this
				' statement would fail for an undeclared variable.
				sSQL &= " @TripPlanID "
				' Text values pass through the connector's Str2SQL before being concatenated.
				' Numbers and Longs are appended directly.
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LocationStart)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LocationEnd)
				sSQL &= ", " & .ActivityID
				' InvariantCulture keeps the decimal separator as a point. Km 12.5 renders as
				' "12.5"; under a comma culture it would render "12,5", which the VALUES list
				' would read as two values.
				sSQL &= ", " & .Km.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQL &= ", " & .TravelTime.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQL &= ", " & .ActivityTime.ToString(System.Globalization.CultureInfo.InvariantCulture)
				' Dates go through Date2SQL, including properties that were left unset when the
				' row's time was null.
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.StartTime)
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ArriveTime)
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EndTime)
				sSQL &= ", " & .ConsignmentID
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
				sSQL &= ", " & .Position
				sSQL &= " ) "
			End With
		Catch ex As System.Exception
			' On failure the caller receives a logging call in place of the INSERT. This text
			' still executes, so ExecTransaction may report success even though no row was
			' inserted.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function


	''' <summary>
	''' Performs Static operation(s) for clsManualTripPlanLine.vb.
	''' </summary>
	Public Shared Function GetSQL_Update_TMS_ManualTripPlanLine(ByVal typTMS_ManualTripPlanLine As cls_TMS_ManualTripPlanLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typTMS_ManualTripPlanLine
				sSQL = " UPDATE [TMS_ManualTripPlanLine] "
				sSQL &= " SET "
				' Every column, including ManualTripPlanID, is overwritten from the entity. The
				' WHERE clause on ID means the ID itself never changes.
				sSQL &= " [ManualTripPlanID] = " & .ManualTripPlanID
				sSQL &= ", [LocationStart] = " & typConnection.dbcConnector.Str2SQL(.LocationStart)
				sSQL &= ", [LocationEnd] = " & typConnection.dbcConnector.Str2SQL(.LocationEnd)
				sSQL &= ", [ActivityID] = " & .ActivityID
				sSQL &= ", [Km] = " & .Km.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQL &= ", [TravelTime] = " & .TravelTime.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQL &= ", [ActivityTime] = " & .ActivityTime.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQL &= ", [StartTime] = " & typConnection.dbcConnector.Date2SQL(.StartTime)
				sSQL &= ", [ArriveTime] = " & typConnection.dbcConnector.Date2SQL(.ArriveTime)
				sSQL &= ", [EndTime] = " & typConnection.dbcConnector.Date2SQL(.EndTime)
				sSQL &= ", [ConsignmentID] = " & .ConsignmentID
				sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
				sSQL &= ", [Position] = " & .Position
				sSQL &= " WHERE "
				sSQL &= " [ID] = " & .ID
			End With
		Catch ex As System.Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function


	''' <summary>
	''' Performs Static operation(s) for clsManualTripPlanLine.vb.
	''' </summary>
	Public Shared Function GetSQL_Delete_TMS_ManualTripPlanLine(ByVal typTMS_ManualTripPlanLine As cls_TMS_ManualTripPlanLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String

		Try
			' Only builds the DELETE text; nothing in this class executes it.
			sSQL = " DELETE [TMS_ManualTripPlanLine] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typTMS_ManualTripPlanLine.ID
		Catch ex As System.Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function


	''' <summary>
	''' sCondition is appended verbatim after FROM, so it needs a leading space and its own keyword,
	''' such as " WHERE ..." or " ORDER BY ...". The default "" selects every row. The column names
	''' match the ones Populate reads.
	''' </summary>
	Public Shared Function GetSQL_TMS_ManualTripPlanLine(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String

		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [ManualTripPlanID] "
			sSQL &= ", [LocationStart] "
			sSQL &= ", [LocationEnd] "
			sSQL &= ", [ActivityID] "
			sSQL &= ", [Km] "
			sSQL &= ", [TravelTime] "
			sSQL &= ", [ActivityTime] "
			sSQL &= ", [StartTime] "
			sSQL &= ", [ArriveTime] "
			sSQL &= ", [EndTime] "
			sSQL &= ", [ConsignmentID] "
			sSQL &= ", [Notes] "
			sSQL &= ", [Position] "
			sSQL &= " FROM [TMS_ManualTripPlanLine] "
			sSQL &= sCondition
		Catch ex As System.Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try

		Return sSQL
	End Function
#End Region
#Region "Get Commands"

	''' <summary>
	''' Return an entity populated from the key 
	''' </summary>
	Public Shared Function GetTMS_ManualTripPlanLine(ByVal lTMS_ManualTripPlanLineID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_ManualTripPlanLine
		Dim typTMS_ManualTripPlanLine As New cls_TMS_ManualTripPlanLine

		Try
			' Delegates to the string overload with a WHERE on ID. That overload returns a blank
			' entity when no row has this ID.
			typTMS_ManualTripPlanLine = GetTMS_ManualTripPlanLine(" WHERE [ID] = " & lTMS_ManualTripPlanLineID, typConnection)

		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try

		Return typTMS_ManualTripPlanLine
	End Function


	''' <summary>
	''' Return an entity populated from the SearchClause 
	''' </summary>
	Public Shared Function GetTMS_ManualTripPlanLine(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_ManualTripPlanLine
		Dim typReturnList As List(Of cls_TMS_ManualTripPlanLine)
		Dim sSQL As String

		Try
			sSQL = GetSQL_TMS_ManualTripPlanLine(typConnection, sSearchClause)
			' A connector failure inside Populate is reported there and yields an empty list, so
			' this method then returns a blank entity.
			typReturnList = Populate_TMS_ManualTripPlanLineList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

			If typReturnList.Count > 0 Then
				' Only the first row is returned. There is no ORDER BY, so when several rows
				' match, the database decides which one comes first.
				Return typReturnList.Item(0)
			End If

			Return New cls_TMS_ManualTripPlanLine

		Catch ex As System.Exception
			' After an exception, control reaches End Function without a Return, so the function
			' returns Nothing for this reference type.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try

	End Function


	''' <summary>
	''' Return a list of entities. 
	''' </summary>
	Public Shared Function GetTMS_ManualTripPlanLineList(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_TMS_ManualTripPlanLine)
		Dim typList_TMS_ManualTripPlanLine As New List(Of cls_TMS_ManualTripPlanLine)
		Dim sSQL As String

		Try
			sSQL = GetSQL_TMS_ManualTripPlanLine(typConnection, sSearchClause)
			' The caller's search clause is used as is. An empty string returns every line in the
			' table.
			typList_TMS_ManualTripPlanLine = Populate_TMS_ManualTripPlanLineList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try

		Return typList_TMS_ManualTripPlanLine
	End Function


	''' <summary>
	''' Returns whether or not a record exists
	''' </summary>
	Public Shared Function IsExist_TMS_ManualTripPlanLine(ByVal sCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
		Dim bResult As Boolean = False
		Dim dtsData As DataSet
		Dim sSQL As String
		Try

			' Matches rows whose LocationStart equals sCode, excluding the row with ID lExceptID.
			' For example, sCode "A" with lExceptID 7 is True only if some row other than 7 has
			' LocationStart "A". Passing the edited row's ID stops that row from matching itself.
			sSQL = GetSQL_TMS_ManualTripPlanLine(typConnection, " WHERE [LocationStart] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
			dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

			' FALSE here means the dataset is not empty, so a matching row exists and the method
			' returns True.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
				Case TrueFalseErrorType.ErrorDetected
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
					Return False
				Case TrueFalseErrorType.FALSE
					Return True
				Case TrueFalseErrorType.True
					Return False
			End Select

		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try

		' This is reached only after an exception, so the result is False.
		Return bResult
	End Function
#End Region
End Class
