''' <summary>
''' Maps rows of the SubcontractorPaymentDetail table to and from cls_SubcontractorPaymentDetail
''' entities by building SQL text and running it through the connector on the supplied
''' IConnectionVars. The GetSQL_ builders only produce statements without executing them, so callers
''' can combine them with other work. UpdateSubcontractorPaymentDetail wraps its update in its own
''' transaction, while InsertSubcontractorPaymentDetail runs its statement directly. Reads go from
''' GetSubcontractorPaymentDetail through GetSQL_SubcontractorPaymentDetail and GetDataSet into
''' Populate_SubcontractorPaymentDetail. Failures are passed to chlHandler.Err_Handler rather than
''' thrown, so callers get a False result, a default entity or a LogCriticalError statement instead
''' of an exception.
''' </summary>
Public Class clsSubcontractorPaymentDetail

	''' <summary>
	''' Fills a new entity from row lRow of the first table. When the dataset is reported empty, the
	''' default entity comes back unchanged, and when the emptiness check itself errors, the
	''' connector's exception is logged.
	''' </summary>
	Public Shared Function Populate_SubcontractorPaymentDetail(ByVal dtsDataset As DataSet, _
														   ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
														   Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_SubcontractorPaymentDetail

		Dim typSubcontractorPaymentDetail As New LANTAVIA.Entities.cls_SubcontractorPaymentDetail
		Try

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

				Case LANTAVIA.Enums.TrueFalseErrorType.False

					' Only WorkingDate is checked for DBNull. A null in any other column makes its
					' conversion throw, and the Catch logs it while the fields assigned before it
					' stay set.
					With dtsDataset.Tables(0).Rows(lRow)
						typSubcontractorPaymentDetail.ID = CLng(.Item("ID"))
						typSubcontractorPaymentDetail.SubcontractorPaymentHeaderID = CLng(.Item("SubcontractorPaymentHeaderID"))
						If IsDBNull(.Item("WorkingDate")) = False Then
							typSubcontractorPaymentDetail.WorkingDate = CDate(.Item("WorkingDate"))
						End If
						typSubcontractorPaymentDetail.WorkingHours = CDbl(.Item("WorkingHours"))
						typSubcontractorPaymentDetail.HourlyRate = CDbl(.Item("HourlyRate"))
						typSubcontractorPaymentDetail.TypeID = CLng(.Item("TypeID"))
						typSubcontractorPaymentDetail.LineNotes = .Item("LineNotes").ToString
						typSubcontractorPaymentDetail.LineTotalCost = .Item("LineTotalCost").ToString
						' The stored flag is read as a Boolean, so any nonzero value maps to Yes
						' and zero maps to No.
						If CBool(.Item("Override")) = True Then
							typSubcontractorPaymentDetail.Override = LANTAVIA.Enums.YesNoType.Yes
						Else
							typSubcontractorPaymentDetail.Override = LANTAVIA.Enums.YesNoType.No
						End If
					End With


				Case LANTAVIA.Enums.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
														 typConnection.dbcConnector.GetErrorException())

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		' The entity is returned even after an error, so a caller cannot tell a failed read from
		' an empty one by the result alone.
		Return (typSubcontractorPaymentDetail)

	End Function

	''' <summary>
	''' Runs the statement from GetSQL_Update_SubcontractorPaymentDetail inside a transaction and
	''' returns True only when both the execution and the commit report success.
	''' </summary>
	Public Shared Function UpdateSubcontractorPaymentDetail(ByVal typSubcontractorPaymentDetail As LANTAVIA.Entities.cls_SubcontractorPaymentDetail, _
														    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

		Dim bResult As Boolean = False

		Try
			'Here we make update SQL
			Dim sSQL As String = ""

			'Call BeginTransaction
			typConnection.dbcConnector.BeginTransaction()

			sSQL = GetSQL_Update_SubcontractorPaymentDetail(typSubcontractorPaymentDetail, typConnection)

			' ExecTransaction runs the statement within the transaction opened above, and its
			' result decides between commit and rollback.
			bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

			'here we need to call CommitTransaction if all insert statements completed
			If bResult = True Then
				bResult = typConnection.dbcConnector.CommitTransaction()
			End If

			'else if we have an error we need to call RollbackTransaction
			If bResult = False Then
				Call typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
													 typConnection.dbcConnector.GetErrorException())
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return (bResult)

	End Function

	''' <summary>
	''' Executes the insert directly with ExecSQL, outside any transaction, and returns True only if
	''' it reports success; otherwise the connector's error is logged.
	''' </summary>
	Public Shared Function InsertSubcontractorPaymentDetail(ByVal typSubcontractorPaymentDetail As LANTAVIA.Entities.cls_SubcontractorPaymentDetail, _
														     ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

		Dim bResult As Boolean = False
		Try

			Dim sSQL As String = ""
			'Here we obtain insert SQL
			sSQL = GetSQL_Insert_SubcontractorPaymentDetail(typSubcontractorPaymentDetail, typConnection)

			'Here we make the insert SQL and evlauate the result
			If (typConnection.dbcConnector.ExecSQL(sSQL) = True) Then
				bResult = True
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
													 typConnection.dbcConnector.GetErrorException())
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return (bResult)

	End Function

	''' <summary>
	''' Builds the INSERT text without executing it. The ID column is not listed, so its value is
	''' left to the database.
	''' </summary>
	Public Shared Function GetSQL_Insert_SubcontractorPaymentDetail(ByVal typSubcontractorPaymentDetail As LANTAVIA.Entities.cls_SubcontractorPaymentDetail, _
														  ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
														  Optional ByVal sSQL_AutoID As String = "") As String

		Dim sSQL As String = ""

		Try
			With typSubcontractorPaymentDetail

				sSQL = " INSERT INTO [SubcontractorPaymentDetail] "
				sSQL &= " ( "
				sSQL &= "  [SubcontractorPaymentHeaderID] "
				sSQL &= ", [WorkingDate] "
				sSQL &= ", [WorkingHours] "
				sSQL &= ", [HourlyRate] "
				sSQL &= ", [TypeID] "
				sSQL &= ", [Override] "
				sSQL &= ", [LineNotes] "
				sSQL &= ", [LineTotalCost] "
				sSQL &= " ) "

				sSQL &= " VALUES "
				sSQL &= " ( "
				' A non-empty sSQL_AutoID is written verbatim as the header ID value, letting a
				' caller supply an SQL expression in place of the entity's
				' SubcontractorPaymentHeaderID.
				If sSQL_AutoID <> "" Then
					sSQL &= "  " & sSQL_AutoID
				Else
					sSQL &= "  " & CStr(.SubcontractorPaymentHeaderID)
				End If
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.WorkingDate)
				' Invariant formatting always writes a decimal point whatever the machine's
				' culture: 7.5 hours becomes 7.5, not 7,5, which SQL would read as two separate
				' values.
				sSQL &= ", " & .WorkingHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQL &= ", " & .HourlyRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQL &= ", " & CStr(.TypeID)
				' CStr on the YesNoType enum writes its numeric value, which Populate later reads
				' back through CBool.
				sSQL &= ", " & CStr(.Override)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LineNotes)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LineTotalCost)
				sSQL &= " ) "

			End With

		Catch ex As Exception
			' On failure the caller receives a statement that executes LogCriticalError with this
			' method's name instead of the insert, and the exception is also logged.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return (sSQL)

	End Function

	''' <summary>
	''' Builds an UPDATE that overwrites every column except ID and matches the row by ID, so the
	''' entity's ID must already be set.
	''' </summary>
	Public Shared Function GetSQL_Update_SubcontractorPaymentDetail(ByVal typSubcontractorPaymentDetail As LANTAVIA.Entities.cls_SubcontractorPaymentDetail, _
														  ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

		Dim sSQL As String = ""

		Try
			With typSubcontractorPaymentDetail

				sSQL = " UPDATE [SubcontractorPaymentDetail] "
				sSQL &= " SET "
				sSQL &= "  [SubcontractorPaymentHeaderID] = " & CStr(.SubcontractorPaymentHeaderID)
				sSQL &= ", [WorkingDate] = " & typConnection.dbcConnector.Date2SQL(.WorkingDate)
				sSQL &= ", [WorkingHours] = " & .WorkingHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQL &= ", [HourlyRate] = " & .HourlyRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQL &= ", [TypeID] = " & CStr(.TypeID)
				sSQL &= ", [Override] = " & CStr(.Override)
				sSQL &= ", [LineNotes] = " & typConnection.dbcConnector.Str2SQL(.LineNotes)
				sSQL &= ", [LineTotalCost] = " & typConnection.dbcConnector.Str2SQL(.LineTotalCost)
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= CStr(.ID)
			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return (sSQL)

	End Function

	''' <summary>
	''' Same as GetSQL_Update_SubcontractorPaymentDetail, but LineNotes and LineTotalCost are left
	''' out of the SET list, so those columns keep their stored values.
	''' </summary>
	Public Shared Function GetSQL_Update_SubcontractorPaymentDetail_NonML(ByVal typSubcontractorPaymentDetail As _
										   LANTAVIA.Entities.cls_SubcontractorPaymentDetail, _
										   ByVal typConnection As LANTAVIA.interfaces.IConnectionVars) As String

		Dim sSQL As String = ""

		Try
			With typSubcontractorPaymentDetail

				sSQL = " UPDATE [SubcontractorPaymentDetail] "
				sSQL &= " SET "
				sSQL &= "  [SubcontractorPaymentHeaderID] = " & CStr(.SubcontractorPaymentHeaderID)
				sSQL &= ", [WorkingDate] = " & typConnection.dbcConnector.Date2SQL(.WorkingDate)
				sSQL &= ", [WorkingHours] = " & .WorkingHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQL &= ", [HourlyRate] = " & .HourlyRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQL &= ", [TypeID] = " & CStr(.TypeID)
				sSQL &= ", [Override] = " & CStr(.Override)
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= CStr(.ID)
			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return (sSQL)

	End Function

	''' <summary>
	''' Deletes the single detail row selected by the entity's ID.
	''' </summary>
	Public Shared Function GetSQL_Delete_SubcontractorPaymentDetail(ByVal typSubcontractorPaymentDetail As LANTAVIA.Entities.cls_SubcontractorPaymentDetail, _
														  ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

		Dim sSQL As String = ""

		Try
			sSQL = " DELETE [SubcontractorPaymentDetail] "
			sSQL &= " WHERE "

			sSQL &= " [ID] = " & CStr(typSubcontractorPaymentDetail.ID)

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return (sSQL)

	End Function

	''' <summary>
	''' Overload keyed on the header: deletes every detail row whose SubcontractorPaymentHeaderID
	''' matches, e.g. 15 gives DELETE [SubcontractorPaymentDetail] WHERE
	''' [SubcontractorPaymentHeaderID] = 15.
	''' </summary>
	Public Shared Function GetSQL_Delete_SubcontractorPaymentDetail(ByVal lSubcontractorPaymentHeaderID As Long, _
													   ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

		Dim sSQL As String = ""

		Try
			sSQL = " DELETE [SubcontractorPaymentDetail] "
			sSQL &= " WHERE "

			sSQL &= " [SubcontractorPaymentHeaderID] = " & CStr(lSubcontractorPaymentHeaderID)

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return (sSQL)

	End Function

	''' <summary>
	''' sCondition is appended as-is after the FROM clause, so it must carry its own leading space
	''' and keyword, for example " WHERE [ID] = 5". An empty string selects all rows.
	''' </summary>
	Public Shared Function GetSQL_SubcontractorPaymentDetail(ByVal sCondition As String, _
														   ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

		Dim sSQL As String = ""

		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [SubcontractorPaymentHeaderID] "
			sSQL &= ", [WorkingDate] "
			sSQL &= ", [WorkingHours] "
			sSQL &= ", [HourlyRate] "
			sSQL &= ", [TypeID] "
			sSQL &= ", [Override] "
			sSQL &= ", [LineNotes] "
			sSQL &= ", [LineTotalCost] "
			sSQL &= " FROM [SubcontractorPaymentDetail] "
			sSQL &= sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return (sSQL)

	End Function

	Public Shared Function GetSubcontractorPaymentDetail(ByVal lSubcontractorPaymentDetailID As Long, _
													    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_SubcontractorPaymentDetail

		Dim typSubcontractorPaymentDetail As New LANTAVIA.Entities.cls_SubcontractorPaymentDetail
		Try
			' For ID 42 the clause becomes " WHERE [ID] = 42", and the string overload runs the
			' query.
			typSubcontractorPaymentDetail = clsSubcontractorPaymentDetail.GetSubcontractorPaymentDetail(" WHERE [ID] = "  & CStr(lSubcontractorPaymentDetailID), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
												 ex)
		End Try

		Return (typSubcontractorPaymentDetail)

	End Function

	Public Shared Function GetSubcontractorPaymentDetail(ByVal sSearchClause As String, _
													    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_SubcontractorPaymentDetail

		Dim typSubcontractorPaymentDetail As New LANTAVIA.Entities.cls_SubcontractorPaymentDetail
		Try

			Dim sSQL As String = ""
			' Populate is called without lRow, so only the first matching row becomes the result;
			' with no match, the default entity is returned.
			sSQL = clsSubcontractorPaymentDetail.GetSQL_SubcontractorPaymentDetail(sSearchClause, typConnection)

			'Here we obtain the dataset and immediately check if there is data in it
			'Here we call a function that populates this object based on the row that needs to be returned from dtsDataset
			typSubcontractorPaymentDetail = clsSubcontractorPaymentDetail.Populate_SubcontractorPaymentDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

			'Here we are returning the entire object
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
												 ex)
		End Try

		Return (typSubcontractorPaymentDetail)

	End Function

End Class
