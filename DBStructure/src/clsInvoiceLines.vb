' Maps rows of the FMS_InvoiceLines table to and from cls_FMS_InvoiceLines objects, and builds the
' SQL text that selects, inserts, updates and deletes those rows. Reads go through
' GetSQL_FMS_InvoiceLines, which shares its column list with the insert builder through
' GetSQL_TableFields, then through the connector's GetDataSet, and end in
' Populate_FMS_InvoiceLines, which reads columns by name. Writes build their statement first and
' then pass it to the connector's ExecSQL. Errors are reported to the connection's handler with
' vbCritical and are not rethrown, so callers get default objects, empty arrays, False, or a
' logging statement in place of the SQL. GetDetails serves iGetDetails lookups by joining each
' line to its invoice header.
Imports System.Reflection
Imports AdvancedSearch
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Every member except GetDetails is Shared, so those members need no instance. GetDetails is an
''' instance method because iGetDetails requires it, and it takes its database access from the
''' handler passed in rather than from an IConnectionVars.
''' </summary>
Public Class clsInvoiceLines
	Implements iGetDetails

	''' <summary>
	''' Populate FMS_InvoiceLines object
	''' </summary>
	''' <param name="dtsDataset">The dataset holding the records.</param>
	''' <param name="typConnection">The connection variables.</param>
	''' <param name="lRow">The row to read.</param>
	Public Shared Function Populate_FMS_InvoiceLines(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_InvoiceLines
		' The new object is returned whether the dataset held a row, was empty or failed. Callers
		' therefore always get an object and never Nothing, and they cannot tell the empty and
		' error cases apart from a real record by the result alone.
		Dim typFMS_InvoiceLines As New cls_FMS_InvoiceLines

		Try
			' DatasetIsEmpty has three outcomes. ErrorState is reported, TrueState (no rows)
			' leaves the object untouched, and only FalseState reads row lRow of the first table.
			' Single-record callers rely on lRow defaulting to 0, while list callers pass each row
			' index in turn. An lRow past the last row throws and ends up in the Catch below.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.ErrorState : typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
				Case TrueFalseErrorType.TrueState
				Case TrueFalseErrorType.FalseState
					Dim drwRow As DataRow = dtsDataset.Tables(0).Rows(lRow)

					' The ID, amount, numeric and flag columns are assigned without DBNull checks,
					' so the row must hold values for them. A NULL in any of them throws a cast
					' exception, and the Catch then returns the object with only the fields set
					' before that column.
					typFMS_InvoiceLines.ID = drwRow("ID")
					typFMS_InvoiceLines.InvoiceHeaderID = drwRow("InvoiceHeaderID")
					typFMS_InvoiceLines.Qty = drwRow("Qty")
					typFMS_InvoiceLines.Amount = drwRow("Amount")
					typFMS_InvoiceLines.LineID = drwRow("LineID")
					' Calling ToString on a DBNull value gives an empty string, so NULL text
					' columns arrive as "" rather than raising an error.
					typFMS_InvoiceLines.Notes = drwRow("Notes").ToString
					typFMS_InvoiceLines.TextField1 = drwRow("TextField1").ToString
					typFMS_InvoiceLines.TextField2 = drwRow("TextField2").ToString
					typFMS_InvoiceLines.TextField3 = drwRow("TextField3").ToString
					typFMS_InvoiceLines.TextField4 = drwRow("TextField4").ToString
					typFMS_InvoiceLines.TextField5 = drwRow("TextField5").ToString
					typFMS_InvoiceLines.TextField6 = drwRow("TextField6").ToString
					typFMS_InvoiceLines.TextField7 = drwRow("TextField7").ToString
					typFMS_InvoiceLines.TextField8 = drwRow("TextField8").ToString
					typFMS_InvoiceLines.TextField9 = drwRow("TextField9").ToString
					typFMS_InvoiceLines.TextField10 = drwRow("TextField10").ToString
					typFMS_InvoiceLines.TextField11 = drwRow("TextField11").ToString
					typFMS_InvoiceLines.TextField12 = drwRow("TextField12").ToString
					typFMS_InvoiceLines.TextField13 = drwRow("TextField13").ToString
					typFMS_InvoiceLines.TextField14 = drwRow("TextField14").ToString
					typFMS_InvoiceLines.TextField15 = drwRow("TextField15").ToString
					typFMS_InvoiceLines.NumField1 = drwRow("NumField1")
					typFMS_InvoiceLines.NumField2 = drwRow("NumField2")
					typFMS_InvoiceLines.NumField3 = drwRow("NumField3")
					typFMS_InvoiceLines.NumField4 = drwRow("NumField4")
					typFMS_InvoiceLines.NumField5 = drwRow("NumField5")
					typFMS_InvoiceLines.NumField6 = drwRow("NumField6")
					typFMS_InvoiceLines.NumField7 = drwRow("NumField7")
					typFMS_InvoiceLines.NumField8 = drwRow("NumField8")
					typFMS_InvoiceLines.NumField9 = drwRow("NumField9")
					typFMS_InvoiceLines.NumField10 = drwRow("NumField10")
					typFMS_InvoiceLines.FlagField1 = drwRow("FlagField1")
					typFMS_InvoiceLines.FlagField2 = drwRow("FlagField2")
					typFMS_InvoiceLines.FlagField3 = drwRow("FlagField3")
					' The dates are the only columns tested for DBNull. When a date is NULL its
					' property keeps whatever value a new cls_FMS_InvoiceLines starts with.
					If IsDBNull(drwRow("DateField1")) = False Then typFMS_InvoiceLines.DateField1 = drwRow("DateField1")
					If IsDBNull(drwRow("DateField2")) = False Then typFMS_InvoiceLines.DateField2 = drwRow("DateField2")

					drwRow = Nothing
			End Select
		Catch ex As Exception
			' The exception is reported and swallowed, so the partly or wholly default object is
			' still returned below.
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return typFMS_InvoiceLines
	End Function

	''' <summary>
	''' Populate FMS_InvoiceLines object from a FMS_PreInvoiceLines object
	''' </summary>
	''' <param name="typLine">The pre-invoice line to copy.</param>
	''' <param name="typConnection">The connection variables.</param>
	Public Shared Function Populate_FMS_InvoiceLines(ByVal typLine As cls_FMS_PreInvoiceLines,
															 ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceLines


		' Builds an invoice line from a pre-invoice line field by field. ID is copied as is, and
		' PreInvoiceHeaderID goes into InvoiceHeaderID, so the result still carries the
		' pre-invoice header's id until the caller sets another. GetSQL_Insert_FMS_InvoiceLines
		' never writes ID and can replace the header id through sInvHeaderAutoID, so the result
		' can be inserted without first changing those fields.
		Dim typFMS_InvoiceLines As New cls_FMS_InvoiceLines

		Try
			With typLine
				typFMS_InvoiceLines.ID = .ID
				typFMS_InvoiceLines.InvoiceHeaderID = .PreInvoiceHeaderID
				typFMS_InvoiceLines.Qty = .Qty
				typFMS_InvoiceLines.Amount = .Amount
				typFMS_InvoiceLines.LineID = .LineID
				typFMS_InvoiceLines.Notes = .Notes
				typFMS_InvoiceLines.TextField1 = .TextField1
				typFMS_InvoiceLines.TextField2 = .TextField2
				typFMS_InvoiceLines.TextField3 = .TextField3
				typFMS_InvoiceLines.TextField4 = .TextField4
				typFMS_InvoiceLines.TextField5 = .TextField5
				typFMS_InvoiceLines.TextField6 = .TextField6
				typFMS_InvoiceLines.TextField7 = .TextField7
				typFMS_InvoiceLines.TextField8 = .TextField8
				typFMS_InvoiceLines.TextField9 = .TextField9
				typFMS_InvoiceLines.TextField10 = .TextField10
				typFMS_InvoiceLines.TextField11 = .TextField11
				typFMS_InvoiceLines.TextField12 = .TextField12
				typFMS_InvoiceLines.TextField13 = .TextField13
				typFMS_InvoiceLines.TextField14 = .TextField14
				typFMS_InvoiceLines.TextField15 = .TextField15
				typFMS_InvoiceLines.NumField1 = .NumField1
				typFMS_InvoiceLines.NumField2 = .NumField2
				typFMS_InvoiceLines.NumField3 = .NumField3
				typFMS_InvoiceLines.NumField4 = .NumField4
				typFMS_InvoiceLines.NumField5 = .NumField5
				typFMS_InvoiceLines.NumField6 = .NumField6
				typFMS_InvoiceLines.NumField7 = .NumField7
				typFMS_InvoiceLines.NumField8 = .NumField8
				typFMS_InvoiceLines.NumField9 = .NumField9
				typFMS_InvoiceLines.NumField10 = .NumField10
				typFMS_InvoiceLines.FlagField1 = .FlagField1
				typFMS_InvoiceLines.FlagField2 = .FlagField2
				typFMS_InvoiceLines.FlagField3 = .FlagField3
				typFMS_InvoiceLines.DateField1 = .DateField1
				typFMS_InvoiceLines.DateField2 = .DateField2

			End With

			' Add InvoiceSublines
			ReDim typFMS_InvoiceLines.InvoiceSublines(typLine.InvoiceSublines.Length - 1)
			' The target array is sized to match the source's sublines. With zero sublines, ReDim
			' to -1 gives an empty array and the loop does not run. If the source's
			' InvoiceSublines is Nothing, reading Length throws, and the Catch returns the line
			' with its header fields already copied.
			For i As Integer = 0 To typLine.InvoiceSublines.Length - 1
				' ReDim fills a reference-type array with Nothing, so each slot needs its own new
				' object before its fields can be set.
				typFMS_InvoiceLines.InvoiceSublines(i) = New cls_FMS_InvoiceSublines

				With typLine.InvoiceSublines(i)
					typFMS_InvoiceLines.InvoiceSublines(i).ID = .ID
					' Each subline's PreInvoiceLineID becomes its InvoiceLineID. The copied
					' sublines therefore point at the pre-invoice line's id, in the same way the
					' line keeps the pre-invoice header's id.
					typFMS_InvoiceLines.InvoiceSublines(i).InvoiceLineID = .PreInvoiceLineID
					typFMS_InvoiceLines.InvoiceSublines(i).LineID = .LineID
					typFMS_InvoiceLines.InvoiceSublines(i).TextField1 = .TextField1
					typFMS_InvoiceLines.InvoiceSublines(i).TextField2 = .TextField2
					typFMS_InvoiceLines.InvoiceSublines(i).TextField3 = .TextField3
					typFMS_InvoiceLines.InvoiceSublines(i).TextField4 = .TextField4
					typFMS_InvoiceLines.InvoiceSublines(i).TextField5 = .TextField5
					typFMS_InvoiceLines.InvoiceSublines(i).NumField1 = .NumField1
					typFMS_InvoiceLines.InvoiceSublines(i).NumField2 = .NumField2
					typFMS_InvoiceLines.InvoiceSublines(i).NumField3 = .NumField3
					typFMS_InvoiceLines.InvoiceSublines(i).NumField4 = .NumField4
					typFMS_InvoiceLines.InvoiceSublines(i).NumField5 = .NumField5
					typFMS_InvoiceLines.InvoiceSublines(i).NumField6 = .NumField6
					typFMS_InvoiceLines.InvoiceSublines(i).NumField7 = .NumField7
					typFMS_InvoiceLines.InvoiceSublines(i).DocumentLineID = .DocumentLineID
				End With
			Next

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return typFMS_InvoiceLines
	End Function

	''' <summary>
	''' Update record in FMS_InvoiceLines
	''' </summary>
	''' <param name="typFMS_InvoiceLines">The record to update.</param>
	''' <param name="typConnection">The connection variables.</param>
	''' <returns>True if the update succeeded, otherwise False.</returns>
	Public Shared Function UpdateFMS_InvoiceLines(ByVal typFMS_InvoiceLines As cls_FMS_InvoiceLines, ByVal typConnection As IConnectionVars) As Boolean
		' The result is True only when ExecSQL reports success. Any failure, whether from the
		' connector or from an exception, is reported and leaves False.
		Dim blnReturnValue As Boolean = False

		Try
			Dim strSQL As String = ""

			' If building the statement failed, GetSQL_Update_FMS_InvoiceLines returns an EXEC
			' LogCriticalError statement instead. That statement is what ExecSQL runs here, and
			' its outcome decides the return value.
			strSQL = GetSQL_Update_FMS_InvoiceLines(typFMS_InvoiceLines, typConnection)
			Select Case typConnection.dbcConnector.ExecSQL(strSQL)
				Case True : blnReturnValue = True
				Case False : typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
				Case Else
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return blnReturnValue
	End Function


	''' <summary>
	''' Insert record into FMS_InvoiceLines
	''' </summary>
	''' <param name="typFMS_InvoiceLines">The record to insert.</param>
	''' <param name="typConnection">The connection variables.</param>
	''' <returns>True if the insert succeeded, otherwise False.</returns>
	Public Shared Function InsertFMS_InvoiceLines(ByVal typFMS_InvoiceLines As cls_FMS_InvoiceLines, ByVal typConnection As IConnectionVars) As Boolean
		' Same pattern as the update. The record's own InvoiceHeaderID is used because no
		' sInvHeaderAutoID is passed, and ID is left to the database because the insert column
		' list omits it.
		Dim blnReturnValue As Boolean = False

		Try
			Dim strSQL As String = ""

			strSQL = GetSQL_Insert_FMS_InvoiceLines(typFMS_InvoiceLines, typConnection)
			Select Case typConnection.dbcConnector.ExecSQL(strSQL)
				Case True : blnReturnValue = True
				Case False : typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
				Case Else
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return blnReturnValue
	End Function


	''' <summary>
	''' Open Line details.
	''' </summary>
	''' <param name="lID">The ID Of the details to retrieve.</param>
	''' <param name="sCode">The Code to retrieve.</param>
	''' <param name="sDescription">Returns the Description of the detail (if found).</param>
	''' <param name="sSearch1">Record search parameter.</param>
	''' <param name="sSearch2">Record search parameter.</param>
	''' <param name="eSearch">Record search enumerator.</param>
	''' <param name="chlHandler">The calling Handler's handler object.</param>
	''' <returns>True if record is found, otherwise False.</returns>
	Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
							   ByVal sSearch1 As String, ByVal sSearch2 As String,
							   ByVal eSearch As eSearchField,
							   ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails


		' Looks up one invoice line together with its header's InvoiceNo and CustName. On success
		' it fills the ByRef lID, sCode and sDescription and returns True. The LEFT JOIN still
		' returns lines that have no matching header, with NULL header columns.
		Try
			Dim strSQL As String = ""

			strSQL += " SELECT "
			strSQL += "  [FMS_InvoiceLines].[ID] "
			strSQL += ", [FMS_InvoiceHeader].[InvoiceNo] "
			strSQL += ", [FMS_InvoiceHeader].[CustName] "
			strSQL += " FROM "
			strSQL += " [FMS_InvoiceLines] "
			strSQL += " LEFT JOIN [FMS_InvoiceHeader] ON [FMS_InvoiceHeader].[ID] = [FMS_InvoiceLines].[InvoiceHeaderID] "


			' eID filters on the line ID and eCode on the header's InvoiceNo, quoted through
			' Str2SQL. eNone filters on ID -1, so it finds a row only if a line has that ID. Any
			' other eSearch value adds no WHERE clause, so every line is fetched and the row-count
			' check below decides the result.
			Select Case eSearch
				Case eSearchField.eID : strSQL += (" WHERE FMS_InvoiceLines.ID = " & lID)
				Case eSearchField.eCode : strSQL += (" WHERE FMS_InvoiceHeader.InvoiceNo = " & chlHandler.DatabaseObject.Str2SQL(sCode))
				Case eSearchField.eNone : strSQL += " WHERE FMS_InvoiceLines.ID = -1 "
				Case Else
			End Select

			Dim dtsRecord As DataSet = chlHandler.DatabaseObject.GetDataSet(strSQL)
			Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsRecord)
				' An error is reported and treated the same as not found, so the caller only sees
				' False.
				Case TrueFalseErrorType.ErrorState : chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, vbCritical) : Return False 'Error
				Case TrueFalseErrorType.TrueState : Return False 'dataset is empty
				Case TrueFalseErrorType.FalseState
					' A search by code matches every line of that invoice. For example, an invoice
					' with 3 lines gives 3 rows, so the result is False and the ByRef values stay
					' unchanged. A code lookup therefore succeeds only for single-line invoices.
					If dtsRecord.Tables(0).Rows.Count > 1 Then Return False 'dataset has more than one record

					' InvoiceNo is assigned without ToString, so a line whose header is missing
					' (NULL through the LEFT JOIN) throws here and the method returns False.
					' CustName goes through ToString, so a NULL customer name becomes "".
					sCode = dtsRecord.Tables(0).Rows(0).Item("InvoiceNo")
					sDescription = dtsRecord.Tables(0).Rows(0).Item("CustName").ToString

					' lID is overwritten with the found row's ID, so a search by code also hands
					' the matching line's ID back to the caller.
					lID = dtsRecord.Tables(0).Rows(0).Item("ID")
					Return True
			End Select
		Catch ex As Exception
			chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return False
	End Function

	''' <summary>
	''' Create Insert script for record in FMS_InvoiceLines
	''' </summary>
	''' <param name="typFMS_InvoiceLines">The record to insert.</param>
	''' <param name="typConnection">The connection variables.</param>
	''' <param name="sInvHeaderAutoID">(optional) The InvoiceHeader auto number id field, used in place of the record's InvoiceHeaderID.</param>
	''' <returns>The Insert script.</returns>
	Public Shared Function GetSQL_Insert_FMS_InvoiceLines(ByVal typFMS_InvoiceLines As cls_FMS_InvoiceLines, ByVal typConnection As IConnectionVars, Optional ByVal sInvHeaderAutoID As String = "") As String
		' The column list is InvoiceHeaderID followed by GetSQL_TableFields, and the VALUES below
		' must follow that exact order: Qty, Amount, LineID, Notes, TextField1-15, NumField1-10,
		' FlagField1-3, DateField1-2. ID is not listed, so the database supplies it. Adding a
		' column means changing GetSQL_TableFields, this VALUES list, both update builders and
		' Populate_FMS_InvoiceLines together.
		Dim strSQL As String = ""

		Try

			With typFMS_InvoiceLines
				strSQL = " INSERT INTO [FMS_InvoiceLines] "
				strSQL += " ( "
				strSQL += "  [InvoiceHeaderID] " & vbNewLine
				strSQL += "  ," & GetSQL_TableFields(typConnection)
				strSQL += " ) "
				strSQL += " VALUES "
				strSQL += " ( "
				' A non-empty sInvHeaderAutoID is written into the statement as given, without
				' quoting, so it can be any SQL expression the surrounding script defines. An
				' empty string falls back to the record's InvoiceHeaderID.
				If sInvHeaderAutoID <> "" Then
					strSQL += "  " & sInvHeaderAutoID
				Else
					strSQL += "  " & .InvoiceHeaderID
				End If
				' Invariant culture keeps "." as the decimal separator. For example, a Qty of 12.5
				' is written as 12.5, whereas a comma culture would give 12,5, which the VALUES
				' list would read as two separate values and push every later column out of
				' position.
				strSQL += ", " & .Qty.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL += ", " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL += ", " & .LineID
				' Text goes through the connector's Str2SQL and dates through Date2SQL, which turn
				' the property values into SQL literals for this statement.
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField1)
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField2)
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField3)
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField4)
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField5)
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField6)
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField7)
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField8)
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField9)
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField10)
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField11)
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField12)
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField13)
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField14)
				strSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField15)
				strSQL += ", " & .NumField1
				strSQL += ", " & .NumField2.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL += ", " & .NumField3.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL += ", " & .NumField4.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL += ", " & .NumField5.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL += ", " & .NumField6.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL += ", " & .NumField7.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL += ", " & .NumField8.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL += ", " & .NumField9.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL += ", " & .NumField10.ToString(System.Globalization.CultureInfo.InvariantCulture)
				strSQL += ", " & .FlagField1
				strSQL += ", " & .FlagField2
				strSQL += ", " & .FlagField3
				strSQL += ", " & typConnection.dbcConnector.Date2SQL(.DateField1)
				strSQL += ", " & typConnection.dbcConnector.Date2SQL(.DateField2)
				strSQL += " ) "
			End With

		Catch ex As Exception
			' On failure the caller gets an EXEC LogCriticalError statement naming this method
			' instead of an INSERT. Whoever executes the returned text runs that procedure, and no
			' line is inserted.
			strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return strSQL
	End Function

	''' <summary>
	''' Create Update script for record in FMS_InvoiceLines
	''' </summary>
	''' <param name="typFMS_InvoiceLines">The record to update.</param>
	''' <param name="typConnection">The connection variables.</param>
	''' <returns>The Update script.</returns>
	Public Shared Function GetSQL_Update_FMS_InvoiceLines(ByVal typFMS_InvoiceLines As cls_FMS_InvoiceLines, ByVal typConnection As IConnectionVars) As String
		' Writes InvoiceHeaderID and every column from GetSQL_TableFields, choosing the row by ID
		' alone. Every listed column is rewritten from the object, so any field the caller did not
		' load or set overwrites the stored value. An ID that matches no row changes nothing.
		Dim strSQL As String = ""

		Try
			With typFMS_InvoiceLines
				strSQL = " UPDATE [FMS_InvoiceLines] "
				strSQL += " SET "
				strSQL += " [InvoiceHeaderID] = " & .InvoiceHeaderID & ", "
				strSQL += " [Qty] = " & .Qty & ", "
				strSQL += " [Amount] = " & .Amount & ", "
				strSQL += " [LineID] = " & .LineID & ", "
				strSQL += " [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", "
				strSQL += " [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1) & ", "
				strSQL += " [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2) & ", "
				strSQL += " [TextField3] = " & typConnection.dbcConnector.Str2SQL(.TextField3) & ", "
				strSQL += " [TextField4] = " & typConnection.dbcConnector.Str2SQL(.TextField4) & ", "
				strSQL += " [TextField5] = " & typConnection.dbcConnector.Str2SQL(.TextField5) & ", "
				strSQL += " [TextField6] = " & typConnection.dbcConnector.Str2SQL(.TextField6) & ", "
				strSQL += " [TextField7] = " & typConnection.dbcConnector.Str2SQL(.TextField7) & ", "
				strSQL += " [TextField8] = " & typConnection.dbcConnector.Str2SQL(.TextField8) & ", "
				strSQL += " [TextField9] = " & typConnection.dbcConnector.Str2SQL(.TextField9) & ", "
				strSQL += " [TextField10] = " & typConnection.dbcConnector.Str2SQL(.TextField10) & ", "
				strSQL += " [TextField11] = " & typConnection.dbcConnector.Str2SQL(.TextField11) & ", "
				strSQL += " [TextField12] = " & typConnection.dbcConnector.Str2SQL(.TextField12) & ", "
				strSQL += " [TextField13] = " & typConnection.dbcConnector.Str2SQL(.TextField13) & ", "
				strSQL += " [TextField14] = " & typConnection.dbcConnector.Str2SQL(.TextField14) & ", "
				strSQL += " [TextField15] = " & typConnection.dbcConnector.Str2SQL(.TextField15) & ", "
				strSQL += " [NumField1] = " & .NumField1 & ", "
				strSQL += " [NumField2] = " & .NumField2 & ", "
				strSQL += " [NumField3] = " & .NumField3 & ", "
				strSQL += " [NumField4] = " & .NumField4 & ", "
				strSQL += " [NumField5] = " & .NumField5 & ", "
				strSQL += " [NumField6] = " & .NumField6 & ", "
				strSQL += " [NumField7] = " & .NumField7 & ", "
				strSQL += " [NumField8] = " & .NumField8 & ", "
				strSQL += " [NumField9] = " & .NumField9 & ", "
				strSQL += " [NumField10] = " & .NumField10 & ", "
				strSQL += " [FlagField1] = " & .FlagField1 & ", "
				strSQL += " [FlagField2] = " & .FlagField2 & ", "
				strSQL += " [FlagField3] = " & .FlagField3 & ", "
				strSQL += " [DateField1] = " & typConnection.dbcConnector.Date2SQL(.DateField1) & ", "
				' The last assignment ends with a space instead of a comma because the WHERE
				' clause follows directly.
				strSQL += " [DateField2] = " & typConnection.dbcConnector.Date2SQL(.DateField2) & " "
				strSQL += " WHERE "
				strSQL += " [ID] "
				strSQL += " = "
				' ID is appended last, so the statement reads "... WHERE [ID] = 42" for a record
				' whose ID is 42.
				strSQL &= .ID
			End With

		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return strSQL
	End Function

	''' <summary>
	''' Create Update script for record in FMS_InvoiceLines Non ML Version
	''' </summary>
	''' <param name="typFMS_InvoiceLines">The record to update.</param>
	''' <param name="typConnection">The connection variables.</param>
	''' <returns>The Update script.</returns>
	Public Shared Function GetSQL_Update_FMS_InvoiceLines_NonML(ByVal typFMS_InvoiceLines As cls_FMS_InvoiceLines, ByVal typConnection As IConnectionVars) As String
		' Same statement as GetSQL_Update_FMS_InvoiceLines, but Notes and TextField1 to
		' TextField15 are left out. Running it keeps the stored text of those columns and rewrites
		' only the numeric, flag, date and key fields.
		Dim strSQL As String = ""

		Try
			With typFMS_InvoiceLines
				strSQL = " UPDATE [FMS_InvoiceLines] "
				strSQL += " SET "
				strSQL += " [InvoiceHeaderID] = " & .InvoiceHeaderID & ", "
				strSQL += " [Qty] = " & .Qty & ", "
				strSQL += " [Amount] = " & .Amount & ", "
				strSQL += " [LineID] = " & .LineID & ", "
				strSQL += " [NumField1] = " & .NumField1 & ", "
				strSQL += " [NumField2] = " & .NumField2 & ", "
				strSQL += " [NumField3] = " & .NumField3 & ", "
				strSQL += " [NumField4] = " & .NumField4 & ", "
				strSQL += " [NumField5] = " & .NumField5 & ", "
				strSQL += " [NumField6] = " & .NumField6 & ", "
				strSQL += " [NumField7] = " & .NumField7 & ", "
				strSQL += " [NumField8] = " & .NumField8 & ", "
				strSQL += " [NumField9] = " & .NumField9 & ", "
				strSQL += " [NumField10] = " & .NumField10 & ", "
				strSQL += " [FlagField1] = " & .FlagField1 & ", "
				strSQL += " [FlagField2] = " & .FlagField2 & ", "
				strSQL += " [FlagField3] = " & .FlagField3 & ", "
				strSQL += " [DateField1] = " & typConnection.dbcConnector.Date2SQL(.DateField1) & ", "
				strSQL += " [DateField2] = " & typConnection.dbcConnector.Date2SQL(.DateField2) & " "
				strSQL += " WHERE "
				strSQL += " [ID] "
				strSQL += " = "
				strSQL &= .ID
			End With

		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return strSQL
	End Function

	''' <summary>
	''' Create Delete script for record in FMS_InvoiceLines
	''' </summary>
	''' <param name="typFMS_InvoiceLines">The record to delete.</param>
	''' <param name="typConnection">The connection variables.</param>
	''' <returns>The Delete script.</returns>
	Public Shared Function GetSQL_Delete_FMS_InvoiceLines(ByVal typFMS_InvoiceLines As cls_FMS_InvoiceLines,
														 ByVal typConnection As IConnectionVars) As String
		' Removes exactly the row whose ID equals the record's ID. Only the ID is read from the
		' object, so the other fields may hold anything.
		Dim strSQL As String = ""

		Try
			strSQL = " DELETE [FMS_InvoiceLines] "
			strSQL += " WHERE "
			strSQL += " [ID] = " & typFMS_InvoiceLines.ID
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return strSQL
	End Function

	''' <summary>
	''' Create Delete script for an Invoice's InvoiceLines
	''' </summary>
	''' <param name="lInvoiceHeaderID">The ID of the invoice header.</param>
	''' <param name="typConnection">The connection variables.</param>
	''' <returns>The Delete script.</returns>
	Public Shared Function GetSQL_Delete_FMS_InvoiceLines(ByVal lInvoiceHeaderID As Long, ByVal typConnection As IConnectionVars) As String
		' This overload removes every line of one invoice by matching InvoiceHeaderID, rather than
		' a single line by ID. A header with no lines yields a statement that deletes nothing.
		Dim strSQL As String = ""

		Try
			strSQL = " DELETE [FMS_InvoiceLines] " & vbNewLine
			strSQL += " WHERE " & vbNewLine
			strSQL += " [InvoiceHeaderID] = " & lInvoiceHeaderID & vbNewLine
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return strSQL
	End Function

	''' <summary>
	''' Create Select script for records in FMS_InvoiceLines
	''' </summary>
	''' <param name="typConnection">The connection variables.</param>
	''' <param name="sCondition">(optional) The condition appended to the script.</param>
	''' <returns>The Select script.</returns>
	Public Shared Function GetSQL_FMS_InvoiceLines(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
		' Selects ID, InvoiceHeaderID and the shared field list, which are the names
		' Populate_FMS_InvoiceLines reads. sCondition is appended directly after the FROM clause,
		' so it must begin with a space and its own keyword, such as " WHERE [ID] = 5". The empty
		' default selects every row.
		Dim strSQL As String = ""

		Try
			strSQL = " SELECT "
			strSQL += "  [ID] "
			strSQL += ", [InvoiceHeaderID] " & vbNewLine
			' The comma is added here because GetSQL_TableFields starts without one. That same
			' list starts the insert's column list after InvoiceHeaderID.
			strSQL += ", " & GetSQL_TableFields(typConnection)
			strSQL += " FROM [FMS_InvoiceLines] "
			strSQL += sCondition

		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return strSQL
	End Function

	''' <summary>
	''' Create Select script of table fields for records in FMS_InvoiceLines
	''' </summary>
	''' <param name="typConnection">The connection variables.</param>
	''' <returns>The list of table fields.</returns>
	Public Shared Function GetSQL_TableFields(ByVal typConnection As IConnectionVars) As String
		' Returns the column names shared by the SELECT and INSERT builders, one per line. The
		' first entry carries no leading comma, so callers must add one when a column comes before
		' it. Its order must stay the same as the insert builder's VALUES list.
		Dim strSQL As String = ""

		Try
			strSQL += "  [Qty] " & vbNewLine
			strSQL += ", [Amount] " & vbNewLine
			strSQL += ", [LineID] " & vbNewLine
			strSQL += ", [Notes] " & vbNewLine
			strSQL += ", [TextField1] " & vbNewLine
			strSQL += ", [TextField2] " & vbNewLine
			strSQL += ", [TextField3] " & vbNewLine
			strSQL += ", [TextField4] " & vbNewLine
			strSQL += ", [TextField5] " & vbNewLine
			strSQL += ", [TextField6] " & vbNewLine
			strSQL += ", [TextField7] " & vbNewLine
			strSQL += ", [TextField8] " & vbNewLine
			strSQL += ", [TextField9] " & vbNewLine
			strSQL += ", [TextField10] " & vbNewLine
			strSQL += ", [TextField11] " & vbNewLine
			strSQL += ", [TextField12] " & vbNewLine
			strSQL += ", [TextField13] " & vbNewLine
			strSQL += ", [TextField14] " & vbNewLine
			strSQL += ", [TextField15] " & vbNewLine
			strSQL += ", [NumField1] " & vbNewLine
			strSQL += ", [NumField2] " & vbNewLine
			strSQL += ", [NumField3] " & vbNewLine
			strSQL += ", [NumField4] " & vbNewLine
			strSQL += ", [NumField5] " & vbNewLine
			strSQL += ", [NumField6] " & vbNewLine
			strSQL += ", [NumField7] " & vbNewLine
			strSQL += ", [NumField8] " & vbNewLine
			strSQL += ", [NumField9] " & vbNewLine
			strSQL += ", [NumField10] " & vbNewLine
			strSQL += ", [FlagField1] " & vbNewLine
			strSQL += ", [FlagField2] " & vbNewLine
			strSQL += ", [FlagField3] " & vbNewLine
			strSQL += ", [DateField1] " & vbNewLine
			strSQL += ", [DateField2] " & vbNewLine

		Catch ex As Exception
			' Returning the logging statement here also corrupts whichever SELECT or INSERT embeds
			' this text, so the caller's statement no longer has a valid shape.
			strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return strSQL
	End Function


	''' <summary>
	''' Select record from FMS_InvoiceLines
	''' </summary>
	''' <param name="lFMS_InvoiceLinesID">The ID of the record.</param>
	''' <param name="typConnection">The connection variables.</param>
	Public Shared Function GetFMS_InvoiceLines(ByVal lFMS_InvoiceLinesID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceLines
		' Delegates to the search-clause overload with a WHERE on ID. When no row matches, the
		' result is a new default object rather than Nothing.
		Dim typFMS_InvoiceLines As New cls_FMS_InvoiceLines

		Try
			typFMS_InvoiceLines = GetFMS_InvoiceLines(" WHERE [ID] = " & lFMS_InvoiceLinesID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return typFMS_InvoiceLines
	End Function

	''' <summary>
	''' Select records of an invoice from FMS_InvoiceLines, together with their sublines
	''' </summary>
	''' <param name="lInvoiceHeaderID">The ID of the invoice header.</param>
	''' <param name="typConnection">The connection variables.</param>
	Public Shared Function GetInvoiceLines(ByVal lInvoiceHeaderID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceLines()
		' Returns the invoice's lines ordered by ID, each with its sublines loaded. The result is
		' an empty array, never Nothing, when the invoice has no lines or the query fails.
		Dim typInvoiceLines() As cls_FMS_InvoiceLines = {}

		Try
			Dim strSQL As String = ""

			strSQL = GetSQL_FMS_InvoiceLines(typConnection, " WHERE [InvoiceHeaderID] = " & lInvoiceHeaderID)
			strSQL += " ORDER by ID "

			Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			' Errors and empty results both leave the empty array. The only difference is that an
			' error is also reported to the handler.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.ErrorState : typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical) 'Error
				Case TrueFalseErrorType.TrueState 'Dataset is empty
				Case TrueFalseErrorType.FalseState
					For x As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
						' ReDim Preserve to the current Length grows the array by one slot, so
						' Length - 1 is always the newly added slot. This copies the array once
						' per row.
						ReDim Preserve typInvoiceLines(typInvoiceLines.Length)
						typInvoiceLines(typInvoiceLines.Length - 1) = Populate_FMS_InvoiceLines(dtsDataset, typConnection, x)
						With typInvoiceLines(typInvoiceLines.Length - 1)
							' Each line triggers its own subline query keyed by the line's ID. For
							' example, an invoice with 4 lines costs 1 + 4 queries. An exception
							' here returns the lines filled so far.
							.InvoiceSublines = InvoiceSubline.GetInvoiceSubLines(.ID, typConnection)
						End With
					Next
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return typInvoiceLines
	End Function

	''' <summary>
	''' Get Invoice Lines but do NOT get sublines as well
	''' </summary>
	''' <param name="lInvoiceHeaderID">The ID of the invoice header.</param>
	''' <param name="typConnection">The connection variables.</param>
	Public Shared Function GetInvoiceLinesWithoutSublines(ByVal lInvoiceHeaderID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceLines()
		' Same query and ordering as GetInvoiceLines, but InvoiceSublines is left at whatever a
		' new cls_FMS_InvoiceLines holds. Callers that need sublines must use GetInvoiceLines
		' instead.
		Dim arrInvoiceLines() As cls_FMS_InvoiceLines = {}

		Try
			Dim strSQL As String = ""
			Dim dtsDataset As DataSet
			Dim lstInvoiceLines As List(Of cls_FMS_InvoiceLines) = New List(Of cls_FMS_InvoiceLines)

			strSQL = GetSQL_FMS_InvoiceLines(typConnection, " WHERE [InvoiceHeaderID] = " & lInvoiceHeaderID)
			strSQL += " ORDER by ID "

			dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.ErrorState : typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical) 'Error
				Case TrueFalseErrorType.TrueState 'Dataset is empty
				Case TrueFalseErrorType.FalseState

					For x As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
						' A List collects the rows instead of resizing an array once per row.
						lstInvoiceLines.Add(Populate_FMS_InvoiceLines(dtsDataset, typConnection, x))
					Next

					' The result is assigned only after every row has been read. An exception
					' during the loop therefore leaves the empty array as the result, not a
					' partial list.
					arrInvoiceLines = lstInvoiceLines.ToArray
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return arrInvoiceLines
	End Function


	''' <summary>
	''' Select record from FMS_InvoiceLines
	''' </summary>
	''' <param name="sSearchClause">The search clause appended to the script.</param>
	''' <param name="typConnection">The connection variables.</param>
	Public Shared Function GetFMS_InvoiceLines(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceLines
		' Reads only the first row of the result, because Populate_FMS_InvoiceLines is called with
		' its default lRow of 0. If sSearchClause matches several rows, the one that comes back
		' first is returned.
		Dim typFMS_InvoiceLines As New cls_FMS_InvoiceLines

		Try
			Dim strSQL As String = ""

			strSQL = GetSQL_FMS_InvoiceLines(typConnection, sSearchClause)
			' The dataset goes straight to Populate_FMS_InvoiceLines, which handles the empty and
			' error cases itself. Both of those cases come back as a default object.
			typFMS_InvoiceLines = Populate_FMS_InvoiceLines(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try

		Return typFMS_InvoiceLines
	End Function

End Class
