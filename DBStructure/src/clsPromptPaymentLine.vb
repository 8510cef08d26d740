' Turns rows of the FMS_PromptPaymentLine table into entity objects and builds the SQL that reads,
' inserts, updates, deletes and copies those rows. The GetSQL functions only return strings.
' GetPromptPaymentLinesDataset and GetPromptPaymentLines run the shared SELECT through the
' connection's connector, and GetPromptPaymentLines passes each row index to
' Populate_FMS_PromptPaymentLine. SavePromptPaymentLines replaces a payment's lines by running the
' delete first and then one insert per line. If an exception occurs, each GetSQL builder reports
' it and returns an EXEC LogCriticalError statement naming the method instead of the intended SQL.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CommonLibrary

	
Public Class clsPromptPaymentLine

	''' <summary>
	''' Reads row lRow of the first table into a new entity, which is always returned. It keeps its
	''' defaults when the dataset is empty or the connector reports an error. If a read throws, for
	''' example because lRow is past the last row, only the fields assigned before the throw are
	''' set. Callers therefore cannot tell an empty result from a failure by the return value.
	''' </summary>
	Public Shared Function Populate_FMS_PromptPaymentLine(ByVal dtsDataset As DataSet, typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_FMS_PromptPaymentLine
		
		Dim typPromptPaymentLine As New LANTAVIA.Entities.cls_FMS_PromptPaymentLine
		Dim drRow As DataRow
		
		Try 
			
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error
					'  Database Error occured
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					
				Case TrueFalseErrorType.True
					'  No records found
				Case TrueFalseErrorType.False
					
					drRow = dtsDataset.Tables(0).Rows(lRow)
					
					typPromptPaymentLine.ID = CType(drRow.Item("ID"), Long)
					typPromptPaymentLine.Reference = drRow.Item("Reference").ToString
					typPromptPaymentLine.Description = drRow.Item("Description").ToString
					typPromptPaymentLine.Amount = CType(drRow.Item("Amount"), Double)
					typPromptPaymentLine.PromptPaymentID = CType(drRow.Item("PromptPaymentID"), Long)
					' Only InvoiceDate is checked for null, so it keeps the entity's default when
					' absent. A null in any other column makes its CType throw and ends in the
					' Catch.
					If Not IsDBNull(drRow.Item("InvoiceDate")) Then
						typPromptPaymentLine.InvoiceDate = CType(drRow.Item("InvoiceDate"), Date)
					End If
					typPromptPaymentLine.GSTAmount = CType(drRow.Item("GSTAmount"), Decimal)
					typPromptPaymentLine.BASCategoryID = CType(drRow.Item("BASCategoryID"), Long)
					typPromptPaymentLine.CategoryID = CType(drRow.Item("CategoryID"), Long)
			End Select
			
			'  Return the object
			Return typPromptPaymentLine
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return typPromptPaymentLine
		
	End Function
	
	''' <summary>
	''' The ID column is not in the list, so the entity's ID plays no part in the INSERT. Values are
	''' matched to columns by position, so both lists must keep the same order.
	''' </summary>
	Public Shared Function GetSQL_Insert_FMS_PromptPaymentLine(ByVal typFMS_PromptPaymentLine As LANTAVIA.Entities.cls_FMS_PromptPaymentLine, typConnection As IConnectionVars) As String
		
		Dim sSQL As String = ""
		
		Try 
			
			With typFMS_PromptPaymentLine
				
				' INSERT Statement
				sSQL = " INSERT INTO [FMS_PromptPaymentLine] "
				
				sSQL = sSQL & " ( "
				
				sSQL = sSQL & "  [Reference] "
				sSQL = sSQL & ", [Description] "
				sSQL = sSQL & ", [Amount] "
				sSQL = sSQL & ", [PromptPaymentID] "
				sSQL = sSQL & ", [InvoiceDate] "
				sSQL = sSQL & ", [GSTAmount]"
				sSQL = sSQL & ", [BASCategoryID]"
				sSQL = sSQL & ", [CategoryID]"
				
				sSQL = sSQL & " ) "
				
				sSQL = sSQL & " VALUES "
				
				sSQL = sSQL & " ( "
				
				sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.Reference)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
				sSQL = sSQL & ", " & CStr(.Amount)
				sSQL = sSQL & ", " & CStr(.PromptPaymentID)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
				sSQL = sSQL & ", " & .GSTAmount
				sSQL = sSQL & ", " & CStr(.BASCategoryID)
				sSQL = sSQL & ", " & CStr(.CategoryID)
				
				sSQL = sSQL & " ) "
				
			End With
			
			Return sSQL
			
		Catch ex As Exception
			' On failure, running the returned text calls LogCriticalError with this method's name
			' instead of an incomplete INSERT.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return sSQL
		
	End Function

	''' <summary>
	''' Copies every line of payment lOrigPromptPaymentID into payment lNewPaymentID with Amount and
	''' GSTAmount sign-flipped, so each copy cancels its original. For example, Amount 250 and
	''' GSTAmount 25 become -250 and -25.
	''' </summary>
	Public Shared Function GetSQL_CreateContraLines(lOrigPromptPaymentID As Long, lNewPaymentID As Long, typConnection As IConnectionVars) As String

		Dim sSQL As String = ""

		Try
			sSQL = " INSERT INTO [FMS_PromptPaymentLine] "

			sSQL = sSQL & " ( "

			sSQL = sSQL & "  [Reference] "
			sSQL = sSQL & ", [Description] "
			sSQL = sSQL & ", [Amount] "
			sSQL = sSQL & ", [PromptPaymentID] "
			sSQL = sSQL & ", [InvoiceDate] "
			' Here BASCategoryID comes before GSTAmount, and the SELECT below uses the same order.
			' The two lists are matched by position, so reordering one means reordering the other.
			sSQL = sSQL & ", [BASCategoryID] "
			sSQL = sSQL & ", [GSTAmount]"
			sSQL = sSQL & ", [CategoryID] "

			sSQL = sSQL & " ) "

			sSQL = sSQL & " SELECT "

			sSQL = sSQL & "  [Reference] "
			sSQL = sSQL & ", [Description] "
			sSQL = sSQL & ", [Amount] * -1 "
			sSQL = sSQL & ", " & lNewPaymentID & " AS PromptPaymentID"
			sSQL = sSQL & ", [InvoiceDate] "
			sSQL = sSQL & ", [BASCategoryID] "
			sSQL = sSQL & ", [GSTAmount] * - 1 "
			sSQL = sSQL & ", [CategoryID] "

			sSQL = sSQL & " FROM [FMS_PromptPaymentLine] WHERE PromptPaymentID = " & lOrigPromptPaymentID

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Rewrites every stored column of the row whose ID matches the entity, including
	''' PromptPaymentID. Changing that field therefore moves the line to another payment.
	''' </summary>
	Public Shared Function GetSQL_Update_FMS_PromptPaymentLine(ByVal typFMS_PromptPaymentLine As cls_FMS_PromptPaymentLine, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		
		Dim sSQL As String = ""
		
		Try
			
			With typFMS_PromptPaymentLine
				
				sSQL = " UPDATE [FMS_PromptPaymentLine] "
				
				sSQL = sSQL & " SET "
				
				sSQL = sSQL & "  [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
				sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
				sSQL = sSQL & ", [Amount] = " & CStr(.Amount)
				sSQL = sSQL & ", [PromptPaymentID] = " & CStr(.PromptPaymentID)
				sSQL = sSQL & ", [InvoiceDate] = " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
				sSQL = sSQL & ", [GSTAmount] = " & .GSTAmount
				sSQL = sSQL & ", [BASCategoryID] = " & .BASCategoryID
				sSQL = sSQL & ", [CategoryID] = " & .CategoryID
				
				sSQL = sSQL & " WHERE "
				
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = "
				sSQL = sSQL & CStr(.ID)
				
			End With
			
			Return sSQL
			
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return sSQL
		
	End Function
	
	''' <summary>
	''' Filters on PromptPaymentID, not the line ID, so one statement removes all lines of a
	''' payment. SavePromptPaymentLines relies on this before it re-inserts.
	''' </summary>
	Public Shared Function GetSQL_Delete_FMS_PromptPaymentLine(ByVal lPromptPaymentID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		
		Dim sSQL As String = ""
		
		Try 
			
			sSQL = " DELETE FROM [FMS_PromptPaymentLine] WHERE [PromptPaymentID] = " & CStr(lPromptPaymentID)
			
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return sSQL
		
	End Function
	
	''' <summary>
	''' Adds a BASCategory code and a Taxable flag from a LEFT JOINed Param row. Lines with no
	''' matching category still return, with both columns null.
	''' </summary>
	Public Shared Function GetSQL_FMS_PromptPaymentLine(typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
		
		Dim sSQL As String = ""
		
		Try 
			
			sSQL = " SELECT "

			sSQL = sSQL & "  [FMS_PromptPaymentLine].[ID] "
			sSQL = sSQL & ", [FMS_PromptPaymentLine].[Reference] "
			sSQL = sSQL & ", [FMS_PromptPaymentLine].[Description] "
			sSQL = sSQL & ", [FMS_PromptPaymentLine].[Amount] "
			sSQL = sSQL & ", [FMS_PromptPaymentLine].[GSTAmount] "
			sSQL = sSQL & ", [FMS_PromptPaymentLine].[PromptPaymentID] "
			sSQL = sSQL & ", [FMS_PromptPaymentLine].[InvoiceDate] "
			sSQL = sSQL & ", [FMS_PromptPaymentLine].BASCategoryID "
			sSQL = sSQL & ", [FMS_PromptPaymentLine].CategoryID "

			' With General_Ledger installed, the category comes from Param rows of type TAX, and
			' Taxable is 1 when NumField1 is above 0 (10 gives 1, 0 gives 0). Otherwise it comes
			' from BAS_CATEGORY rows, and Taxable is FlagField1 as stored.
			If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.General_Ledger, typConnection, False) Then
				sSQL = sSQL & ", [TAX].Code AS [BASCategory] "
				sSQL = sSQL & ", CASE WHEN [TAX].[NumField1] > 0 THEN "
				sSQL = sSQL & "      1 "
				sSQL = sSQL & "  ELSE "
				sSQL = sSQL & "      0 "
				sSQL = sSQL & "  END AS [Taxable]"
            Else
                sSQL = sSQL & ", [CAT].Code AS [BASCategory] "
				sSQL = sSQL & ", [CAT].[FlagField1] AS [Taxable]"
            End If

			sSQL = sSQL & " FROM [FMS_PromptPaymentLine] "

			' This check must agree with the one above, because the SELECT list refers to the TAX
			' or CAT alias that only this join defines.
			If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.General_Ledger, typConnection, False) Then
				sSQL = sSQL & " LEFT JOIN Param as TAX ON TAX.ID = [FMS_PromptPaymentLine].BASCategoryID "
				sSQL = sSQL & "   AND [TAX].[Param] = 'TAX'"
			Else
				sSQL = sSQL & " LEFT JOIN Param as CAT ON CAT.ID = [FMS_PromptPaymentLine].BASCategoryID "
				sSQL = sSQL & "   AND [CAT].[Param] = 'BAS_CATEGORY'"
			End If
			
			' sCondition is appended verbatim, so it must carry its own leading space and keyword,
			' as in " WHERE PromptPaymentID = 5".
			sSQL = sSQL & sCondition
			
			Return sSQL
			
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return sSQL
		
	End Function
	
	''' <summary>
	''' Returns the dataset even when it has no rows, and still returns it after a reported
	''' connector error. Nothing is returned only when an exception is thrown.
	''' </summary>
	Public Shared Function GetPromptPaymentLinesDataset(ByVal lPromptPaymentID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataSet
		
		Try 
			
			'**********************************************
			'  Create a Dataset and a SQL String
			Dim dtsDataset As DataSet
			Dim sSQL As String = ""
			
			'  Get the SQL String
			sSQL = GetSQL_FMS_PromptPaymentLine(typConnection, " WHERE PromptPaymentID = " & lPromptPaymentID)
			'
			'**********************************************
			
			'**********************************************
			'  Get the dataset based on the above select Statement
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
			
			'  Check to see if we have returned any records
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error
					'  Database Error occured
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					
				Case Else
					gcmlFunction.SetDefault(dtsDataset, "")
			End Select
			'
			'**********************************************
			
			'  Return the Dataset that was created earlier
			Return dtsDataset
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return Nothing
		
	End Function
	
	Public Shared Function GetPromptPaymentLines(ByVal lPromptPaymentID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_FMS_PromptPaymentLine()
		
		Dim typPromptPaymentLines() As cls_FMS_PromptPaymentLine = {}
		
		Try 
			
			Dim dtsDataset As DataSet
			Dim sSQL As String = ""
			Dim lCount As Integer
			
			' ReDim to -1 gives a zero-length array, so a payment with no lines, or a connector
			' error, yields an empty array rather than Nothing.
			ReDim typPromptPaymentLines(-1)
			
			sSQL = GetSQL_FMS_PromptPaymentLine(typConnection, " WHERE PromptPaymentID = " & lPromptPaymentID)
			
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
			
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error 
					'  Database Error occured
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return typPromptPaymentLines
					
				Case Else 
					gcmlFunction.SetDefault(dtsDataset, "")
					For lCount = 0 To dtsDataset.Tables(0).Rows.Count - 1
						' Grows the array by one slot per row. With three rows it ends with
						' indices 0 to 2, each filled from the matching row index.
						ReDim Preserve typPromptPaymentLines(lCount)
						typPromptPaymentLines(lCount) = Populate_FMS_PromptPaymentLine(dtsDataset, typConnection, lCount)
					Next
			End Select
			
			Return typPromptPaymentLines
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return typPromptPaymentLines
		
	End Function
	
	''' <summary>
	''' Deletes the payment's stored lines first so the inserts do not add to old rows, then inserts
	''' each line in array order. It returns False at the first failed statement without running the
	''' remaining inserts, and True otherwise. An empty Lines array only deletes and returns True.
	''' </summary>
	Public Shared Function SavePromptPaymentLines(ByVal typPromptPayment As LANTAVIA.Entities.cls_FMS_PromptPayment, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		
		Try 
			
			Dim sSQL As String = ""
			Dim lCount As Integer
			
			'  Remove any existing Child Records (If any)
			sSQL = GetSQL_Delete_FMS_PromptPaymentLine(typPromptPayment.ID, typConnection)
			
			'  Execute this statement against the database
			If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
				Return False
				
			Else
				
				'  Now for each new one, create a SQL Statement and Execute that too
				For lCount = 0 To typPromptPayment.Lines.Length - 1
					' Each line is stamped with the parent's ID before its INSERT is built, so new
					' rows belong to this payment whatever PromptPaymentID the line held.
					typPromptPayment.Lines(lCount).PromptPaymentID = typPromptPayment.ID
					sSQL = GetSQL_Insert_FMS_PromptPaymentLine(typPromptPayment.Lines(lCount), typConnection)
					
					If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
						Return False
					End If
				Next
				Return True
			End If
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return False
		
	End Function
	
	''' <summary>
	''' Reshapes a payment's lines into DocumentNo, OriginalAmount, AmountPaid, OpeningBalance and
	''' OriginalDate columns, with Reference blanked. For Amount 100, OriginalAmount and
	''' OpeningBalance are 100 and AmountPaid is -100.
	''' </summary>
	Public Shared Function GetSQL_AutoChequeLines(lPromptPaymentID As Long, typConnection As IConnectionVars) As String

		Dim sSQL As String = ""

		Try

			sSQL = " SELECT "
			sSQL = sSQL & "  [ID] "
			sSQL = sSQL & ", '' AS Reference "
			sSQL = sSQL & ", [Reference] AS DocumentNo "
			sSQL = sSQL & ", [Description] "
			sSQL = sSQL & ", [Amount] AS OriginalAmount"
			sSQL = sSQL & ", [Amount] * -1 AS AmountPaid "
			sSQL = sSQL & ", [Amount] AS OpeningBalance"
			sSQL = sSQL & ", [PromptPaymentID] "
			sSQL = sSQL & ", [InvoiceDate] AS OriginalDate"
			sSQL = sSQL & " FROM [FMS_PromptPaymentLine] "

			sSQL = sSQL & " WHERE PromptPaymentID = " & lPromptPaymentID

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

End Class
