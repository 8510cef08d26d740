' Loads, saves and queries consignment cost upload records by building SQL text and running it
' through the connection wrapper passed into every method. Reads go from
' GetSQL_TMS_ConsignmentCostUpload through the connector's GetDataSet into
' Populate_TMS_ConsignmentCostUploadList, which maps rows to objects.
' SaveTMS_ConsignmentCostUploads runs inside one transaction. Each upload is inserted, or
' rewritten with a negated charge when reversed, and the same charge is then added to the matching
' consignment cost and consignment total. Errors go to the wrapper's handler instead of
' propagating, so callers see empty objects, empty lists or False.
Imports DBConnector
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

''' <summary>
''' Holds no state; every member is Shared and takes the connection wrapper as a parameter.
''' </summary>
Public Class clsConsignmentCostUpload


	''' <summary>
	''' Maps the first table of the dataset to upload objects in row order; an empty dataset or a
	''' reported error yields an empty list.
	''' </summary>
	Public Shared Function Populate_TMS_ConsignmentCostUploadList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_ConsignmentCostUpload)
		Dim lstConsignmentCostUploads As New List(Of cls_TMS_ConsignmentCostUpload)
		Dim tfeDatasetEmpty As TrueFalseErrorType
		Try
			
			' The connector's three-way result picks the path: Error is reported, False adds
			' nothing, and True walks the rows.
			tfeDatasetEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			
			Select Case tfeDatasetEmpty
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
					
				Case TrueFalseErrorType.False
				Case TrueFalseErrorType.True
					For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
						Dim typCurrrentConsignmentCostUpload As New cls_TMS_ConsignmentCostUpload
						
						If Not IsDBNull(dtrRow("ID")) Then _
								typCurrrentConsignmentCostUpload.ID = CLng(dtrRow("ID"))
						typCurrrentConsignmentCostUpload.SubcontractorCode = dtrRow("SubcontractorCode").ToString
						typCurrrentConsignmentCostUpload.InvoiceNo = dtrRow("InvoiceNo").ToString
						' Charges is converted without a null check, so a DBNull there throws; the
						' catch reports it and the list built so far is returned.
						typCurrrentConsignmentCostUpload.Charges = CDbl(dtrRow("Charges"))
						If Not IsDBNull(dtrRow("UploadDateTime")) Then _
								typCurrrentConsignmentCostUpload.UploadDateTime = CDate(dtrRow("UploadDateTime"))
						typCurrrentConsignmentCostUpload.ConsignmentNo = dtrRow("ConsignmentNo").ToString
						If Not IsDBNull(dtrRow("Reversed")) Then _
											   typCurrrentConsignmentCostUpload.Reversed = CInt(dtrRow("Reversed"))

						' SubcontractorID and ConsignmentID are read only when the query returned
						' those columns. The select built by GetSQL_TMS_ConsignmentCostUpload
						' lists neither, so objects loaded through it keep their default values
						' for both.
						If dtsDataset.Tables(0).Columns.Contains("SubcontractorID") Then
							If Not IsDBNull(dtrRow("SubcontractorID")) Then _
												   typCurrrentConsignmentCostUpload._SubcontractorID = CLng(dtrRow("SubcontractorID"))
						End If
						If dtsDataset.Tables(0).Columns.Contains("ConsignmentID") Then
							If Not IsDBNull(dtrRow("ConsignmentID")) Then _
												   typCurrrentConsignmentCostUpload._ConsignmentID = CLng(dtrRow("ConsignmentID"))
						End If

						lstConsignmentCostUploads.Add(typCurrrentConsignmentCostUpload)
					Next
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return lstConsignmentCostUploads
	End Function

	''' <summary>
	''' Returns True only when every statement runs and the transaction commits; any failure rolls
	''' back the whole batch.
	''' </summary>
	Public Shared Function SaveTMS_ConsignmentCostUploads(ByVal lstConsignmentCostUploads As List(Of cls_TMS_ConsignmentCostUpload), ByVal typConnection As IConnectionVars) As Boolean
		Dim bSuccess As Boolean
		Dim strSQL As String
		Dim lstNegated As New List(Of cls_TMS_ConsignmentCostUpload)
		Try
			' Without an open transaction nothing is attempted and the list is left unchanged.
			bSuccess = typConnection.dbcConnector.BeginTransaction
			If Not bSuccess Then
				typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Return False
			End If
			For Each ConsignmentCostUpload As cls_TMS_ConsignmentCostUpload In lstConsignmentCostUploads
				' A saved upload (ID above zero) flagged Reversed is rewritten with its charge
				' negated, which takes its amount back out of the consignment totals. For example,
				' a charge of 120.5 becomes -120.5 and both totals below drop by 120.5. Every
				' other upload is inserted as a new row.
				If ConsignmentCostUpload.ID > 0 AndAlso ConsignmentCostUpload.Reversed = 1 Then
					ConsignmentCostUpload.Charges = ConsignmentCostUpload.Charges * -1
					' Negated items are remembered so the Finally block can restore their signs if
					' the batch does not commit.
					lstNegated.Add(ConsignmentCostUpload)
					ConsignmentCostUpload.Reversed = 1
					strSQL = GetSQL_Update_TMS_ConsignmentCostUpload(ConsignmentCostUpload, typConnection)
				Else
					' An upload flagged Reversed but never saved (ID zero or below) falls here and
					' is stored with Reversed 0.
					ConsignmentCostUpload.Reversed = 0
					strSQL = GetSQL_Insert_TMS_ConsignmentCostUpload(ConsignmentCostUpload, typConnection)
				End If

				bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
				' Stopping at the first failure leaves bSuccess False, which sends control to the
				' rollback below.
				If Not bSuccess Then Exit For

				' Both updates go in one batch keyed on the upload's _ConsignmentID, so that field
				' and _SubcontractorID must be filled before saving. They come from the optional
				' columns read in Populate_TMS_ConsignmentCostUploadList.
				strSQL = "UPDATE TMS_ConsignmentCost "
				' InvariantCulture keeps a dot as the decimal separator, so 120.5 is written as
				' 120.5 whatever the machine's regional settings.
				strSQL &= "SET ImportOnForwardCost = ImportOnForwardCost + " & ConsignmentCostUpload.Charges.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL &= ", Forwarding_OnforwarderID = " & ConsignmentCostUpload._SubcontractorID
				strSQL &= ", Forwarding_OnforwardingReference = " & typConnection.dbcConnector.Str2SQL(ConsignmentCostUpload.InvoiceNo)
				strSQL &= " FROM TMS_ConsignmentCost "
				strSQL &= " WHERE TMS_ConsignmentCost.ConsignmentID = " & ConsignmentCostUpload._ConsignmentID

				' The consignment's TotalCost moves by the same signed charge as
				' ImportOnForwardCost, and LastUpdated is stamped with the server time.
				strSQL &= " UPDATE TMS_Consignment"
				strSQL &= " SET LastUpdated = GetDate()"
				strSQL &= ", TotalCost = TotalCost + " & ConsignmentCostUpload.Charges.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL &= " WHERE ID = " & ConsignmentCostUpload._ConsignmentID

				bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

				If Not bSuccess Then Exit For

			Next
			' Commit happens only after every upload succeeded; a failed commit is treated like a
			' failed statement.
			If bSuccess Then
				bSuccess = typConnection.dbcConnector.CommitTransaction
			End If
			If Not bSuccess Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
			Return bSuccess
		Catch ex As Exception
			bSuccess = False
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		Finally
			' A rolled-back batch gives the reversed items their charges back, so a retry negates them once.
			If Not bSuccess Then
				For Each typNegated As cls_TMS_ConsignmentCostUpload In lstNegated
					typNegated.Charges = typNegated.Charges * -1
				Next
			End If
		End Try
	End Function

	''' <summary>
	''' Builds an INSERT with strings quoted by Str2SQL; the upload time comes from the server
	''' clock, not from the object's UploadDateTime.
	''' </summary>
	Public Shared Function GetSQL_Insert_TMS_ConsignmentCostUpload(ByVal typTMS_ConsignmentCostUpload As cls_TMS_ConsignmentCostUpload, ByVal typConnection As IConnectionVars) As String
		Dim strSQL As String = ""
		Try
			With typTMS_ConsignmentCostUpload
				strSQL = " INSERT INTO [TMS_ConsignmentCostUpload] "
				strSQL &= " ( "
				strSQL &= "  [SubcontractorCode] "
				strSQL &= ", [InvoiceNo] "
				strSQL &= ", [Charges] "
				strSQL &= ", [UploadDateTime] "
				strSQL &= ", [ConsignmentNo] "
				strSQL &= ", [Reversed] "
				strSQL &= " ) "
				strSQL &= " VALUES "
				strSQL &= " ( "
				strSQL &= "  " & typConnection.dbcConnector.Str2SQL(.SubcontractorCode)
				strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
				strSQL &= ", " & .Charges.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL &= ", GetDate() "
				strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ConsignmentNo)
				strSQL &= ", " & .Reversed
				strSQL &= " ) "
			End With
		Catch ex As Exception
			' On failure the returned text calls LogCriticalError with the method name, so the
			' caller still executes a statement rather than an empty string.
			strSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return strSQL
	End Function

	''' <summary>
	''' Rewrites every column of the row matched by ID and resets UploadDateTime to the server time.
	''' </summary>
	Public Shared Function GetSQL_Update_TMS_ConsignmentCostUpload(ByVal typTMS_ConsignmentCostUpload As cls_TMS_ConsignmentCostUpload, ByVal typConnection As IConnectionVars) As String
		Dim strSQL As String = ""
		Try
			With typTMS_ConsignmentCostUpload
				strSQL = " UPDATE [TMS_ConsignmentCostUpload] "
				strSQL &= " SET "
				strSQL &= " [SubcontractorCode] = " & typConnection.dbcConnector.Str2SQL(.SubcontractorCode)
				strSQL &= ", [InvoiceNo] = " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
				strSQL &= ", [Charges] = " & .Charges.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL &= ", [UploadDateTime] = GetDate() "
				strSQL &= ", [ConsignmentNo] = " & typConnection.dbcConnector.Str2SQL(.ConsignmentNo)
				strSQL &= ", [Reversed] = " & .Reversed
				strSQL &= " WHERE "
				strSQL &= " [ID] "
				strSQL &= " = "
				strSQL &= .ID
			End With
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return strSQL
	End Function

	''' <summary>
	''' Deletes by ID only; the object's other fields are ignored.
	''' </summary>
	Public Shared Function GetSQL_Delete_TMS_ConsignmentCostUpload(ByVal typTMS_ConsignmentCostUpload As cls_TMS_ConsignmentCostUpload, ByVal typConnection As IConnectionVars) As String
		Dim strSQL As String
		Try
			strSQL = " DELETE [TMS_ConsignmentCostUpload] "
			strSQL &= " WHERE "
			strSQL &= " [ID] = " & typTMS_ConsignmentCostUpload.ID
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return strSQL
	End Function

	''' <summary>
	''' sCondition is appended verbatim after the FROM clause, so it must bring its own keyword,
	''' such as WHERE, and a leading space.
	''' </summary>
	Public Shared Function GetSQL_TMS_ConsignmentCostUpload(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String
		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [SubcontractorCode] "
			sSQL &= ", [InvoiceNo] "
			sSQL &= ", [Charges] "
			sSQL &= ", [UploadDateTime] "
			sSQL &= ", [ConsignmentNo] "
			sSQL &= ", [Reversed] "
			sSQL &= " FROM [TMS_ConsignmentCostUpload] "
			sSQL &= sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Delegates to the clause overload with a WHERE on ID; no match gives a new, empty object.
	''' </summary>
	Public Shared Function GetTMS_ConsignmentCostUpload(ByVal lTMS_ConsignmentCostUploadID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentCostUpload
		Dim typTMS_ConsignmentCostUpload As New cls_TMS_ConsignmentCostUpload
		Try
			typTMS_ConsignmentCostUpload = GetTMS_ConsignmentCostUpload(" WHERE [ID] = " & lTMS_ConsignmentCostUploadID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typTMS_ConsignmentCostUpload
	End Function

	''' <summary>
	''' Returns the first row of the query, or a new empty object when nothing matches. After an
	''' exception the function reaches its end without a Return, so the caller receives Nothing.
	''' </summary>
	Public Shared Function GetTMS_ConsignmentCostUpload(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentCostUpload
		Try
			Dim typConsignmentCostUploads As List(Of cls_TMS_ConsignmentCostUpload)
			Dim strSQL As String = GetSQL_TMS_ConsignmentCostUpload(typConnection, sSearchClause)
			typConsignmentCostUploads = Populate_TMS_ConsignmentCostUploadList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
			If typConsignmentCostUploads.Count > 0 Then
				Return typConsignmentCostUploads.Item(0)
			Else
				Return New cls_TMS_ConsignmentCostUpload
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' An error leaves the list empty, so callers cannot tell a failed query from one with no rows.
	''' </summary>
	Public Shared Function GetTMS_ConsignmentCostUploadList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_ConsignmentCostUpload)
		Dim lstConsignmentCostUploads As New List(Of cls_TMS_ConsignmentCostUpload)
		Try
			Dim strSQL As String = GetSQL_TMS_ConsignmentCostUpload(typConnection, sSearchClause)
			lstConsignmentCostUploads = Populate_TMS_ConsignmentCostUploadList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return lstConsignmentCostUploads
	End Function

	''' <summary>
	''' Checks whether another row has the given SubcontractorCode, skipping the row whose ID equals
	''' lExceptID; with the default 0, only a row with ID 0 is skipped.
	''' </summary>
	Public Shared Function IsExist_TMS_ConsignmentCostUpload(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
		Dim bIsExist As Boolean = False
		Try
			Dim strSQL As String = GetSQL_TMS_ConsignmentCostUpload(typConnection, " WHERE [SubcontractorCode] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
			Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			' True from DatasetIsEmpty is handled as rows found, the same reading
			' Populate_TMS_ConsignmentCostUploadList uses. An error is reported and counts as not
			' existing.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
					Return False
				Case TrueFalseErrorType.True
					Return True
				Case TrueFalseErrorType.False
					Return False
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bIsExist
	End Function

End Class
