' Maps rows of the FMS_CreditorInvoiceContainer table to cls_FMS_CreditorInvoiceContainer objects
' and builds the SQL that reads, inserts, deletes and links them to manifests. Every method works
' through the IConnectionVars passed in: its dbcConnector runs the SQL and its chlHandler reports
' errors. Each method catches its own exceptions and returns what it has instead of throwing.
' Saving an invoice's containers replaces them: a delete by CreditorInvoiceID runs first, then one
' insert per container. Both readers share one SELECT builder, and the list reader feeds each
' returned row through the single-row populate method.
Imports System.Collections.Generic
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary

Public Class clsCreditorInvoiceContainer

	''' <summary>
	''' Fills a new object from row lRow of the first table. DatasetIsEmpty gives three outcomes:
	''' FalseError reports the connector's error, TrueAnswer fills the object, and any other value
	''' returns it unfilled. If lRow is past the last row, the exception is caught and reported, and
	''' the unfilled object is returned.
	''' </summary>
	Public Shared Function Populate_FMS_CreditorInvoiceContainer(ByVal dtsDataSet As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CreditorInvoiceContainer
		Dim typFMS_CreditorInvoiceContainer As New cls_FMS_CreditorInvoiceContainer
		Try
			Dim typTrueFalseErrorType As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
			If typTrueFalseErrorType <> TrueFalseErrorType.FalseError Then
				If typTrueFalseErrorType = TrueFalseErrorType.TrueAnswer Then
					With dtsDataSet.Tables(0).Rows(lRow)
						typFMS_CreditorInvoiceContainer.ID = .Item("ID")
						typFMS_CreditorInvoiceContainer.CreditorInvoiceID = .Item("CreditorInvoiceID")
						typFMS_CreditorInvoiceContainer.ManifestID = .Item("ManifestID")
						' Only ContainerNo goes through ToString, so a DBNull there becomes an
						' empty string; the three ids are assigned unconverted.
						typFMS_CreditorInvoiceContainer.ContainerNo = .Item("ContainerNo").ToString
					End With
				End If
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try
		Return typFMS_CreditorInvoiceContainer
	End Function

	''' <summary>
	''' Runs the insert with ExecSQL rather than ExecTransaction. On a False result it reports the
	''' connector's stored error exception.
	''' </summary>
	Public Shared Function InsertFMS_CreditorInvoiceContainer(ByVal typFMS_CreditorInvoiceContainer As cls_FMS_CreditorInvoiceContainer, ByVal typConnection As IConnectionVars) As Boolean
		Dim blnReply As Boolean = False
		Try
			Dim strSQL As String = ""
			strSQL = GetSQL_Insert_FMS_CreditorInvoiceContainer(typFMS_CreditorInvoiceContainer, typConnection)
			blnReply = typConnection.dbcConnector.ExecSQL(strSQL)
			If Not blnReply Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try
		Return blnReply
	End Function

	''' <summary>
	''' ID is not in the column list. The two ids are concatenated unquoted, while ContainerNo
	''' passes through Str2SQL. For example, invoice 12 and manifest 40 give "VALUES (  12, 40, "
	''' followed by the Str2SQL result of the container number.
	''' </summary>
	Public Shared Function GetSQL_Insert_FMS_CreditorInvoiceContainer(ByVal typFMS_CreditorInvoiceContainer As cls_FMS_CreditorInvoiceContainer, ByVal typConnection As IConnectionVars) As String
		Dim strSQL As String = ""
		Try
			With typFMS_CreditorInvoiceContainer
				strSQL = " INSERT INTO [FMS_CreditorInvoiceContainer] "
				strSQL += " ( "
				strSQL += "  [CreditorInvoiceID] "
				strSQL += ", [ManifestID] "
				strSQL += ", [ContainerNo] "
				strSQL += " ) "
				strSQL += " VALUES "
				strSQL += " ( "
				strSQL += "  " & .CreditorInvoiceID
				strSQL += ", " & .ManifestID
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.ContainerNo)
				strSQL += " ) "
			End With
		Catch ex As Exception
			' On failure the returned text is itself executable, so a caller that runs it calls
			' LogCriticalError with this method's name instead of the intended statement.
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try
		Return strSQL
	End Function

	''' <summary>
	''' Removes every container row of one invoice. For an id of 7 this yields " DELETE
	''' [FMS_CreditorInvoiceContainer]  WHERE  [CreditorInvoiceID] = 7".
	''' </summary>
	Public Shared Function GetSQL_Delete_FMS_CreditorInvoiceContainer(ByVal lCreditorInvoiceID As Long, ByVal typConnection As IConnectionVars) As String
		Dim strSQL As String = ""
		Try
			strSQL = " DELETE [FMS_CreditorInvoiceContainer] "
			strSQL += " WHERE "
			strSQL += " [CreditorInvoiceID] = " & lCreditorInvoiceID
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try
		Return strSQL
	End Function

	''' <summary>
	''' sCondition is appended verbatim after the last join, so it must be a complete clause such as
	''' "WHERE ...". The preceding fragment ends in a space, so no leading space is needed.
	''' </summary>
	Public Shared Function GetSQL_FMS_CreditorInvoiceContainer(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim strSQL As String = ""
		Try
			strSQL = " SELECT "
			strSQL += "  [FMS_CreditorInvoiceContainer].[ID] "
			strSQL += ", [FMS_CreditorInvoiceContainer].[CreditorInvoiceID] "
			strSQL += ", [FMS_CreditorInvoiceContainer].[ManifestID] "
			strSQL += ", [FMS_CreditorInvoiceContainer].[ContainerNo] "
			strSQL += ", [TMS_Manifest].[ManifestNumber] "
			strSQL += ", [TMS_Manifest].[DateEntered] AS [ManifestDate] "
			strSQL += ", [RouteHeader].[Code] AS [RouteCode] "
			strSQL += ", [FleetLink].[Code] AS [FleetCode] "
			strSQL += ", [TMS_Manifest].[CarrierInvoiceRef] AS [InvoiceRef] "
			strSQL += ", [TMS_Manifest].[CarrierCost] "
			strSQL += ", [TMS_Manifest].[FromDepotID] "
			strSQL += ", [TMS_Manifest].[ToDepotID] "
			strSQL += " FROM [FMS_CreditorInvoiceContainer] "
			' LEFT JOINs keep a container row even when its manifest, route or fleet row is
			' absent; those columns then come back null.
			strSQL += " LEFT JOIN [TMS_Manifest] ON [TMS_Manifest].[ID] = [FMS_CreditorInvoiceContainer].[ManifestID] "
			strSQL += " LEFT JOIN [RouteHeader] ON [RouteHeader].[ID] = [TMS_Manifest].[RouteCodeID] "
			strSQL += " LEFT JOIN [FleetLink] ON [FleetLink].[ID] = [TMS_Manifest].[FleetID] "
			strSQL += sCondition
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try
		Return strSQL
	End Function

	''' <summary>
	''' Replaces the stored containers of typCreditorInvoice with its InvoiceContainers list. A
	''' failed delete returns False without calling Err_Handler. With an empty list only the delete
	''' runs, and its result is returned.
	''' </summary>
	Public Shared Function SaveCreditorInvoiceContainers(typCreditorInvoice As cls_FMS_CreditorInvoice, typConnection As IConnectionVars) As Boolean
		Dim blnReply As Boolean
		Try
			Dim strSQL As String = ""
			strSQL = GetSQL_Delete_FMS_CreditorInvoiceContainer(typCreditorInvoice.ID, typConnection)
			blnReply = typConnection.dbcConnector.ExecTransaction(strSQL)
			If blnReply = False Then
				Return False
			End If
			For n = 0 To typCreditorInvoice.InvoiceContainers.Count - 1
				' Each container is stamped with the invoice's ID before its insert is built, so
				' the rows always follow the parent's current ID.
				typCreditorInvoice.InvoiceContainers(n).CreditorInvoiceID = typCreditorInvoice.ID
				strSQL = GetSQL_Insert_FMS_CreditorInvoiceContainer(typCreditorInvoice.InvoiceContainers(n), typConnection)
				blnReply = typConnection.dbcConnector.ExecTransaction(strSQL)
				If blnReply = False Then
					' The first failed insert stops the loop and its False is returned. Whether
					' the delete and the earlier inserts are undone depends on ExecTransaction.
					Exit For
				End If
			Next
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
			Return False
		End Try
		Return blnReply
	End Function

	''' <summary>
	''' Returns the containers of one invoice as a DataView, with the joined manifest, route and
	''' fleet columns.
	''' </summary>
	Public Shared Function GetCreditorInvoiceContainers(ByVal lCreditorInvoiceID As Long, ByVal typConnection As IConnectionVars) As DataView
		Dim dtvReply As New DataView
		Try
			Dim strSQL As String = ""
			strSQL = GetSQL_FMS_CreditorInvoiceContainer(typConnection, "WHERE FMS_CreditorInvoiceContainer.CreditorInvoiceID = " & lCreditorInvoiceID)
			dtvReply = typConnection.dbcConnector.GetDataView(strSQL)
			' A view without a table is treated as a failed query and the connector's error is
			' reported. Otherwise SetDefault is applied to the whole DataSet with an empty-string
			' argument.
			If dtvReply.Table Is Nothing Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			Else
				gcmlFunction.SetDefault(dtvReply.Table.DataSet, "")
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try
		Return dtvReply
	End Function

	''' <summary>
	''' Builds entity objects rather than a view, so the joined manifest columns are read but not
	''' kept.
	''' </summary>
	Public Shared Function GetCreditorInvoiceContainers_GenericList(ByVal lCreditorInvoiceID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_FMS_CreditorInvoiceContainer)
		Dim lstReply As New List(Of cls_FMS_CreditorInvoiceContainer)
		Try
			Dim strSQL As String = ""
			Dim dtsDataSet As DataSet
			Dim lstEntity As New List(Of cls_FMS_CreditorInvoiceContainer)
			strSQL = GetSQL_FMS_CreditorInvoiceContainer(typConnection, "WHERE FMS_CreditorInvoiceContainer.CreditorInvoiceID = " & lCreditorInvoiceID)
			dtsDataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			Dim typTrueFalseErrorType As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
			If typTrueFalseErrorType <> TrueFalseErrorType.FalseError Then
				If typTrueFalseErrorType = TrueFalseErrorType.TrueAnswer Then
					For i = 0 To dtsDataSet.Tables(0).Rows.Count - 1
						' Populate checks DatasetIsEmpty again for each row and reads row i of the
						' same DataSet.
						lstEntity.Add(Populate_FMS_CreditorInvoiceContainer(dtsDataSet, typConnection, i))
					Next
				End If
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
			End If
			' The list is handed over only after the loop finishes, so an exception part-way
			' through returns an empty list rather than a partial one.
			lstReply = lstEntity
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try
		Return lstReply
	End Function

	''' <summary>
	''' Copies the invoice's InvoiceNo and ID onto every manifest linked to that invoice's container
	''' rows. It only finds manifests whose links are already stored, so it is useful after the
	''' containers have been saved.
	''' </summary>
	Public Shared Function GetSQL_UpdateManifests(lCreditorInvoiceID As Long, typConnection As IConnectionVars) As String
		Dim strSQL As String = ""
		Try
			strSQL = " UPDATE TMS_Manifest "
			strSQL += "   SET CarrierInvoiceRef = FMS_CreditorInvoice.InvoiceNo "
			strSQL += "      , CarrierInvoiceID = FMS_CreditorInvoice.ID "
			strSQL += " FROM FMS_CreditorInvoiceContainer "
			strSQL += " INNER JOIN FMS_CreditorInvoice ON FMS_CreditorInvoice.ID = FMS_CreditorInvoiceContainer.CreditorInvoiceID "
			strSQL += " INNER JOIN TMS_Manifest ON TMS_Manifest.ID = FMS_CreditorInvoiceContainer.ManifestID "
			strSQL += " WHERE FMS_CreditorInvoiceContainer.CreditorInvoiceID = " & lCreditorInvoiceID
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
		End Try
		Return strSQL
	End Function

End Class
