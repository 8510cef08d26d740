' Loads, saves and builds SQL for MFG_JobProductColour records, and uses them to swap the products
' on a job's processes for products with another material or colour. Each record names a job, a
' colour object, a material and a colour. When its _ChangeToProductMaterialID or
' _ChangeToProductColourID differ from the stored values, GetJobProductSubstitutionList collects
' the matching job processes, and GetJobProductSubstitution looks up an active replacement product
' for each one. JobProductColour_ProcessSubstitutions first checks that every match has a
' replacement, then repoints the processes inside one transaction.
' Generate_JobProductColour_FromJobProducts rebuilds a job's records from the products its
' processes use. Errors go to typConnection.chlHandler.Err_Handler, and callers then get default
' objects, empty lists or False.
Imports LANTAVIA
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports DBConnector
Imports CentralHandlerLibrary
Imports CommonLibrary

''' <summary>
''' Every member is Shared and the class has no fields, so each call works only on the objects and
''' connection passed to it.
''' </summary>
Public Class clsMFGJobProductColour

	''' <summary>
	''' Reads row iRow (the first row by default) of the first table into a new object and attaches
	''' the substitution list for its own job. If the dataset is empty or an error occurs, the
	''' object keeps its defaults, so callers test ID &gt; 0 to see whether a record was found, as
	''' ifExistsMFG_JobProductColour does.
	''' </summary>
	Public Shared Function Populate_MFG_JobProductColour(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_MFG_JobProductColour

		Dim dtrTable As DataRow
		Dim typData As New cls_MFG_JobProductColour

		Try
			' The check has three outcomes: Init means the query failed and is reported, True (no
			' rows) matches no case and leaves typData at its defaults, and only False reads the
			' row.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case LANTAVIA.Enums.TrueFalseErrorType.Init
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)

				Case LANTAVIA.Enums.TrueFalseErrorType.[False]
					dtrTable = dtsDataset.Tables(0).Rows(iRow)

					With typData
						.ID = dtrTable("ID")
						.JobID = dtrTable("JobID")
						.ProductColourObjectID = dtrTable("ProductColourObjectID")
						.ProductMaterialID = dtrTable("ProductMaterialID")
						.IsAllMaterials = dtrTable("IsAllMaterials")
						.ProductColourID = dtrTable("ProductColourID")
						.AutoSubstituteOnChangeOfColour = dtrTable("AutoSubstituteOnChangeOfColour")
						' Only LastUpdated is checked for NULL; a NULL in another column throws
						' here, and the Catch reports it and returns a partly filled object.
						If Not IsDBNull(dtrTable("LastUpdated")) Then .LastUpdated = dtrTable("LastUpdated")
						.LastUserID = dtrTable("LastUserID")
						.Active = dtrTable("Active")

						' Passing False limits the search to this record's own JobID. The called
						' method also stores the list on typData, and this assignment keeps the
						' field set even when that method fails and returns an empty list.
						._lstJobProductSubstitutions = clsMFGJobProductColour.GetJobProductSubstitutionList(typData, typConnection, False)

					End With
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return typData

	End Function

