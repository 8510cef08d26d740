' Stores and reads function-group records, their per-language text, and their links to user groups
' and functions, by building SQL Server statement text and running it through gdbcConnector.
' Insert and update first call IsFunctionGroupExist to stop a duplicate Code. They then append the
' GetSQL_* builders' output into one batch, which runs in a single BeginTransaction,
' ExecTransaction, CommitTransaction sequence and is rolled back on any failure. Reads join
' FunctionGroup with its FunctionGroup_ML row for glngLanguage.CurrentLanguageID, so translated
' text replaces base text where present. Errors are reported through gchlHandler and returned as
' False, an empty string, Nothing or TrueFalseErrorType.Error rather than thrown.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Module Mod_FunctionGroup
	''' <summary>
	''' In-memory copy of one FunctionGroup row, plus the IDs of functions and user groups to link
	''' on insert. ClearFunctionGroup resets the scalar fields and LoadFunctionGroupDetail fills
	''' them from a query row.
	''' </summary>
	Public Structure TB_FunctionGroup
		Dim ID As Long
		Dim Code As String
		Dim Description As String
		Dim Notes As String
		Dim Active As YesNoType
		Dim CreatedDateTime As DateTime
		Dim LastUpdatedDateTime As DateTime
		Dim IsWebGroup As YesNoType
		''' <summary>
		''' Carries the language for translated writes; UpdateFunctionGroup sets LanguageID to the
		''' current language before building FunctionGroup_ML statements.
		''' </summary>
		Dim ML As TB_FunctionGroup_ML
		''' <summary>
		''' InsertFunctionGroup reads both arrays from index 1 through UBound. An array left as
		''' Nothing makes UBound throw, which the Catch there turns into False.
		''' </summary>
		Dim FunctionID() As Long
		Dim UserGroupID() As Long
	End Structure

	Public Structure TB_FunctionGroup_ML
		Dim ID As Long
		Dim FunctionGroupID As Long
		Dim LanguageID As Long
	End Structure

	''' <summary>
	''' Search options shared by GetFunctionGroupDetail and IsFunctionGroupExist. SearchKey is text
	''' even for ID searches, where it is parsed with Val.
	''' </summary>
	Public Structure SearchFunctionGroup_OptionTypes
		Dim SearchType As SearchFunctionGroup_Types
		Dim SearchKey As String
		Dim ActiveOnly As Boolean
		''' <summary>
		''' Read by IsFunctionGroupExist: a group with this ID found by the search is not counted as
		''' a match, and 0 turns the check off.
		''' </summary>
		Dim ExceptID As Long
		''' <summary>
		''' The default value of 0 matches neither member, so GetFunctionGroupDetail falls back to
		''' ordering by ID.
		''' </summary>
		Dim SortBy As SearchFunctionGroup_SortByTypes
	End Structure

	Public Enum SearchFunctionGroup_Types
		ID = 1
		''' <summary>
		''' GetFunctionGroupDetail appends % to the key, so this is a starts-with match.
		''' </summary>
		Code_Search_LIKE = 2
		Code_EqualTo = 3
		Description = 4
	End Enum

	Public Enum SearchFunctionGroup_SortByTypes
		Code = 1
		Description = 2
	End Enum

	''' <summary>
	''' Inserts a new group and its links in one transaction, after checking that no base row and no
	''' translation in any language already uses the Code. Returns True only after a commit. A
	''' duplicate shows message frmFunctionGroup_7 and returns False; an Error from the check
	''' returns False with the error already reported.
	''' </summary>
	Public Function InsertFunctionGroup(ByVal _FunctionGroup As TB_FunctionGroup) As Boolean

		Try

			Dim sSQL As String = ""
			Dim bResult As Boolean

			Select Case IsFunctionGroupExist(New SearchFunctionGroup_OptionTypes With {
				   .SearchKey = _FunctionGroup.Code,
				   .SearchType = SearchFunctionGroup_Types.Code_EqualTo
				}, True)
				Case TrueFalseErrorType.False

					' An empty Code makes the builder show its own message and return an empty
					' string, and the insert stops here.
					sSQL = GetSQL_Insert_FunctionGroup(_FunctionGroup)
					If sSQL = "" Then Return False

					' The identity is captured right after the base INSERT and before any link
					' insert. @@IDENTITY reports the last identity generated in the session, so a
					' later insert into a table with an identity column would replace it.
					Dim sAutoFunctionGroupID As String = "@AutoFunctionGroupID"
					sSQL &= " DECLARE " & sAutoFunctionGroupID & " AS BIGINT "
					sSQL &= " SET " & sAutoFunctionGroupID & " = @@IDENTITY "

					'insert UserGroup_FunctionGroup
					Dim UserGroup_FunctionGroup As New cls_UserGroup_FunctionGroup
					' One link object is reused: each pass overwrites its fields and appends the
					' generated text before the next pass changes them.
					For i As Long = 1 To UBound(_FunctionGroup.UserGroupID)
						With UserGroup_FunctionGroup
							.UserGroupID = _FunctionGroup.UserGroupID(i)
							' The new group's ID is not known on the client when this text is
							' built; it exists only as @AutoFunctionGroupID inside the batch.
							.FunctionGroupID = 0
						End With
						sSQL &= GetSQL_Insert_UserGroup_FunctionGroup(UserGroup_FunctionGroup)
					Next

					'insert Function_FunctionGroup
					Dim Function_FunctionGroup As New cls_Function_FunctionGroup
					For i As Long = 1 To UBound(_FunctionGroup.FunctionID)
						With Function_FunctionGroup
							.FunctionID = _FunctionGroup.FunctionID(i)
							.FunctionGroupID = 0
						End With
						sSQL &= GetSQL_Insert_Function_FunctionGroup(Function_FunctionGroup)
					Next

					' All statements run as one batch in one transaction, so a failing link insert
					' also undoes the base insert.
					If gdbcConnector.BeginTransaction = False Then
						gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
						Return False
					End If

					bResult = gdbcConnector.ExecTransaction(sSQL)
					' Commit is attempted only when the batch ran; a false result from either step
					' leads to the rollback below.
					If bResult Then bResult = gdbcConnector.CommitTransaction()
					If bResult = False Then
						gdbcConnector.RollbackTransaction()
						gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
						Return False
					End If

					Return True

				Case TrueFalseErrorType.True
					gchlHandler.MLMsg_Handler("frmFunctionGroup_7", MsgBoxStyle.Exclamation)
			End Select

			Return False

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function

	''' <summary>
	''' Applies edits to an existing group. In the default language the base row is updated;
	''' otherwise the current language's FunctionGroup_ML row is inserted or updated. Link additions
	''' and removals are then appended and the whole text runs in one transaction. A list passed as
	''' Nothing throws in its loop, and the Catch turns that into False.
	''' </summary>
	Public Function UpdateFunctionGroup(ByVal _FunctionGroup As TB_FunctionGroup, ByVal lstUserGroupsToAdd As List(Of Long), ByVal lstUserGroupsToDelete As List(Of Long), ByVal lstFunctionsToAdd As List(Of Long), ByVal lstFunctionsToDelete As List(Of Long)) As Boolean

		Try

			Dim sSQL As String = ""

			If glngLanguage.CurrentLanguageID = glngLanguage.DefaultLanguageID Then

				sSQL = GetSQL_Update_FunctionGroup(_FunctionGroup) & vbCrLf

			Else

				' Changes only the local ByVal copy; the ML builders read LanguageID from it.
				_FunctionGroup.ML.LanguageID = glngLanguage.CurrentLanguageID

				' Asks whether a FunctionGroup_ML row already exists for this group and language,
				' which decides between updating and inserting the translation.
				Select Case IsFunctionGroupExist(New SearchFunctionGroup_OptionTypes With {
				 .SearchKey = _FunctionGroup.ID,
				 .SearchType = SearchFunctionGroup_Types.ID
				 }, False, _FunctionGroup.ML.LanguageID, True)
					Case TrueFalseErrorType.False
						' With no translation yet, checks the Code against the base table and
						' against translations in this language, excluding the group's own ID. For
						' example, group 5 keeping base code ADM finds only row 5, which ExceptID
						' skips, so the insert goes ahead.
						Select Case IsFunctionGroupExist(New SearchFunctionGroup_OptionTypes With {
						.SearchKey = _FunctionGroup.Code,
						.SearchType = SearchFunctionGroup_Types.Code_EqualTo,
						.ExceptID = _FunctionGroup.ID
						}, False, _FunctionGroup.ML.LanguageID, False)
							Case TrueFalseErrorType.False

								sSQL = GetSQL_Insert_FunctionGroup_ML(_FunctionGroup)

							Case TrueFalseErrorType.True

								gchlHandler.MLMsg_Handler("frmFunctionGroup_7", MsgBoxStyle.Exclamation)
								Return False
						End Select
					Case TrueFalseErrorType.True
						sSQL = GetSQL_Update_FunctionGroup_ML(_FunctionGroup) & vbCrLf

					Case TrueFalseErrorType.Error
						Return False
				End Select

			End If

			'insert UserGroup_FunctionGroup
			For Each l As Long In lstUserGroupsToAdd
				' Each added user group becomes one insert statement carrying the group's known
				' ID; an empty list adds nothing.
				Dim UserGroup_FunctionGroup As New cls_UserGroup_FunctionGroup
				With UserGroup_FunctionGroup
					.FunctionGroupID = _FunctionGroup.ID
					.UserGroupID = l
				End With
				sSQL &= GetSQL_Insert_UserGroup_FunctionGroup(UserGroup_FunctionGroup) & vbCrLf
			Next

			' Links are not removed with DELETE. The matching rows are read now, outside the
			' transaction, and each gets an update statement built from the row with both IDs set
			' to 0.
			If lstUserGroupsToDelete.Count > 0 Then
				Dim sUserGroupIDs As String = String.Join(", ", lstUserGroupsToDelete)
				' For group 5 and list {3, 7} this gives WHERE FunctionGroupID = 5 AND UserGroupID
				' IN (3, 7); the Count check above keeps an empty IN () from being built.
				Dim sCondition As String = "WHERE FunctionGroupID = " & _FunctionGroup.ID & " AND UserGroupID IN (" & sUserGroupIDs & ")"
				Dim FFG_current As List(Of cls_UserGroup_FunctionGroup) = clsUserGroup_FunctionGroup.GetUserGroup_FunctionGroupList(sCondition, gtypConnection)
				For Each u As cls_UserGroup_FunctionGroup In FFG_current
					With u
						.FunctionGroupID = 0
						.UserGroupID = 0
					End With
					sSQL &= GetSQL_Update_UserGroup_FunctionGroup(u) & vbCrLf
				Next
			End If

			'insert Function_FunctionGroup
			For Each l As Long In lstFunctionsToAdd
				' Function links follow the same add pattern as user-group links, one insert per
				' ID.
				Dim Function_FunctionGroup As New cls_Function_FunctionGroup
				With Function_FunctionGroup
					.FunctionGroupID = _FunctionGroup.ID
					.FunctionID = l
				End With
				sSQL &= GetSQL_Insert_Function_FunctionGroup(Function_FunctionGroup) & vbCrLf
			Next

			' Same read-then-zero pattern as the user-group removals, keyed on FunctionID.
			If lstFunctionsToDelete.Count > 0 Then
				Dim sFunctionIDs As String = String.Join(", ", lstFunctionsToDelete)
				Dim sCondition As String = "WHERE FunctionGroupID = " & _FunctionGroup.ID & " AND FunctionID IN (" & sFunctionIDs & ")"
				Dim FFG_current As List(Of cls_Function_FunctionGroup) = clsFunction_FunctionGroup.GetFunction_FunctionGroupList(sCondition, gtypConnection)
				For Each f As cls_Function_FunctionGroup In FFG_current
					With f
						.FunctionID = 0
						.FunctionGroupID = 0
					End With
					sSQL &= GetSQL_Update_Function_FunctionGroup(f) & vbCrLf
				Next
			End If

			'execute
			If gdbcConnector.BeginTransaction Then
				' AndAlso skips the commit when the batch fails, so both failures share the
				' rollback path.
				If gdbcConnector.ExecTransaction(sSQL) AndAlso gdbcConnector.CommitTransaction() Then
					Return True
				Else
					gdbcConnector.RollbackTransaction()
					gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False
				End If
			Else
				gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Return False
			End If

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function

	''' <summary>
	''' Resets the struct, then fills it from the first row GetFunctionGroupDetail returns, so
	''' translated text for the current language appears where it exists. An empty SearchKey, no
	''' row, or a query error leaves the cleared defaults. The result is True in each of those cases
	''' and Error only when an exception is caught.
	''' </summary>
	Public Function LoadFunctionGroupDetail(ByRef typFunctionGroup As TB_FunctionGroup, ByRef typSearchOption As SearchFunctionGroup_OptionTypes) As TrueFalseErrorType

		Try

			ClearFunctionGroup(typFunctionGroup)

			Dim dsFunctionGroup As DataSet

			If typSearchOption.SearchKey <> "" Then

				dsFunctionGroup = GetFunctionGroupDetail(typSearchOption)

				Dim iCheckTypeID As TrueFalseErrorType = gdbcConnector.DatasetIsEmpty(dsFunctionGroup)
				If iCheckTypeID = TrueFalseErrorType.Error Then
					gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
				ElseIf iCheckTypeID = TrueFalseErrorType.False Then
					' Only Rows(0) is read, so with a LIKE or description search the first row in
					' the chosen sort order wins.
					With dsFunctionGroup.Tables("Table").Rows(0)

						typFunctionGroup.ID = .Item("ID")
						typFunctionGroup.Code = .Item("Code")
						typFunctionGroup.CreatedDateTime = .Item("CreatedDateTime")
						typFunctionGroup.Description = .Item("Description")
						typFunctionGroup.LastUpdatedDateTime = .Item("LastUpdatedDateTime")
						typFunctionGroup.Notes = .Item("Notes")
						' Any stored value other than Yes is loaded as No.
						If .Item("Active") = YesNoType.Yes Then
							typFunctionGroup.Active = YesNoType.Yes
						Else
							typFunctionGroup.Active = YesNoType.No
						End If
						typFunctionGroup.IsWebGroup = .Item("IsWebGroup")

					End With
				End If

			End If

			dsFunctionGroup = Nothing

			LoadFunctionGroupDetail = TrueFalseErrorType.True

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			LoadFunctionGroupDetail = TrueFalseErrorType.Error
		End Try

	End Function

	''' <summary>
	''' Builds a WHERE from the search type and ActiveOnly, and wraps the language join in a derived
	''' table so the condition and ORDER BY see the merged columns. Returns the DataSet, or Nothing
	''' on an exception.
	''' </summary>
	Public Function GetFunctionGroupDetail(ByVal _SearchOption As SearchFunctionGroup_OptionTypes) As DataSet

		Try

			Dim sSQL As String = ""
			Dim sCondition As String = ""

			Select Case _SearchOption.SearchType
				Case SearchFunctionGroup_Types.ID
					' Val reads the leading number, so 12abc gives 12 and non-numeric text gives
					' 0.
					sCondition &= " [ID] = " & CLng(Val(_SearchOption.SearchKey)) & vbCrLf
				Case SearchFunctionGroup_Types.Code_Search_LIKE
					sCondition &= " [Code] LIKE " & gdbcConnector.Str2SQL(_SearchOption.SearchKey & "%") & vbCrLf
				Case SearchFunctionGroup_Types.Code_EqualTo
					sCondition &= " [Code] = " & gdbcConnector.Str2SQL(_SearchOption.SearchKey) & vbCrLf
				Case SearchFunctionGroup_Types.Description
					sCondition &= gdbcConnector.GenerateSearchLikeSQL("[Description]", _SearchOption.SearchKey) & vbCrLf
			End Select

			If _SearchOption.ActiveOnly Then
				' When nothing precedes it, for example with a search type of 0, the Active filter
				' stands alone without an AND.
				If sCondition.Length > 0 Then sCondition &= " AND "
				sCondition &= " [Active] = " & YesNoType.Yes
			End If

			If sCondition.Length > 0 Then sCondition = " WHERE " & sCondition

			Select Case _SearchOption.SortBy
				Case SearchFunctionGroup_SortByTypes.Code
					sCondition = sCondition & " ORDER BY [Code] "
				Case SearchFunctionGroup_SortByTypes.Description
					sCondition = sCondition & " ORDER BY [Description] "
				Case Else
					sCondition = sCondition & " ORDER BY [ID] "
			End Select

			sSQL &= " SELECT "
			sSQL &= " * "
			sSQL &= " FROM "
			sSQL &= " ( "
			sSQL &= "   SELECT "
			sSQL &= "     FunctionGroup.ID "
			' ISNULL works per column: a translation row with a NULL Description still shows the
			' base Description.
			sSQL &= "   , ISNULL(FunctionGroup_ML.[Code], FunctionGroup.[Code]) AS [Code] "
			sSQL &= "   , ISNULL(FunctionGroup_ML.[Description], FunctionGroup.[Description]) AS [Description] "
			sSQL &= "   , ISNULL(FunctionGroup_ML.[Notes], FunctionGroup.[Notes]) AS [Notes] "
			sSQL &= "   , FunctionGroup.CreatedDateTime "
			sSQL &= "   , FunctionGroup.LastUpdatedDateTime "
			sSQL &= "   , FunctionGroup.Active "
			sSQL &= "   , FunctionGroup.IsWebGroup "
			sSQL &= "   FROM "
			sSQL &= "       [FunctionGroup] "
			sSQL &= "       LEFT JOIN "
			sSQL &= "       [FunctionGroup_ML] "
			' The language filter sits in the ON clause, not the WHERE, so a group with no
			' translation keeps its row with NULL ML columns instead of dropping out.
			sSQL &= "       ON FunctionGroup.ID = FunctionGroup_ML.FunctionGroupID AND FunctionGroup_ML.LanguageID = " & glngLanguage.CurrentLanguageID & " "
			sSQL &= " ) AS [FunctionGroupTable] "
			sSQL &= sCondition

			GetFunctionGroupDetail = gdbcConnector.GetDataSet(sSQL)

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			GetFunctionGroupDetail = Nothing
		End Try

	End Function

	''' <summary>
	''' Builds two statements in one string: the translation insert for tbFunctionGroup.ID and
	''' ML.LanguageID, then a write of Active and the server time to the base row. Returns an empty
	''' string when Code is empty or on an exception.
	''' </summary>
	Public Function GetSQL_Insert_FunctionGroup_ML(tbFunctionGroup As TB_FunctionGroup) As String

		Try

			Dim sSQL As String

			If tbFunctionGroup.Code = "" Then
				gchlHandler.Msg_Handler("[Code] cannot be empty.", MsgBoxStyle.Critical)
				Return ""
			End If

			sSQL = " INSERT INTO [FunctionGroup_ML] "
			sSQL &= " ( "
			sSQL &= " [Code], "
			sSQL &= " [Description], "
			sSQL &= " [Notes], "
			sSQL &= " [FunctionGroupID], "
			sSQL &= " [LanguageID]"
			sSQL &= " ) "
			sSQL &= " VALUES "
			sSQL &= " ( "
			sSQL &= " " & gdbcConnector.Str2SQL(tbFunctionGroup.Code) & ", "
			sSQL &= " " & gdbcConnector.Str2SQL(tbFunctionGroup.Description) & ", "
			sSQL &= " " & gdbcConnector.Str2SQL(tbFunctionGroup.Notes) & ", "
			sSQL &= " " & tbFunctionGroup.ID & ", "
			sSQL &= " " & tbFunctionGroup.ML.LanguageID & " "
			sSQL &= " ) "
			sSQL &= vbCrLf & vbCrLf
			' Active lives on the base row, so a translation edit also updates FunctionGroup.
			sSQL &= " UPDATE [FunctionGroup] "
			sSQL &= " SET "
			sSQL &= " [Active] = " & tbFunctionGroup.Active & ", "
			sSQL &= " [LastUpdatedDateTime] = getdate() "
			sSQL &= " WHERE "
			sSQL &= " [ID] "
			sSQL &= " = "
			sSQL &= tbFunctionGroup.ID

			Return sSQL

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return ""
		End Try

	End Function

	''' <summary>
	''' Builds the base-row INSERT. Both timestamps come from the server's getdate(), so the
	''' struct's CreatedDateTime and LastUpdatedDateTime are not written.
	''' </summary>
	Public Function GetSQL_Insert_FunctionGroup(tbFunctionGroup As TB_FunctionGroup) As String

		Try

			Dim sSQL As String

			If tbFunctionGroup.Code = "" Then
				gchlHandler.Msg_Handler("[Code] cannot be empty.", MsgBoxStyle.Critical)
				Return ""
			End If

			sSQL = " INSERT INTO [FunctionGroup] "
			sSQL &= " ( "
			sSQL &= "  [Code] "
			sSQL &= ", [Description] "
			sSQL &= ", [Notes] "
			sSQL &= ", [Active] "
			sSQL &= ", [CreatedDateTime] "
			sSQL &= ", [LastUpdatedDateTime]"
			sSQL &= ", [IsWebGroup] "
			sSQL &= " ) "
			sSQL &= " VALUES "
			sSQL &= " ( "
			sSQL &= "  " & gdbcConnector.Str2SQL(tbFunctionGroup.Code)
			sSQL &= ", " & gdbcConnector.Str2SQL(tbFunctionGroup.Description)
			sSQL &= ", " & gdbcConnector.Str2SQL(tbFunctionGroup.Notes)
			sSQL &= ", " & tbFunctionGroup.Active
			sSQL &= ", getdate() "
			sSQL &= ", getdate() "
			sSQL &= ", " & tbFunctionGroup.IsWebGroup
			sSQL &= " ) "

			GetSQL_Insert_FunctionGroup = sSQL

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return ""
		End Try

	End Function

	''' <summary>
	''' Resets the scalar fields to a new-group state with Active Yes and ID 0, with times taken
	''' from the client clock. IsWebGroup, ML.ID and the two ID arrays keep their previous values.
	''' </summary>
	Public Sub ClearFunctionGroup(ByRef _FunctionGroup As TB_FunctionGroup)

		Try

			With _FunctionGroup
				.Active = YesNoType.Yes
				.Code = ""
				.CreatedDateTime = Now
				.Description = ""
				.ID = 0
				.LastUpdatedDateTime = Now
				.Notes = ""
				With .ML
					.LanguageID = 0
					.FunctionGroupID = 0
				End With
			End With


		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Returns SELECT * FROM FunctionGroup_ML followed by sCondition as given, so the caller
	''' supplies the WHERE keyword.
	''' </summary>
	Public Function GetSQL_Search_FunctionGroup_ML(Optional sCondition As String = "") As String

		Try

			Dim sSQL As String

			sSQL = " SELECT * FROM [FunctionGroup_ML] "
			sSQL &= sCondition

			GetSQL_Search_FunctionGroup_ML = sSQL

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return ""
		End Try

	End Function

	''' <summary>
	''' Answers whether a group matching SearchOpt exists: True, False, or Error when the query
	''' fails. Only Code_EqualTo and ID build a query. With bCheckAllLang a translated code matches
	''' in any language, otherwise only in iML_LangID. SearchIdInML looks for that group's
	''' translation row in iML_LangID instead of the base row.
	''' </summary>
	Public Function IsFunctionGroupExist(SearchOpt As SearchFunctionGroup_OptionTypes, bCheckAllLang As Boolean, Optional iML_LangID As Long = 0, Optional SearchIdInML As Boolean = False) As TrueFalseErrorType

		Try

			Dim dsResult As DataSet
			Dim sSQL As String = ""
			Dim sCondition As String = ""
			Dim sFields As String = ""

			Select Case SearchOpt.SearchType

				Case SearchFunctionGroup_Types.Code_EqualTo
					sCondition &= " WHERE "
					sCondition &= " [Code] = " & gdbcConnector.Str2SQL(SearchOpt.SearchKey.Trim()) & " "

					sFields &= " WHERE "
					If bCheckAllLang Then
						sFields &= " [Code] = " & gdbcConnector.Str2SQL(SearchOpt.SearchKey.Trim()) & " "
					Else
						sFields &= " [Code] = " & gdbcConnector.Str2SQL(SearchOpt.SearchKey.Trim()) & " "
						sFields &= " AND "
						sFields &= " [LanguageID] = " & iML_LangID & " "
					End If

					' UNION merges base and translation hits and drops duplicates, and the result
					' column takes the first SELECT's name, ID, which the ExceptID check reads.
					' TOP 1 limits each side to one row, so at most two rows return.
					sSQL &= " ( " & vbCrLf
					sSQL &= "   SELECT TOP 1 [ID] FROM [FunctionGroup] " & sCondition
					sSQL &= " ) " & vbCrLf
					sSQL &= " UNION " & vbCrLf
					sSQL &= " ( " & vbCrLf
					sSQL &= "   SELECT TOP 1 [FunctionGroupID] FROM [FunctionGroup_ML] " & sFields
					sSQL &= " ) " & vbCrLf

				Case SearchFunctionGroup_Types.ID

					If SearchIdInML Then
						sCondition &= " WHERE "
						' Matches the translation row by FunctionGroupID and language, not by the
						' ML table's own ID.
						sCondition &= " [FunctionGroupID] = " & CLng(Val(SearchOpt.SearchKey))
						sCondition &= " AND "
						sCondition &= " [LanguageID] = " & iML_LangID

						sSQL &= GetSQL_Search_FunctionGroup_ML(sCondition)
					Else
						sCondition &= " WHERE "
						sCondition &= " [ID] = " & CLng(Val(SearchOpt.SearchKey)) & " "

						sSQL &= GetSQL_Search_FunctionGroup(sCondition)
					End If

			End Select

			dsResult = gdbcConnector.GetDataSet(sSQL)

			' An empty DataSet means no match, so the states swap: empty True becomes exists
			' False.
			Select Case gdbcConnector.DatasetIsEmpty(dsResult)
				Case TrueFalseErrorType.True
					IsFunctionGroupExist = TrueFalseErrorType.False
				Case TrueFalseErrorType.False
					' Every returned row is compared with ExceptID, so editing a group does not
					' count its own code as a duplicate, but another group's match still does.
					If SearchOpt.ExceptID > 0 Then
						' With ExceptID 5, rows {5} give False and rows {5, 8} give True.
						IsFunctionGroupExist = TrueFalseErrorType.False
						For Each drRow As DataRow In dsResult.Tables(0).Rows
							If drRow.Item("ID") <> SearchOpt.ExceptID Then
								IsFunctionGroupExist = TrueFalseErrorType.True
							End If
						Next
					Else
						IsFunctionGroupExist = TrueFalseErrorType.True
					End If
				Case Else
					IsFunctionGroupExist = TrueFalseErrorType.Error
					gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select

			dsResult = Nothing

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return TrueFalseErrorType.Error
		End Try

	End Function

	''' <summary>
	''' Builds the translation UPDATE for the group and ML.LanguageID, followed by the same base-row
	''' Active and timestamp update used on insert. Code must be non-empty.
	''' </summary>
	Public Function GetSQL_Update_FunctionGroup_ML(tbFunctionGroup As TB_FunctionGroup) As String

		Try

			Dim sSQL As String

			If tbFunctionGroup.Code = "" Then
				gchlHandler.Msg_Handler("[Code] cannot be empty.", MsgBoxStyle.Critical)
				Return ""
			End If

			sSQL = " UPDATE [FunctionGroup_ML] "
			sSQL &= " SET "
			sSQL &= " [Code] = " & gdbcConnector.Str2SQL(tbFunctionGroup.Code) & ", "
			sSQL &= " [Description] = " & gdbcConnector.Str2SQL(tbFunctionGroup.Description) & ", "
			sSQL &= " [Notes] = " & gdbcConnector.Str2SQL(tbFunctionGroup.Notes) & " "
			sSQL &= " WHERE "
			sSQL &= "     [FunctionGroupID] = " & tbFunctionGroup.ID & " "
			sSQL &= "     AND "
			sSQL &= "     [LanguageID] = " & tbFunctionGroup.ML.LanguageID & " "
			sSQL &= vbCrLf & vbCrLf
			sSQL &= " UPDATE [FunctionGroup] "
			sSQL &= " SET "
			sSQL &= " [Active] = " & tbFunctionGroup.Active & ", "
			sSQL &= " [LastUpdatedDateTime] = getdate() "
			sSQL &= " WHERE "
			sSQL &= " [ID] "
			sSQL &= " = "
			sSQL &= tbFunctionGroup.ID

			Return sSQL

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return ""
		End Try

	End Function

	''' <summary>
	''' Writes the base row's text, Active and server timestamp; CreatedDateTime and IsWebGroup are
	''' left as stored.
	''' </summary>
	Public Function GetSQL_Update_FunctionGroup(tbFunctionGroup As TB_FunctionGroup) As String

		Try

			Dim sSQL As String

			If tbFunctionGroup.Code = "" Then
				gchlHandler.Msg_Handler("[Code] cannot be empty.", MsgBoxStyle.Critical)
				Return ""
			End If

			sSQL = " UPDATE [FunctionGroup] "
			sSQL &= " SET "
			sSQL &= " [Code] = " & gdbcConnector.Str2SQL(tbFunctionGroup.Code) & ", "
			sSQL &= " [Description] = " & gdbcConnector.Str2SQL(tbFunctionGroup.Description) & ", "
			sSQL &= " [Notes] = " & gdbcConnector.Str2SQL(tbFunctionGroup.Notes) & ", "
			sSQL &= " [Active] = " & tbFunctionGroup.Active & ", "
			sSQL &= " [LastUpdatedDateTime] = getdate() "
			sSQL &= " WHERE "
			sSQL &= " [ID] "
			sSQL &= " = "
			sSQL &= tbFunctionGroup.ID

			Return sSQL

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return ""
		End Try

	End Function

	''' <summary>
	''' Returns the join text only, with no WHERE. Unlike GetFunctionGroupDetail, CASE takes all
	''' three text columns from the translation whenever a translation row exists, so a NULL
	''' translated field stays NULL. IsWebGroup is not selected.
	''' </summary>
	Public Function GetSQL_GetFunctionGroupDetail_ML() As String

		Try

			Dim sSQL As String = ""

			sSQL &= "   SELECT "
			sSQL &= "   FG.ID, "
			sSQL &= "   CASE WHEN FGML.[ID] IS NULL THEN FG.[Code] ELSE FGML.[Code] END AS [Code], "
			sSQL &= "   CASE WHEN FGML.[ID] IS NULL THEN FG.[Description] ELSE FGML.[Description] END AS [Description], "
			sSQL &= "   CASE WHEN FGML.[ID] IS NULL THEN FG.[Notes] ELSE FGML.[Notes] END AS [Notes], "
			sSQL &= "   FG.CreatedDateTime, "
			sSQL &= "   FG.LastUpdatedDateTime, "
			sSQL &= "   FG.Active "
			sSQL &= "   FROM "
			sSQL &= "       [FunctionGroup] AS [FG] "
			sSQL &= "       LEFT JOIN "
			sSQL &= "       [FunctionGroup_ML] AS [FGML]"
			sSQL &= "       ON FG.ID = FGML.FunctionGroupID AND FGML.LanguageID = " & glngLanguage.CurrentLanguageID & " "

			GetSQL_GetFunctionGroupDetail_ML = sSQL

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return ""
		End Try

	End Function

	''' <summary>
	''' Returns one row per function linked to the group, each with a constant Checked value of 1.
	''' The default ID 0 queries links for group 0.
	''' </summary>
	Public Function GetFunction_FunctionGroupDetail(Optional _FunctionGroupID As Long = 0) As DataSet

		Try

			Dim sSQL As String = ""
			Dim sCondition As String = ""

			sSQL &= " SELECT "
			sSQL &= " FFG.[FunctionID], "
			sSQL &= 1 & " AS [Checked] "
			sSQL &= " FROM "
			sSQL &= "   [Function_FunctionGroup] AS [FFG] "
			sSQL &= "   WHERE FFG.FunctionGroupID = " & _FunctionGroupID

			GetFunction_FunctionGroupDetail = gdbcConnector.GetDataSet(sSQL)

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			GetFunction_FunctionGroupDetail = Nothing
		End Try

	End Function

	''' <summary>
	''' Same pattern as the ML search builder: sCondition is appended as given and must carry its
	''' own WHERE.
	''' </summary>
	Public Function GetSQL_Search_FunctionGroup(Optional sCondition As String = "") As String

		Try

			Dim sSQL As String

			sSQL = " SELECT * FROM [FunctionGroup] "
			sSQL &= sCondition

			GetSQL_Search_FunctionGroup = sSQL

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return ""
		End Try

	End Function

End Module
