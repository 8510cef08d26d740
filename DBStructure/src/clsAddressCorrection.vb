' Reads, validates, saves, deletes and applies address-correction rules stored in the
' AddressCorrection table, moving each record between a cls_AddressCorrection and hand-built SQL
' text. GetSQL_AddressCorrection is the single SELECT that every read path extends with its own
' WHERE clause, and Populate_AddressCorrection maps that query's columns, including the
' Param-joined state and country fix codes, onto the object. Writes build their statement with the
' GetSQL_ insert or update builders and run it through BeginTransaction, ExecTransaction and
' CommitTransaction on the shared dbcConnector, rolling back when any step fails.
' QuickSaveAddressCorrectionRule chains validation, a duplicate lookup and then an insert or
' update, while Apply_AddressCorrection merges every matching rule into one set of fixes for an
' incoming address. Failures go to chlHandler.Err_Handler instead of being thrown, so callers only
' see a default object, False or 0.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsAddressCorrection

#Region "DAL functions"

	''' <summary>
	''' Copies one row of the first table into a new object. When the dataset is empty or in error,
	''' the object comes back as freshly constructed, so the return value alone does not distinguish
	''' "not found" from failure. The column names are the ones produced by
	''' GetSQL_AddressCorrection, so the dataset must come from that query or one with the same
	''' columns.
	''' </summary>
	Public Shared Function Populate_AddressCorrection(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_AddressCorrection

		Dim typAddressCorrection As New cls_AddressCorrection

		Try
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.FALSE_

					' iRow defaults to 0, so callers get the first matching row; an iRow past the
					' last row throws and is reported by the Catch below.
					Dim dtrRow As DataRow = dtsDataset.Tables(0).Rows(iRow)

					typAddressCorrection.ID = CLng(dtrRow.Item("ID"))
					typAddressCorrection.Name = dtrRow.Item("Name").ToString
					typAddressCorrection.Address = dtrRow.Item("Address").ToString
					typAddressCorrection.Suburb = dtrRow.Item("Suburb").ToString
					typAddressCorrection.PostCode = dtrRow.Item("PostCode").ToString()
					typAddressCorrection.StateCode = dtrRow.Item("StateCode").ToString
					typAddressCorrection.CountryCode = dtrRow.Item("CountryCode").ToString
					typAddressCorrection.NameFix = dtrRow.Item("NameFix").ToString
					typAddressCorrection.AddressFix = dtrRow.Item("AddressFix").ToString
					typAddressCorrection.SuburbFix = dtrRow.Item("SuburbFix").ToString
					typAddressCorrection.PostCodeFix = dtrRow.Item("PostCodeFix").ToString
					' StateIDFix and CountryIDFix are converted without a DBNull check, so these
					' columns are expected to hold a number; LastUpdated is the only column
					' allowed to be null here.
					typAddressCorrection.StateIDFix = CLng(dtrRow.Item("StateIDFix"))
					typAddressCorrection.CountryIDFix = CLng(dtrRow.Item("CountryIDFix"))

					If Not IsDBNull(dtrRow.Item("LastUpdated")) Then typAddressCorrection.LastUpdated = CDate(dtrRow.Item("LastUpdated"))

					typAddressCorrection.Active = CInt(dtrRow.Item("Active"))
					' These underscore fields come from the isnull(..., '') aliases, so they are
					' empty strings rather than DBNull when the Param join finds no row.
					typAddressCorrection._StateFixCode = CStr(dtrRow.Item("_StateFixCode"))
					typAddressCorrection._StateFixDescription = CStr(dtrRow.Item("_StateFixDescription"))
					typAddressCorrection._CountryFixCode = CStr(dtrRow.Item("_CountryFixCode"))
					typAddressCorrection._CountryFixDescription = CStr(dtrRow.Item("_CountryFixDescription"))

					dtrRow = Nothing
				Case TrueFalseErrorType.TRUE_
					'Do nothing
				Case TrueFalseErrorType.ERROR_
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typAddressCorrection

	End Function

	''' <summary>
	''' Overwrites every column of the row whose ID matches the object's ID, in its own transaction,
	''' and returns True only when both the statement and the commit succeed.
	''' </summary>
	Public Shared Function UpdateAddressCorrection(ByVal typAddressCorrection As cls_AddressCorrection, ByVal typConnection As IConnectionVars) As Boolean

		Dim bResult As Boolean = False

		Try
			Dim sSQL As String = ""

			' The transaction is opened before the SQL is built, so a failure in the builder or
			' the execute is followed by the Catch's rollback.
			typConnection.dbcConnector.BeginTransaction()

			sSQL = GetSQL_Update_AddressCorrection(typAddressCorrection, typConnection)
			bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

			If bResult Then
				' The commit result replaces bResult, so a failed commit is handled the same way
				' as a failed statement and is rolled back below.
				bResult = typConnection.dbcConnector.CommitTransaction()
			End If

			If bResult Then
				'Do nothing
			Else
				typConnection.dbcConnector.RollbackTransaction()
				' The connector's stored exception is left in place on this path; the insert and
				' quick-save paths clear it after reporting.
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult

	End Function

	''' <summary>
	''' Adds a new row in its own transaction; the generated ID is not read back, so
	''' typAddressCorrection.ID keeps whatever value it had before the call.
	''' </summary>
	Public Shared Function InsertAddressCorrection(ByVal typAddressCorrection As cls_AddressCorrection, ByVal typConnection As IConnectionVars) As Boolean

		Dim bResult As Boolean = False

		Try
			Dim sSQL As String = ""

			typConnection.dbcConnector.BeginTransaction()

			sSQL = GetSQL_Insert_AddressCorrection(typAddressCorrection, typConnection)
			bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

			If bResult Then
				bResult = typConnection.dbcConnector.CommitTransaction()
			End If

			If bResult Then
				'Do nothing
			Else
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				' Clearing the stored exception keeps a later GetErrorException call from
				' reporting this same failure again.
				typConnection.dbcConnector.ClearErrorException()
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult

	End Function

	''' <summary>
	''' Every check runs and any one of them can set bResult to False; nothing sets it back to True.
	''' A rule needs a Name, at least one of Address, Suburb or PostCode to match on, at least one
	''' fix, and must change at least one of name, address, suburb or postcode.
	''' </summary>
	Public Shared Function ValidateQuickSaveAddressCorrectionRule(ByVal typAddressCorrection As cls_AddressCorrection, ByVal typConnection As IConnectionVars) As Boolean

		Dim bResult As Boolean = True

		Try
			With typAddressCorrection
				If .Name = "" Then
					bResult = False
				End If

				If .Address = "" And .Suburb = "" And .PostCode = "" Then
					bResult = False
				End If

				' NameFix and StateIDFix are not counted here, so a rule whose only fix is a new
				' name or state fails this check.
				If .AddressFix = "" And .SuburbFix = "" And .PostCodeFix = "" And .CountryIDFix = 0 Then
					bResult = False
				End If

				' Example: Name "X" with NameFix "X", Address "1 A St" with AddressFix "1 A St",
				' and Suburb, SuburbFix, PostCode and PostCodeFix all empty gives four equal
				' pairs, so the rule is rejected as changing nothing.
				If .Name = .NameFix And .Address = .AddressFix And .Suburb = .SuburbFix And .PostCode = .PostCodeFix Then
					bResult = False
				End If
			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			bResult = False
		End Try

		Return bResult

	End Function

	''' <summary>
	''' Saves a rule without the caller choosing insert or update. If a rule with the same six match
	''' fields already exists, that row is overwritten; otherwise a new row is added.
	''' </summary>
	Public Shared Function QuickSaveAddressCorrectionRule(ByVal typAddressCorrection As cls_AddressCorrection, ByVal typConnection As IConnectionVars) As Boolean

		Dim bResult As Boolean = False
		Dim lAddressCorrectionID As Long = 0

		Try
			Dim sSQL As String = ""

			' Returning here, inside the Try but before BeginTransaction, means a validation
			' failure needs no rollback and reports no error.
			If Not ValidateQuickSaveAddressCorrectionRule(typAddressCorrection, typConnection) Then Return False

			' The lookup excludes the object's own ID; a new object with ID 0 therefore compares
			' against every stored rule.
			lAddressCorrectionID = isExist_AddressCorrection(typAddressCorrection, typConnection)

			typConnection.dbcConnector.BeginTransaction()
			If lAddressCorrectionID > 0 Then
				' This changes the caller's object, so after a save that matched an existing rule
				' the caller's ID refers to that row.
				typAddressCorrection.ID = lAddressCorrectionID
				sSQL = GetSQL_Update_AddressCorrection(typAddressCorrection, typConnection)
			Else
				sSQL = GetSQL_Insert_AddressCorrection(typAddressCorrection, typConnection)
			End If
			bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

			If bResult Then
				bResult = typConnection.dbcConnector.CommitTransaction()
			End If

			If bResult Then
				'Do nothing
			Else
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult

	End Function

	''' <summary>
	''' Builds the INSERT text. The column list and the VALUES list must stay in the same order. ID
	''' is not in the column list, and LastUpdated is always the server's getdate(), whatever the
	''' object holds.
	''' </summary>
	Public Shared Function GetSQL_Insert_AddressCorrection(ByVal typAddressCorrection As cls_AddressCorrection, ByVal typConnection As IConnectionVars) As String

		Dim sGetSQL As String = ""

		Try
			With typAddressCorrection

				sGetSQL += " INSERT INTO [AddressCorrection] "
				sGetSQL += " ( "
				sGetSQL += "  [Name] "
				sGetSQL += ", [Address] "
				sGetSQL += ", [Suburb] "
				sGetSQL += ", [PostCode] "
				sGetSQL += ", [StateCode] "
				sGetSQL += ", [CountryCode] "
				sGetSQL += ", [NameFix] "
				sGetSQL += ", [AddressFix] "
				sGetSQL += ", [SuburbFix] "
				sGetSQL += ", [PostCodeFix] "
				sGetSQL += ", [StateIDFix] "
				sGetSQL += ", [CountryIDFix] "
				sGetSQL += ", [LastUpdated] "
				sGetSQL += ", [Active] "
				sGetSQL += " ) "

				sGetSQL += " VALUES "
				sGetSQL += " ( "
				sGetSQL += "  " + typConnection.dbcConnector.Str2SQL(.Name)
				sGetSQL += ", " + typConnection.dbcConnector.Str2SQL(.Address)
				sGetSQL += ", " + typConnection.dbcConnector.Str2SQL(.Suburb)
				sGetSQL += ", " + typConnection.dbcConnector.Str2SQL(.PostCode)
				sGetSQL += ", " + typConnection.dbcConnector.Str2SQL(.StateCode)
				sGetSQL += ", " + typConnection.dbcConnector.Str2SQL(.CountryCode)
				sGetSQL += ", " + typConnection.dbcConnector.Str2SQL(.NameFix)
				sGetSQL += ", " + typConnection.dbcConnector.Str2SQL(.AddressFix)
				sGetSQL += ", " + typConnection.dbcConnector.Str2SQL(.SuburbFix)
				sGetSQL += ", " + typConnection.dbcConnector.Str2SQL(.PostCodeFix)
				' The numeric ids are appended as literals without Str2SQL, e.g. StateIDFix 12
				' adds ", 12".
				sGetSQL += ", " & .StateIDFix
				sGetSQL += ", " & .CountryIDFix
				sGetSQL += ", getdate() "
				sGetSQL += ", " & CInt(.Active)

				sGetSQL += " ) "
			End With

		Catch ex As Exception
			' When building fails, the returned text is a LogCriticalError call naming this
			' method, so the caller's ExecTransaction runs that instead of a half-built statement.
			sGetSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sGetSQL

	End Function

	''' <summary>
	''' Builds an UPDATE that overwrites every column from the object and stamps LastUpdated with
	''' getdate().
	''' </summary>
	Public Shared Function GetSQL_Update_AddressCorrection(ByVal typAddressCorrection As cls_AddressCorrection, ByVal typConnection As IConnectionVars) As String

		Dim sGetSQL As String = ""

		Try
			With typAddressCorrection

				sGetSQL = " UPDATE [AddressCorrection] "
				sGetSQL += " SET "
				sGetSQL += "  [Name] = " + typConnection.dbcConnector.Str2SQL(.Name)
				sGetSQL += ", [Address] = " + typConnection.dbcConnector.Str2SQL(.Address)
				sGetSQL += ", [Suburb] = " + typConnection.dbcConnector.Str2SQL(.Suburb)
				sGetSQL += ", [PostCode] = " + typConnection.dbcConnector.Str2SQL(.PostCode)
				sGetSQL += ", [StateCode] = " + typConnection.dbcConnector.Str2SQL(.StateCode)
				sGetSQL += ", [CountryCode] = " + typConnection.dbcConnector.Str2SQL(.CountryCode)
				sGetSQL += ", [NameFix] = " + typConnection.dbcConnector.Str2SQL(.NameFix)
				sGetSQL += ", [AddressFix] = " + typConnection.dbcConnector.Str2SQL(.AddressFix)
				sGetSQL += ", [SuburbFix] = " + typConnection.dbcConnector.Str2SQL(.SuburbFix)
				sGetSQL += ", [PostCodeFix] = " + typConnection.dbcConnector.Str2SQL(.PostCodeFix)
				sGetSQL += ", [StateIDFix] = " & .StateIDFix
				sGetSQL += ", [CountryIDFix] = " & .CountryIDFix
				sGetSQL += ", [LastUpdated] = getdate() "
				sGetSQL += ", [Active] = " & CInt(.Active)
				sGetSQL += " WHERE "
				sGetSQL += " [ID] "
				sGetSQL += " = "
				' The WHERE uses only .ID, so the object must carry the ID of the row to
				' overwrite; an ID that matches no row changes nothing.
				sGetSQL += CStr(.ID)

			End With
		Catch ex As Exception
			sGetSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sGetSQL

	End Function

	''' <summary>
	''' Builds DELETE text keyed only on the object's ID; Delete_AddressCorrection below builds its
	''' own statement from an ID instead of calling this.
	''' </summary>
	Public Shared Function GetSQL_Delete_AddressCorrection(ByVal typAddressCorrection As cls_AddressCorrection, ByVal typConnection As IConnectionVars) As String

		Dim sSQL As String = ""

		Try
			sSQL = " DELETE [AddressCorrection] "
			sSQL += " WHERE "
			sSQL += " [ID] = " & typAddressCorrection.ID
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' The base query for every read. sCondition is appended verbatim after the joins, so it must
	''' begin with a space and a keyword such as " WHERE ..."; Apply_AddressCorrection also appends
	''' an ORDER BY through it.
	''' </summary>
	Public Shared Function GetSQL_AddressCorrection(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

		Dim sSQL As String = ""

		Try
			sSQL = " SELECT "
			sSQL += "  ADR.ID "
			sSQL += ", ADR.Name "
			sSQL += ", ADR.[Address] "
			sSQL += ", ADR.[Suburb] "
			sSQL += ", ADR.[PostCode] "
			sSQL += ", ADR.[StateCode] "
			sSQL += ", ADR.[CountryCode] "
			sSQL += ", ADR.[NameFix] "
			sSQL += ", ADR.[AddressFix] "
			sSQL += ", ADR.[SuburbFix] "
			sSQL += ", ADR.[PostCodeFix] "
			sSQL += ", ADR.[StateIDFix] "
			sSQL += ", ADR.[CountryIDFix] "
			sSQL += ", ADR.[LastUpdated] "
			sSQL += ", ADR.[Active] "
			sSQL += ", isnull(StateFix.Code, '') as _StateFixCode"
			sSQL += ", isnull(StateFix.Description, '') as _StateFixDescription"
			sSQL += ", isnull(CountryFix.Code, '') as _CountryFixCode"
			sSQL += ", isnull(CountryFix.Description, '') as _CountryFixDescription"

			sSQL += " FROM [AddressCorrection] as ADR "
			' Left joins keep rules whose StateIDFix or CountryIDFix has no Param row; the isnull
			' aliases above turn the missing codes into empty strings.
			sSQL += " left join Param as StateFix on StateFix.ID = ADR.StateIDFix "
			sSQL += " left join Param as CountryFix on CountryFix.ID = ADR.CountryIDFix"
			sSQL += sCondition

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Wraps the ID in " WHERE ADR.ID = n" and delegates to the clause overload; an unknown ID
	''' yields a default object.
	''' </summary>
	Public Shared Function GetAddressCorrection(ByVal lAddressCorrectionID As Long, ByVal typConnection As IConnectionVars) As cls_AddressCorrection

		Dim typAddressCorrection As New cls_AddressCorrection

		Try

			typAddressCorrection = GetAddressCorrection(" WHERE ADR.ID = " & lAddressCorrectionID, typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typAddressCorrection

	End Function

	''' <summary>
	''' sSearchClause is passed whole to GetSQL_AddressCorrection, so it must include its own WHERE.
	''' Only the first returned row is mapped.
	''' </summary>
	Public Shared Function GetAddressCorrection(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_AddressCorrection

		Dim typAddressCorrection As New cls_AddressCorrection

		Try
			Dim sGetSQL As String = ""

			sGetSQL = GetSQL_AddressCorrection(typConnection, sSearchClause)
			typAddressCorrection = Populate_AddressCorrection(typConnection.dbcConnector.GetDataSet(sGetSQL), typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typAddressCorrection

	End Function

	''' <summary>
	''' Returns the ID of another rule whose Name, Address, Suburb, PostCode, StateCode and
	''' CountryCode all equal the object's, or 0. A blank field is matched as '' and not as a
	''' wildcard. Example: ID 5 and Name "X", all else empty, gives " ADR.ID &lt;&gt; 5 AND Name =
	''' 'X' AND (Address = '') AND ..." with the remaining fields also '' .
	''' </summary>
	Public Shared Function isExist_AddressCorrection(ByVal typAddressCorrection As cls_AddressCorrection, ByVal typConnection As IConnectionVars) As Long

		Dim lResult As Long = 0
		Dim sWhereClause As String = ""

		Try
			Dim sSQL As String = ""

			With typAddressCorrection
				sWhereClause = ""
				' Excluding the object's own ID means a record loaded from the table does not
				' count as a duplicate of itself.
				sWhereClause += " ADR.ID <> " & typAddressCorrection.ID

				' The ID condition guarantees sWhereClause is non-empty from here on, so each of
				' these checks always adds an AND.
				If sWhereClause <> "" Then sWhereClause += " AND "
				' In VB string comparison Nothing equals "", so a Nothing Name takes the Else
				' branch and matches only blank names.
				If typAddressCorrection.Name > "" Then
					sWhereClause += " Name = " & typConnection.dbcConnector.Str2SQL(typAddressCorrection.Name)
				Else
					sWhereClause += " (Name = '') "
				End If

				If sWhereClause <> "" Then sWhereClause += " AND "
				If typAddressCorrection.Address > "" Then
					sWhereClause += " Address = " & typConnection.dbcConnector.Str2SQL(typAddressCorrection.Address)
				Else
					sWhereClause += " (Address = '') "
				End If

				If sWhereClause <> "" Then sWhereClause += " AND "
				If typAddressCorrection.Suburb.ToString > "" Then
					sWhereClause += " Suburb = " & typConnection.dbcConnector.Str2SQL(typAddressCorrection.Suburb)
				Else
					sWhereClause += " (Suburb = '')"
				End If

				If sWhereClause <> "" Then sWhereClause += " AND "
				If typAddressCorrection.PostCode.ToString > "" Then
					sWhereClause += " PostCode = " & typConnection.dbcConnector.Str2SQL(typAddressCorrection.PostCode)
				Else
					sWhereClause += " (PostCode = '')"
				End If

				If sWhereClause <> "" Then sWhereClause += " AND "
				If typAddressCorrection.StateCode.ToString > "" Then
					sWhereClause += " StateCode = " & typConnection.dbcConnector.Str2SQL(typAddressCorrection.StateCode)
				Else
					sWhereClause += " (StateCode = '') "
				End If

				If sWhereClause <> "" Then sWhereClause += " AND "
				If typAddressCorrection.CountryCode > "" Then
					sWhereClause += " CountryCode = " & typConnection.dbcConnector.Str2SQL(typAddressCorrection.CountryCode)
				Else
					sWhereClause += " (CountryCode = '') "
				End If
			End With

			sSQL = GetSQL_AddressCorrection(typConnection, " WHERE " & sWhereClause)

			clsCommonFunctions.DebugWriteline("clsAddressCorrection(312)" & sSQL)

			Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.ERROR_
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					lResult = 0

				Case TrueFalseErrorType.FALSE_
					' With several matches only the first row's ID is returned; the query has no
					' ORDER BY, so which row comes first is not fixed.
					lResult = CLng(dtsDataset.Tables(0).Rows(0)("ID"))

				Case TrueFalseErrorType.TRUE_
					lResult = 0
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return lResult

	End Function

	''' <summary>
	''' Runs a single DELETE outside any transaction and returns the result of ExecSQL.
	''' </summary>
	Public Shared Function Delete_AddressCorrection(ByVal lID As Long, ByVal typConnection As IConnectionVars) As Boolean

		Dim bResult As Boolean = False
		Try

			Dim sSQL As String = ""

			sSQL = "DELETE from AddressCorrection WHERE ID = " & lID
			bResult = typConnection.dbcConnector.ExecSQL(sSQL)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult

	End Function

	''' <summary>
	''' Works out the fixes for one address. The passed object's fix fields are cleared and refilled
	''' in place, and the same object is returned. A stored rule matches when each of its six match
	''' fields either equals the object's value or is blank, so blank rule fields act as wildcards.
	''' When the object's own field is blank, only rules that are blank in that field match.
	''' </summary>
	Public Shared Function Apply_AddressCorrection(ByVal typAddressCorrection As cls_AddressCorrection, ByVal typConnection As IConnectionVars) As cls_AddressCorrection

		Dim sWhereClause As String = ""
		Dim sSQL As String = ""
		Dim sOrderClause As String = ""
		Dim dtsDataset As DataSet

		Try

			sSQL = ""
			sOrderClause = ""

			' Resetting first keeps fixes from an earlier call on the same object from surviving
			' when no rule matches now.
			typAddressCorrection.NameFix = ""
			typAddressCorrection.AddressFix = ""
			typAddressCorrection.SuburbFix = ""
			typAddressCorrection.PostCodeFix = ""
			typAddressCorrection.StateIDFix = 0
			typAddressCorrection.CountryIDFix = 0
			typAddressCorrection._CountryFixCode = ""
			typAddressCorrection._CountryFixDescription = ""
			typAddressCorrection._StateFixCode = ""
			typAddressCorrection._StateFixDescription = ""

			With typAddressCorrection

				sWhereClause = ""

				If sWhereClause <> "" Then sWhereClause += " AND "
				If .Name > "" Then
					sWhereClause += " (Name = " & typConnection.dbcConnector.Str2SQL(.Name)
					sWhereClause += " OR Name = '') "
				Else
					sWhereClause += " (Name = '') "
				End If

				If sWhereClause <> "" Then sWhereClause += " AND "
				If .Address > "" Then
					sWhereClause += " ( Address = " & typConnection.dbcConnector.Str2SQL(.Address)
					sWhereClause += " OR Address = '') "
				Else
					sWhereClause += " (Address = '') "
				End If

				If sWhereClause <> "" Then sWhereClause += " AND "
				If .Suburb.ToString > "" Then
					sWhereClause += " (Suburb = " & typConnection.dbcConnector.Str2SQL(.Suburb)
					sWhereClause += " OR Suburb = '') "
				Else
					sWhereClause += " (Suburb = '')"
				End If

				If sWhereClause <> "" Then sWhereClause += " AND "
				If .PostCode.ToString > "" Then
					sWhereClause += " (PostCode = " & typConnection.dbcConnector.Str2SQL(.PostCode)
					sWhereClause += " OR PostCode = '') "
				Else
					sWhereClause += " (PostCode = '')"
				End If

				If sWhereClause <> "" Then sWhereClause += " AND "
				If .StateCode.ToString > "" Then
					sWhereClause += " (StateCode = " & typConnection.dbcConnector.Str2SQL(.StateCode)
					sWhereClause += " OR StateCode = '') "
				Else
					sWhereClause += " (StateCode = '') "
				End If

				If sWhereClause <> "" Then sWhereClause += " AND "
				If .CountryCode.ToString > "" Then
					sWhereClause += " (CountryCode = " & typConnection.dbcConnector.Str2SQL(.CountryCode)
					sWhereClause += " OR CountryCode = '') "
				Else
					sWhereClause += " (CountryCode = '') "
				End If

			End With

			' Despite its name, this holds both the WHERE and the ORDER BY, and is passed as one
			' condition to GetSQL_AddressCorrection.
			sOrderClause = " WHERE " & sWhereClause
			' Rows arrive in ascending match-field order. The loop below lets later rows overwrite
			' earlier ones, and in this order a blank value sorts before a filled one, so more
			' specific rules win. Example: rule A (Name '', Suburb 'Sth', SuburbFix 'South') and
			' rule B (Name 'X', Suburb 'Sth', SuburbFix 'Southside') both match Name 'X', Suburb
			' 'Sth'; A sorts first, so 'Southside' is kept.
			sOrderClause += " ORDER BY Name, Address, Suburb, PostCode, StateCode, CountryCode"

			sSQL = GetSQL_AddressCorrection(typConnection, sOrderClause)

			clsCommonFunctions.DebugWriteline("clsAddressCorrection(420)" & sSQL)

			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			' Only a non-empty result is read; an empty result or an error leaves the cleared fix
			' fields, and no error is reported.
			If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.FALSE_ Then

				For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows

					' Only non-empty fixes overwrite, so a later row with a blank fix does not
					' erase a value set by an earlier row.
					If dtrRow("NameFix") <> "" Then typAddressCorrection.NameFix = dtrRow("NameFix").ToString
					If dtrRow("AddressFix") <> "" Then typAddressCorrection.AddressFix = dtrRow("AddressFix").ToString
					If dtrRow("SuburbFix") <> "" Then typAddressCorrection.SuburbFix = dtrRow("SuburbFix").ToString
					If dtrRow("PostCodeFix") <> "" Then typAddressCorrection.PostCodeFix = dtrRow("PostCodeFix").ToString
					' The code and description are copied with the ID from the same row, so all
					' three always describe the same Param entry.
					If dtrRow("StateIDFix") <> 0 Then
						typAddressCorrection.StateIDFix = CLng(dtrRow("StateIDFix"))
						typAddressCorrection._StateFixCode = CStr(dtrRow("_StateFixCode"))
						typAddressCorrection._StateFixDescription = CStr(dtrRow("_StateFixDescription"))
					End If

					If dtrRow("CountryIDFix") <> 0 Then
						typAddressCorrection.CountryIDFix = CLng(dtrRow("CountryIDFix"))
						typAddressCorrection._CountryFixCode = CStr(dtrRow("_CountryFixCode"))
						typAddressCorrection._CountryFixDescription = CStr(dtrRow("_CountryFixDescription"))
					End If
				Next 'dtrRow
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typAddressCorrection

	End Function

#End Region 'DAL functions

End Class 'clsAddressCorrection