#Region "Get Substitution"

	''' <summary>
	''' Returns False when no change is requested, when no process matches, or when any match lacks
	''' a substitute; with bValidateOnlyNoUpdate it stops after these checks and returns True.
	''' Otherwise it repoints each process that has a substitute inside one transaction and returns
	''' the commit result.
	''' </summary>
	Public Shared Function JobProductColour_ProcessSubstitutions(ByVal typMFG_JobProductColour As cls_MFG_JobProductColour, typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal bValidateOnlyNoUpdate As Boolean, Optional bDoNotUpdateCommitments As Boolean = False) As Boolean

		Dim bResult As Boolean = False

		Try
			Dim typMFG_JobProcess As New cls_MFG_BOMProcess

			''''''''''''''''''
			' Validate existing substitutions
			' with the atrtibutes of the target MFG_JobProductColour
			If clsMFGJobProductColour.JobProductColour_ChangeRequested(typMFG_JobProductColour, typConnection) = False Then Return False
			' The list is rebuilt with child jobs included; the return value is ignored because
			' the method writes the list to typMFG_JobProductColour._lstJobProductSubstitutions.
			clsMFGJobProductColour.GetJobProductSubstitutionList(typMFG_JobProductColour, typConnection, True)
			If typMFG_JobProductColour._lstJobProductSubstitutions.Count = 0 Then Return False

			For Each mySubstitution In typMFG_JobProductColour._lstJobProductSubstitutions

				' One missing substitute rejects the whole request before any transaction starts,
				' so no process is left half changed.
				If mySubstitution.bSubstituteNotFound Then Return False

			Next mySubstitution

			'''''''''''''''''''''''
			' Only validation required; Exit
			If bValidateOnlyNoUpdate Then Return True

			''''''''''''''''''
			' Process substitutions
			typConnection.dbcConnector.BeginTransaction()
			For Each mySubstitution In typMFG_JobProductColour._lstJobProductSubstitutions

				' ChangeToProductID stays 0 when the target attributes equal the current ones, so
				' those processes need no update. If every entry is skipped, bResult stays False
				' and the transaction is rolled back.
				If mySubstitution.ChangeToProductID <= 0 Then Continue For

				' The loaded process gets the new colour object before the update call, so the new
				' value is carried into that call; a process whose loaded ID is not positive is
				' skipped and leaves bResult unchanged.
				typMFG_JobProcess = clsMFGJobProcess.GetMFGJobProcess(typConnection, mySubstitution.JobProcessID)
				typMFG_JobProcess.SubstituteProductColourObjectID = mySubstitution.ChangeToProductColourObjectID
				If typMFG_JobProcess.ID > 0 Then
					bResult = clsMFGJobProcess.UpdateMFG_JobSubstituteProductID(typConnection, typMFG_JobProcess, mySubstitution.ChangeToProductID, True, bDoNotUpdateCommitments)
					' The first failed update ends the loop so that the rollback below undoes the
					' updates already made.
					If bResult = False Then Exit For
				End If

			Next mySubstitution

			If bResult = False Then
				typConnection.dbcConnector.RollbackTransaction()
				Return False
			End If
			' The commit result becomes the return value, so a failed commit is reported to the
			' caller as False.
			bResult = typConnection.dbcConnector.CommitTransaction()

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return bResult

	End Function

	''' <summary>
	''' True when either requested value is positive and differs from the stored one. Example:
	''' stored material 5, colour 3; _ChangeToProductMaterialID 5 and _ChangeToProductColourID 0
	''' give False, while _ChangeToProductColourID 9 gives True.
	''' </summary>
	Public Shared Function JobProductColour_ChangeRequested(ByVal typMFG_JobProductColour As cls_MFG_JobProductColour, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

		Dim bResult As Boolean = False

		Try
			With typMFG_JobProductColour
				If ._ChangeToProductMaterialID > 0 And ._ChangeToProductMaterialID <> .ProductMaterialID Then bResult = True
				If ._ChangeToProductColourID > 0 And ._ChangeToProductColourID <> .ProductColourID Then bResult = True
			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return bResult

	End Function

	''' <summary>
	''' Builds one entry per job process whose product carries this record's colour object in any of
	''' its three slots and also matches the material and colour filters. When a change is
	''' requested, each entry gets its target attributes and a substitute lookup; otherwise its
	''' ChangeTo fields keep their defaults.
	''' </summary>
	Public Shared Function GetJobProductSubstitutionList(ByVal typMFG_JobProductColour As cls_MFG_JobProductColour, typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal bIncludeSubJobs As Boolean) As List(Of clsJobProductSubstitution)

		Dim lstResultSet As New List(Of clsJobProductSubstitution)

		Try
			Dim sSQL As String = ""
			Dim dtsDataset As DataSet
			Dim typJobProductSubstitution As New clsJobProductSubstitution
			Dim typChangeToProduct As New cls_Product
			Dim sListOfAllChildJobs As String = ""
			Dim bChangeToProductRequested As Boolean = False

			bChangeToProductRequested = JobProductColour_ChangeRequested(typMFG_JobProductColour, typConnection)

			' The child job list is placed as text inside the IN (...) clause below.
			If bIncludeSubJobs Then sListOfAllChildJobs = clsMFGJob.GetListOfAllChildJobs(typConnection, typMFG_JobProductColour.JobID, True, True)

			sSQL = "Select "
			sSQL &= " PRC.JobID as JobID "
			sSQL &= ", JOB.JobNumber as JobNumber "
			sSQL &= ", JOB.StatusID as JobStatusID "
			sSQL &= ", PRC.ID as JobProcessID "
			sSQL &= ", PRD.ID as ProductID "
			sSQL &= ", PRD.Code as ProductCode "
			sSQL &= ", PRD.LongDescription as ProductDescription "
			' The record's colour object ID is embedded as a literal column; the literal ChangeTo
			' columns that follow are not read by the loop.
			sSQL &= ", " & typMFG_JobProductColour.ProductColourObjectID & " as ProductColourObjectID "
			sSQL &= ", PRD.ProductMaterialID "
			sSQL &= ", PRD.ProductColourID "
			sSQL &= ", 0 AS ChangeToProductID "
			sSQL &= ", '' AS ChangeToProductCode "
			sSQL &= ", '' AS ChangeToProductDescription "
			sSQL &= ", 0 AS ChangeToProductColourObjectID "
			sSQL &= ", '' AS ChangeToProductMaterialID "
			sSQL &= ", 0 AS ChangeToProductColourID "
			sSQL &= " from MFG_JobProcess PRC "
			sSQL &= " JOIN MFG_Job JOB on JOB.ID = PRC.JobID "
			sSQL &= " JOIN Product PRD ON PRD.ID = PRC.ProductID "
			If bIncludeSubJobs = False Then
				sSQL &= " WHERE PRC.JobID = " & typMFG_JobProductColour.JobID
			Else
				sSQL &= " WHERE Prc.JobID IN (" & sListOfAllChildJobs & ")"
			End If
			' The product must carry the colour object in one of its three slots.
			sSQL &= " AND ( PRD.ProductColourObjectID = " & typMFG_JobProductColour.ProductColourObjectID
			sSQL &= " OR PRD.ProductColourObjectID2 = " & typMFG_JobProductColour.ProductColourObjectID
			sSQL &= " OR PRD.ProductColourObjectID3 = " & typMFG_JobProductColour.ProductColourObjectID & " )"
			' A product with more than one colour object is taken only when its process has
			' already been substituted with this colour object; a product whose second and third
			' slots are 0 is always taken.
			sSQL &= " AND (SubstituteProductColourObjectID = " & typMFG_JobProductColour.ProductColourObjectID
			sSQL &= " OR (PRD.ProductColourObjectID2 = 0 AND PRD.ProductColourObjectID3 = 0 ))"
			' IsAllMaterials 0 limits matches to this record's material; any other value lets
			' every material match.
			If typMFG_JobProductColour.IsAllMaterials = 0 Then sSQL &= " AND PRD.ProductMaterialID = " & typMFG_JobProductColour.ProductMaterialID
			' A ProductColourID of 0 or less matches any product that has a colour.
			If typMFG_JobProductColour.ProductColourID > 0 Then
				sSQL &= " and PRD.ProductColourID = " & typMFG_JobProductColour.ProductColourID
			Else
				sSQL &= " and PRD.ProductColourID > 0 "
			End If

			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			' A failed query is reported, and Exit Try returns an empty list without replacing the
			' stored one; an empty result still runs the loop and stores an empty list.
			If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = LANTAVIA.Enums.TrueFalseErrorType.Init Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
				Exit Try
			End If

			For Each mfgRow As DataRow In dtsDataset.Tables(0).Rows

				typJobProductSubstitution = New clsJobProductSubstitution
				With typJobProductSubstitution
					.JobID = mfgRow("JobID")
					.JobNumber = mfgRow("JobNumber")
					.JobStatusID = mfgRow("JobStatusID")
					.JobProcessID = mfgRow("JobProcessID")
					.ProductID = mfgRow("ProductID")
					.ProductCode = mfgRow("ProductCode")
					.ProductDescription = mfgRow("ProductDescription")
					.ProductColourObjectID = typMFG_JobProductColour.ProductColourObjectID
					.ProductMaterialID = mfgRow("ProductMaterialID")
					.ProductColourID = mfgRow("ProductColourID")

					If bChangeToProductRequested Then

						' Only the material and colour can change here; the target colour object
						' is always the current one.
						.ChangeToProductColourObjectID = .ProductColourObjectID
						' Zero requests keep the current value. Example: product material 5,
						' colour 3, and a request for colour 9 with material 0 give target
						' material 5 and colour 9.
						If typMFG_JobProductColour._ChangeToProductMaterialID > 0 Then
							.ChangeToProductMaterialID = typMFG_JobProductColour._ChangeToProductMaterialID
						Else
							.ChangeToProductMaterialID = .ProductMaterialID
						End If
						If typMFG_JobProductColour._ChangeToProductColourID > 0 Then
							.ChangeToProductColourID = typMFG_JobProductColour._ChangeToProductColourID
						Else
							.ChangeToProductColourID = .ProductColourID
						End If

						' The lookup fills ChangeToProductID or sets bSubstituteNotFound; its
						' Boolean result is ignored because ProcessSubstitutions reads those
						' fields.
						clsMFGJobProductColour.GetJobProductSubstitution(typJobProductSubstitution, typConnection)

					End If

				End With

				lstResultSet.Add(typJobProductSubstitution)

			Next mfgRow
			typMFG_JobProductColour._lstJobProductSubstitutions = lstResultSet
			Return lstResultSet

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return lstResultSet

	End Function

	''' <summary>
	''' Zero target fields fall back to the current values. If the targets then equal the current
	''' values, all ChangeTo fields are cleared and False is returned without flagging a missing
	''' substitute. Otherwise it searches for an active product with the target attributes: a match
	''' fills ChangeToProductID, code and description and returns True, and no match sets
	''' bSubstituteNotFound and returns False.
	''' </summary>
	Public Shared Function GetJobProductSubstitution(ByRef typJobProductSubstitution As clsJobProductSubstitution, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

		Dim bResult As Boolean = False

		Try
			Dim sSQL As String = ""
			Dim typChangeToProduct As New cls_Product

			With typJobProductSubstitution

				'''''''''''''''''''''''
				.bSubstituteNotFound = False
				.bInsufficientStock = False

				' No change required
				If .ChangeToProductColourObjectID = 0 Then .ChangeToProductColourObjectID = .ProductColourObjectID
				If .ChangeToProductMaterialID = 0 Then .ChangeToProductMaterialID = .ProductMaterialID
				If .ChangeToProductColourID = 0 Then .ChangeToProductColourID = .ProductColourID
				If .ChangeToProductColourObjectID = .ProductColourObjectID And .ChangeToProductMaterialID = .ProductMaterialID And .ChangeToProductColourID = .ProductColourID Then
					.ChangeToProductColourObjectID = 0
					.ChangeToProductMaterialID = 0
					.ChangeToProductColourID = 0
					.ChangeToProductID = 0
					.bSubstituteNotFound = False
					.bInsufficientStock = False
					Return False
				End If

				' The target colour object may sit in any of the three slots of the product.
				sSQL = " WHERE (ProductColourObjectID = " & .ChangeToProductColourObjectID
				sSQL &= " OR ProductColourObjectID2 = " & .ChangeToProductColourObjectID
				sSQL &= " OR ProductColourObjectID3 = " & .ChangeToProductColourObjectID & ")"
				sSQL &= " AND ProductMaterialID = " & .ChangeToProductMaterialID
				sSQL &= " AND ProductColourID = " & .ChangeToProductColourID
				sSQL &= " AND Active = 1 " & vbNewLine

				typChangeToProduct = clsProduct.GetProduct(typConnection, sSQL, False, False)

				If typChangeToProduct.ID > 0 Then
					bResult = True
					.ChangeToProductID = typChangeToProduct.ID
					.ChangeToProductCode = typChangeToProduct.Code
					.ChangeToProductDescription = typChangeToProduct.LongDescription
					.bSubstituteNotFound = False

					clsCommonFunctions.DebugWriteline("Substitute found " & .ChangeToProductCode & sSQL)
				Else
					.bSubstituteNotFound = True
					clsCommonFunctions.DebugWriteline("Substitute NOT found " & .ProductCode & sSQL)
					' Exit Function returns bResult, which is still False, and skips the stock
					' flag reset below.
					Exit Function
				End If

				.bInsufficientStock = False

			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return bResult

	End Function

#End Region

#Region "Database manipulations"

	''' <summary>
	''' Writes every column of the record, matched by ID, in its own transaction. LastUpdated comes
	''' from the server clock and LastUserID from the current handler user. On failure it rolls back
	''' and reports the connector's error.
	''' </summary>
	Public Shared Function UpdateMFG_JobProductColour(ByVal typMFG_JobProductColour As cls_MFG_JobProductColour, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

		Dim bResult As Boolean = False

		Try
			Dim sSQL As String = ""

			typConnection.dbcConnector.BeginTransaction()

			' Update the database
			sSQL = GetSQL_Update_MFG_JobProductColour(typMFG_JobProductColour, typConnection)
			bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

			' The commit is tried only after a successful execute, and a failed commit also leads
			' to the rollback below.
			If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()

			If Not bResult Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
			End If
		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return bResult

	End Function

	''' <summary>
	''' Matches on job, colour object, material and colour, not on ID, so an existing row that
	''' differs only in IsAllMaterials or Active still counts as a duplicate.
	''' </summary>
	Public Shared Function ifExistsMFG_JobProductColour(ByVal typMFG_JobProductColour As cls_MFG_JobProductColour, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

		Dim bResult As Boolean = False

		Try
			With typMFG_JobProductColour
				If clsMFGJobProductColour.GetMFG_JobProductColour(" WHERE ProductColourObjectID = " & .ProductColourObjectID & " AND ProductMaterialID = " & .ProductMaterialID & " AND ProductColourID = " & .ProductColourID & " AND JobID = " & .JobID, typConnection).ID > 0 Then Return True
			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return bResult

	End Function

	''' <summary>
	''' Sets Active = 1 on every row with the same job and the same three attributes, using ExecSQL
	''' outside any transaction.
	''' </summary>
	Public Shared Function MFG_JobProductColour_MakeActive(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, typMFG_JobProductColour As cls_MFG_JobProductColour) As Boolean

		Dim bResult As Boolean = False

		Try
			Dim sSQL As String = ""

			' Update the database
			With typMFG_JobProductColour
				sSQL = " UPDATE MFG_JobProductColour SET Active = 1 "
				sSQL &= " WHERE ProductColourObjectID = " & .ProductColourObjectID
				sSQL &= " AND ProductMaterialID = " & .ProductMaterialID
				sSQL &= " AND ProductColourID = " & .ProductColourID
				sSQL &= " AND JobID = " & .JobID
				bResult = typConnection.dbcConnector.ExecSQL(sSQL)
			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return bResult

	End Function

	''' <summary>
	''' Returns False without reporting anything when the combination already exists.
	''' Generate_JobProductColour_FromJobProducts relies on that False to reactivate the existing
	''' row. A failed insert also returns False, after rolling back, reporting and clearing the
	''' connector's error.
	''' </summary>
	Public Shared Function InsertMFG_JobProductColour(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal typMFG_JobProductColour As cls_MFG_JobProductColour) As Boolean

		Dim bResult As Boolean = False

		Try
			Dim sSQL As String = ""

			If ifExistsMFG_JobProductColour(typMFG_JobProductColour, typConnection) Then _
			Return False

			typConnection.dbcConnector.BeginTransaction()

			' Insert the record in the database
			sSQL = GetSQL_Insert_MFG_JobProductColour(typConnection, typMFG_JobProductColour)
			bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

			If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()

			If Not bResult Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
				typConnection.dbcConnector.ClearErrorException()
			End If


		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return bResult

	End Function

	''' <summary>
	''' New rows are always written as active, with the server time and the current user. If
	''' building the text fails, the result is an EXEC LogCriticalError statement, so running it
	''' records the error instead of inserting.
	''' </summary>
	Public Shared Function GetSQL_Insert_MFG_JobProductColour(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal typMFG_JobProductColour As cls_MFG_JobProductColour) As String

		GetSQL_Insert_MFG_JobProductColour = ""
		Try
			With typMFG_JobProductColour
				GetSQL_Insert_MFG_JobProductColour = " INSERT INTO [MFG_JobProductColour] "
				GetSQL_Insert_MFG_JobProductColour &= " ( "
				GetSQL_Insert_MFG_JobProductColour &= "  [JobID] "
				GetSQL_Insert_MFG_JobProductColour &= ", [ProductColourObjectID] "
				GetSQL_Insert_MFG_JobProductColour &= ", [ProductMaterialID] "
				GetSQL_Insert_MFG_JobProductColour &= ", [IsAllMaterials] "
				GetSQL_Insert_MFG_JobProductColour &= ", [ProductColourID] "
				GetSQL_Insert_MFG_JobProductColour &= ", [AutoSubstituteOnChangeOfColour] "
				GetSQL_Insert_MFG_JobProductColour &= ", [LastUpdated] "
				GetSQL_Insert_MFG_JobProductColour &= ", [LastUserID] "
				GetSQL_Insert_MFG_JobProductColour &= ", [Active] "
				GetSQL_Insert_MFG_JobProductColour &= " ) "
				GetSQL_Insert_MFG_JobProductColour &= " VALUES "
				GetSQL_Insert_MFG_JobProductColour &= " ( "
				GetSQL_Insert_MFG_JobProductColour &= "  " & .JobID
				GetSQL_Insert_MFG_JobProductColour &= ", " & .ProductColourObjectID
				GetSQL_Insert_MFG_JobProductColour &= ", " & .ProductMaterialID
				GetSQL_Insert_MFG_JobProductColour &= ", " & .IsAllMaterials
				GetSQL_Insert_MFG_JobProductColour &= ", " & .ProductColourID
				GetSQL_Insert_MFG_JobProductColour &= ", " & .AutoSubstituteOnChangeOfColour
				GetSQL_Insert_MFG_JobProductColour &= ", getdate() "
				GetSQL_Insert_MFG_JobProductColour &= ", " & typConnection.chlHandler.UserID
				GetSQL_Insert_MFG_JobProductColour &= ", 1 "
				GetSQL_Insert_MFG_JobProductColour &= " ) "
			End With
		Catch ex As Exception
			GetSQL_Insert_MFG_JobProductColour = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try

	End Function

	''' <summary>
	''' Unlike the insert, Active is taken from the object. Only the row whose ID equals the
	''' object's ID is targeted.
	''' </summary>
	Public Shared Function GetSQL_Update_MFG_JobProductColour(ByVal typMFG_JobProductColour As cls_MFG_JobProductColour, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

		GetSQL_Update_MFG_JobProductColour = ""
		Try
			With typMFG_JobProductColour
				GetSQL_Update_MFG_JobProductColour = " UPDATE [MFG_JobProductColour] "
				GetSQL_Update_MFG_JobProductColour &= " SET "
				GetSQL_Update_MFG_JobProductColour &= "  [JobID] = " & .JobID
				GetSQL_Update_MFG_JobProductColour &= ", [ProductColourObjectID] = " & .ProductColourObjectID
				GetSQL_Update_MFG_JobProductColour &= ", [ProductMaterialID] = " & .ProductMaterialID
				GetSQL_Update_MFG_JobProductColour &= ", [IsAllMaterials] = " & .IsAllMaterials
				GetSQL_Update_MFG_JobProductColour &= ", [ProductColourID] = " & .ProductColourID
				GetSQL_Update_MFG_JobProductColour &= ", [AutoSubstituteOnChangeOfColour] = " & .AutoSubstituteOnChangeOfColour
				GetSQL_Update_MFG_JobProductColour &= ", [LastUpdated] = getdate() "
				GetSQL_Update_MFG_JobProductColour &= ", [LastUserID] = " & typConnection.chlHandler.UserID
				GetSQL_Update_MFG_JobProductColour &= ", [Active] = " & .Active
				GetSQL_Update_MFG_JobProductColour &= " WHERE "
				GetSQL_Update_MFG_JobProductColour &= " [ID] "
				GetSQL_Update_MFG_JobProductColour &= " = "
				GetSQL_Update_MFG_JobProductColour &= .ID
			End With
		Catch ex As Exception
			GetSQL_Update_MFG_JobProductColour = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try

	End Function

	''' <summary>
	''' Builds a delete for the single row with the object's ID; on error it returns the same
	''' LogCriticalError statement as the other builders.
	''' </summary>
	Public Shared Function GetSQL_Delete_MFG_JobProductColour(ByVal typMFG_JobProductColour As cls_MFG_JobProductColour, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

		GetSQL_Delete_MFG_JobProductColour = ""
		Try
			GetSQL_Delete_MFG_JobProductColour = " DELETE [MFG_JobProductColour] "
			GetSQL_Delete_MFG_JobProductColour &= " WHERE "
			GetSQL_Delete_MFG_JobProductColour &= " [ID] = " & typMFG_JobProductColour.ID
		Catch ex As Exception
			GetSQL_Delete_MFG_JobProductColour = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try

	End Function

	''' <summary>
	''' sWhere is appended as given after the FROM clause, so callers pass a clause that begins with
	''' WHERE, or an empty string for every row.
	''' </summary>
	Public Shared Function GetSQL_MFG_JobProductColour(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sWhere As String = "", Optional ByVal bMatchProductColours As Boolean = True) As String

		GetSQL_MFG_JobProductColour = ""
		Try
			GetSQL_MFG_JobProductColour = " SELECT "
			GetSQL_MFG_JobProductColour &= "  JBC.[ID] "
			GetSQL_MFG_JobProductColour &= ", JBC.[JobID] "
			GetSQL_MFG_JobProductColour &= ", JBC.[ProductColourObjectID] "
			GetSQL_MFG_JobProductColour &= ", JBC.[ProductMaterialID] "
			GetSQL_MFG_JobProductColour &= ", JBC.[IsAllMaterials] "
			GetSQL_MFG_JobProductColour &= ", JBC.[ProductColourID] "
			GetSQL_MFG_JobProductColour &= ", JBC.[AutoSubstituteOnChangeOfColour] "
			GetSQL_MFG_JobProductColour &= ", JBC.[LastUpdated] "
			GetSQL_MFG_JobProductColour &= ", JBC.[LastUserID] "
			GetSQL_MFG_JobProductColour &= ", JBC.[Active] " & vbNewLine
			GetSQL_MFG_JobProductColour &= " FROM [MFG_JobProductColour] as JBC "
			GetSQL_MFG_JobProductColour &= sWhere
		Catch ex As Exception
			GetSQL_MFG_JobProductColour = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try

	End Function

	''' <summary>
	''' Delegates to the clause overload; when no row has this ID, a default object with ID 0 is
	''' returned.
	''' </summary>
	Public Shared Function GetMFG_JobProductColour(ByVal lMFG_JobProductColourID As Int64, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_MFG_JobProductColour

		GetMFG_JobProductColour = New cls_MFG_JobProductColour
		Try
			GetMFG_JobProductColour = GetMFG_JobProductColour(" WHERE [ID] = " & lMFG_JobProductColourID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try

	End Function

	''' <summary>
	''' Populate_MFG_JobProductColour reads only the first row, so when the clause matches several
	''' rows only the first row is used. Each load also runs the substitution query for that record.
	''' </summary>
	Public Shared Function GetMFG_JobProductColour(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_MFG_JobProductColour

		GetMFG_JobProductColour = New cls_MFG_JobProductColour
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_MFG_JobProductColour(typConnection, sSearchClause)
			GetMFG_JobProductColour = Populate_MFG_JobProductColour(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try

	End Function

	''' <summary>
	''' Returns one entry per colour record of lJobID. Each entry carries the record's colour object
	''' as both current and target, and its colour as the target colour; the target material ends as
	''' 0.
	''' </summary>
	Public Shared Function GetMFG_JobSummaryColour_list(lJobID As Long, bPopulateAsChanges As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of clsJobProductSubstitution)

		Dim lstSubstitutes As New List(Of clsJobProductSubstitution)

		Try
			Dim sSQL As String = ""
			Dim dtsData As New DataSet
			Dim typObjectSubstitution As New clsJobProductSubstitution
			Dim sWhere As String = ""

			' Perform search
			sWhere = "WHERE JobID = " & lJobID
			sSQL = GetSQL_MFG_JobProductColour(typConnection, sWhere)
			dtsData = typConnection.dbcConnector.GetDataSet(sSQL)


			' The rows are read without an emptiness check; any failure is caught below and
			' whatever entries were added so far are returned.
			For Each dtrData As DataRow In dtsData.Tables(0).Rows

				typObjectSubstitution = New clsJobProductSubstitution
				With typObjectSubstitution

					.ProductColourObjectID = dtrData("ProductColourObjectID")
					.ChangeToProductColourObjectID = dtrData("ProductColourObjectID")
					.ChangeToProductMaterialID = dtrData("ProductMaterialID")
					.ChangeToProductMaterialID = 0
					.ChangeToProductColourID = dtrData("ProductColourID")

				End With
				lstSubstitutes.Add(typObjectSubstitution)
			Next dtrData

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return lstSubstitutes

	End Function

#End Region

	''' <summary>
	''' Rebuilds typMFGJob's colour records from the distinct material, colour and substitute colour
	''' object combinations of non-added process products. It marks all existing rows inactive,
	''' inserts or reactivates each combination, then deletes the rows still inactive. It returns
	''' the grouped dataset, or Nothing when an exception is caught, because no return value is set
	''' there.
	''' </summary>
	Public Shared Function Generate_JobProductColour_FromJobProducts(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef typMFGJob As cls_MFG_Job, ByVal bIncludeSubJobs As Boolean, ByVal bFromTopMostJob As Boolean) As DataSet

		Try
			Dim iStepNumber As Integer


			Dim sSQL As String = ""
			Dim dtsDataset As New DataSet
			Dim typMFG_JobProductColour As New cls_MFG_JobProductColour
			Dim lstAllJobProductColours As New List(Of cls_MFG_JobProductColour)
			Dim sJobListString As String = "" ' Single Job or list Of sub jobs

			Dim lJobID As Long

			'Job ID of the top most Job
			lJobID = typMFGJob.ID
			' lJobID only chooses the job tree searched when bIncludeSubJobs is True; every row
			' written or deleted below belongs to typMFGJob.ID.
			If bFromTopMostJob And typMFGJob.TopMostJobID > 0 Then lJobID = typMFGJob.TopMostJobID
			If lJobID <= 0 Then Return dtsDataset


			If bIncludeSubJobs Then sJobListString = clsMFGJob.GetListOfAllChildJobs(typConnection, lJobID, True, True)

			' Step 1. Set all to Inactive; - Preparation
			sSQL = " UPDATE MFG_JobProductColour SET Active = 0 "
			sSQL &= " WHERE JobID = " & typMFGJob.ID
			typConnection.dbcConnector.ExecSQL(sSQL)

			iStepNumber = 1
			' Step 2. Load Unique ProductColours for all the products in the Job
			sSQL = " SELECT PRC.SubstituteProductColourObjectID as ProductColourObjectID"
			sSQL &= ", PRD.ProductMaterialID "
			sSQL &= ", PRD.ProductColourID "
			sSQL &= ", MAX(PRC.SubstituteProductColourObjectID) as SubstituteProductColourObjectID "
			sSQL &= ", MAX(OBJ.CODE) as OBJCode "
			sSQL &= ", MAX(MAT.CODE) as MATCode "
			sSQL &= ", MAX(CLR.CODE) as COLCode "
			sSQL &= " from MFG_JobProcess PRC "
			sSQL &= " JOIN MFG_Job JOB ON JOB.ID = PRC.JobID "
			sSQL &= " JOIN Product PRD ON PRD.ID = PRC.ProductID "
			sSQL &= " LEFT JOIN Param CLR on CLR.ID = PRD.ProductColourID "
			sSQL &= " LEFT JOIN Param MAT on MAT.ID = PRD.ProductMaterialID "
			sSQL &= " LEFT JOIN Param OBJ on OBJ.ID = PRC.SubstituteProductColourObjectID "
			If bIncludeSubJobs = False Then
				sSQL &= " WHERE PRC.JobID = " & typMFGJob.ID
			Else
				sSQL &= " WHERE Prc.JobID IN (" & sJobListString & ")"
			End If
			' Only processes that already have a substitute colour object are included, and rows
			' with IsAddedProduct set are left out.
			sSQL &= " AND PRC.SubstituteProductColourObjectID > 0 "
			sSQL &= " AND IsAddedProduct = 0 "
			sSQL &= " GROUP BY ProductMaterialID, ProductColourID"
			sSQL &= " , SubstituteProductColourObjectID "
			''''''''''''''''''''
			' Populate the dataset
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			For Each dtrData As DataRow In dtsDataset.Tables(0).Rows


				' ''''''''''''''''''''''''''''''''''''
				' declare a new MFG_JobProductColour
				' - I do not use the functions that add the MFG_JobProduct colours because I want to retain any non-used colours so that user can re-use them in the future.
				' - The method below imports only the colours used in MFG_JobProcess
				typMFG_JobProductColour = New cls_MFG_JobProductColour
				With typMFG_JobProductColour
					.JobID = typMFGJob.ID
					.ProductColourObjectID = dtrData("ProductColourObjectID")
					' Both columns hold the same grouped value, so ProductColourObjectID ends as
					' the process's substitute colour object.
					If Val(dtrData("SubstituteProductColourObjectID")) > 0 Then
						.ProductColourObjectID = dtrData("SubstituteProductColourObjectID")
					End If

					.ProductMaterialID = dtrData("ProductMaterialID")
					.ProductColourID = dtrData("ProductColourID")
					' IsAllMaterials and AutoSubstituteOnChangeOfColour keep the defaults of a new
					' object, so inserted rows use those defaults.
					.Active = LANTAVIA.Enums.YesNoType.Yes
					If .JobID > 0 Then
						' A False insert usually means the combination already exists;
						' reactivating it protects the row from the delete below.
						If Not InsertMFG_JobProductColour(typConnection, typMFG_JobProductColour) Then
							MFG_JobProductColour_MakeActive(typConnection, typMFG_JobProductColour)
						End If
					End If
				End With

				lstAllJobProductColours.Add(typMFG_JobProductColour)

			Next dtrData

			iStepNumber = iStepNumber + 1
			' Deletes the rows that no process combination reactivated, so only the combinations
			' found in this pass remain.
			sSQL = " DELETE FROM MFG_JobProductColour "
			sSQL &= " WHERE ACTIVE = 0 AND JobID = " & typMFGJob.ID
			typConnection.dbcConnector.ExecSQL(sSQL)
			Return dtsDataset


		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
		End Try

	End Function

End Class
