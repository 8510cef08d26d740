' Reads, writes and versions manufacturing bills of materials: MFG_BOM header rows and the
' MFG_BOMProcess lines beneath them. Every member builds SQL text, runs it through the
' connection's dbcConnector and reports failures through chlHandler. Loading goes from GetMFG_BOM
' to Populate_MFG_BOM for the header, then to GetBOMData, which recursively flattens lines
' pointing at other BOMs into one process array. Saving goes from InsertMFG_BOM or UpdateMFG_BOM
' to SaveBOMData, then optional routing copy and MakeOldInactive, in one transaction unless the
' caller owns it. CopyBOM, ReplaceBOMProducts and ReplaceBOMVersions create versions and push them
' up through every active parent BOM, sharing depth and progress counters; the remaining members
' build tree text, colours, display modes and where-used lists.
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.InterfacesWin
Imports LANTAVIA_DX_Controls
Imports LANTAVIA_DX_TreeList

''' <summary>
''' Most members are Shared; the instance members (GetDetails, ReplaceBOMProducts,
''' ReplaceBOMVersions, CopyBOM and the two private helpers) exist because iGetDetails needs an
''' instance and ReplaceBOMVersions raises the ReportProgress event, which needs an object to raise
''' it from.
''' </summary>
Public Class clsBOM
	Implements iGetDetails
	''' <summary>
	''' Preference set for the "BOM" client preferences, created on the first
	''' ShowOrHideBOMDrawingPanel call from whatever connection is passed then, and reused
	''' afterwards by every caller because it is Shared.
	''' </summary>
	Private Shared _typBOMClientPref As clsDefaultValueVar
	''' <summary>
	''' Fills a header entity from row lRow of the first table. On an empty or failed dataset the
	''' entity comes back blank with ID 0, which callers such as GetBOMHeader pass on unchanged, so
	''' ID 0 is the usual "not found" signal.
	''' </summary>
	Public Shared Function Populate_MFG_BOM(ByVal typConnection As IConnectionVars, ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_MFG_BOM
		Dim typBOM As New LANTAVIA.Entities.cls_MFG_BOM
		Try
			With typConnection
				Dim objDB As IDatabaseInterface = .dbcConnector
				Dim objHandler As Handler = .chlHandler

				' DatasetIsEmpty is three-way; the True (empty) result has no branch here and
				' simply leaves the new entity at its defaults.
				Dim intReturn As TrueFalseErrorType = objDB.DatasetIsEmpty(dtsDataset)
				Select Case intReturn
					Case TrueFalseErrorType.ErrorHasOccurred
						'Error has occured, get last error and display error message
						objHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objDB.GetErrorException, MsgBoxStyle.Critical)
					Case TrueFalseErrorType.False
						' An lRow past the last row throws, is caught below and leaves the entity
						' blank.
						Dim frow As DataRow = dtsDataset.Tables(0).Rows(lRow)
						' CLng and CInt throw on DBNull, so these columns must be non-null; only
						' LastUpdated is tested before conversion, and a throw part way leaves the
						' earlier fields filled.
						typBOM.ID = CLng(frow("ID"))
						typBOM.Name = frow("Name").ToString
						typBOM.TypeID = CLng(frow("TypeID"))
						typBOM.ProductID = CLng(frow("ProductID"))
						typBOM.Version = CInt(frow("Version"))
						typBOM.DefaultEntry = CInt(frow("DefaultEntry"))
						typBOM.Drawing = frow("Drawing").ToString
						typBOM.DrawingReference = frow("DrawingReference").ToString
						typBOM.Notes = frow("Notes").ToString
						typBOM.YearText = frow("YearText").ToString
						If Not IsDBNull(frow("LastUpdated")) Then
							typBOM.LastUpdated = CDate(frow("LastUpdated"))
						End If
						' The stored number is cast straight to YesNoType, so the column must hold
						' one of that enum's values.
						typBOM.Active = CType(frow("Active"), YesNoType)
						frow = Nothing
				End Select
			End With
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return typBOM
	End Function
	''' <summary>
	''' Saves an existing header, then its process lines, routing copy and retirement of the old
	''' BOM. When bWithinTxn is False this method begins, commits or rolls back the transaction
	''' itself; when True the caller must commit or roll back, and a failure just returns False.
	''' </summary>
	Public Shared Function UpdateMFG_BOM(ByVal typMFG_BOM As cls_MFG_BOM, ByVal bWithinTxn As Boolean, ByVal typConnection As IConnectionVars) As Boolean
		Dim bResult As Boolean = False
		Try
			Dim strSQL As String = ""
			' A default BOM may only be switched off when no other active BOM exists for the
			' product. For example, BOM 14 of product 12 being deactivated while BOM 15 is active
			' returns a row, shows the clsBOM_2 message and writes nothing.
			If typMFG_BOM.DefaultEntry = 1 And typMFG_BOM.Active = YesNoType.No Then
				strSQL = "SELECT TOP 1 ID FROM MFG_BOM WHERE ProductID = " & typMFG_BOM.ProductID
				strSQL &= " AND Active = " & YesNoType.Yes
				strSQL &= " AND ID <> " & typMFG_BOM.ID
				Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
				Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
					Case TrueFalseErrorType.ErrorHasOccurred
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
						Return False
					Case TrueFalseErrorType.False
						' Found a default BOM for the product.
						typConnection.chlHandler.MLMsg_Handler("clsBOM_2", MsgBoxStyle.Exclamation)
						Return False
				End Select
			End If
			' This is an assignment, not an append, so the guard SELECT above is discarded;
			' clearing every default of the product first lets the UPDATE that follows set this
			' row back to 1, leaving exactly one default.
			If typMFG_BOM.DefaultEntry = 1 Then
				strSQL = "UPDATE MFG_BOM SET DefaultEntry = 0 WHERE ProductID = " & typMFG_BOM.ProductID & vbNewLine
			End If
			strSQL = strSQL & GetSQL_Update_MFG_BOM(typMFG_BOM, typConnection)
			' A failed BeginTransaction returns before anything is written.
			If Not bWithinTxn AndAlso Not typConnection.dbcConnector.BeginTransaction Then Return False
			' Header SQL, possibly preceded by the default-clearing statement, runs as one batch
			' inside the transaction.
			bResult = typConnection.dbcConnector.ExecTransaction(strSQL)

			If bResult Then
				' Process lines are written only after the header succeeded, using typMFG_BOM.ID
				' as their BOMID.
				bResult = SaveBOMData(typMFG_BOM, typConnection)
			End If
			' _CopyRouting and _MakeOldInactive are set by CopyBOM when a new version is saved;
			' each step runs only if every step before it succeeded.
			If bResult AndAlso typMFG_BOM._CopyRouting Then
				bResult = clsRoutingDetail.CopyRoutingDetails(typMFG_BOM, typConnection)
			End If
			If bResult AndAlso typMFG_BOM._MakeOldInactive Then
				' already copied the Routing for the new details, so we can now make the old BOM inactive.
				bResult = clsBOM.MakeOldInactive(typMFG_BOM, typConnection)
			End If

			' Only the transaction owner commits; a failed commit is treated like any failed step
			' and rolled back.
			If Not bWithinTxn Then
				If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
				If Not bResult Then
					typConnection.dbcConnector.RollbackTransaction()
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				End If
			End If
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function
	''' <summary>
	''' Writes the header columns alone with ExecSQL: no default clearing, no process lines and no
	''' transaction of its own.
	''' </summary>
	Public Shared Function UpdateMFG_BOM_Only(ByVal typMFG_BOM As cls_MFG_BOM, ByVal typConnection As IConnectionVars) As Boolean
		Dim bResult As Boolean = False
		Try
			Dim strSQL As String = ""
			strSQL = GetSQL_Update_MFG_BOM(typMFG_BOM, typConnection)
			bResult = typConnection.dbcConnector.ExecSQL(strSQL)
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function
	''' <summary>
	''' Matches on the name, so every row carrying the old name is renamed, for example all versions
	''' made by CopyBOM, which keeps the name. LastUpdated here comes from the client clock through
	''' Date2SQL, while the other writers use the server's getdate().
	''' </summary>
	Public Shared Function UpdateMFG_BOMName(sBOMOldName As String, sBOMNewName As String, ByVal typConnection As IConnectionVars) As Boolean
		Dim bResult As Boolean = False
		Try
			Dim strSQL As String = "UPDATE MFG_BOM SET Name = " & typConnection.dbcConnector.Str2SQL(sBOMNewName) _
							 & ", LastUpdated = " & typConnection.dbcConnector.Date2SQL(Now) _
							 & " WHERE Name = " & typConnection.dbcConnector.Str2SQL(sBOMOldName)
			bResult = typConnection.dbcConnector.ExecSQL(strSQL)
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function
	''' <summary>
	''' Inserts a new header and its lines. Unlike UpdateMFG_BOM, bWithinTxn is the third, optional
	''' parameter and defaults to owning the transaction.
	''' </summary>
	Public Shared Function InsertMFG_BOM(ByVal typMFG_BOM As cls_MFG_BOM, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
		Dim bResult As Boolean = False
		Try
			Dim lCodeID As Long
			Dim strSQL As String = ""
			' The batch declares a T-SQL variable so the version number is worked out on the
			' server inside the same batch as the insert.
			strSQL = "DECLARE @VersionNo AS Int " & vbNewLine
			' Same default-clearing rule as in UpdateMFG_BOM; it runs before the insert so the new
			' row is the only default.
			If typMFG_BOM.DefaultEntry = 1 Then
				strSQL = strSQL & "UPDATE MFG_BOM SET DefaultEntry = 0 WHERE ProductID = " & typMFG_BOM.ProductID & vbNewLine
			End If

			' Example: product 12 with versions 1, 2 and 3 gets @VersionNo 4, and a product with
			' no BOMs gets 1. The entity's own Version value is ignored, and it is not updated
			' after the insert.
			strSQL = strSQL & "SET @VersionNo = (" & GetSQL_LargestVersion(typMFG_BOM, typConnection) & ")"
			strSQL = strSQL & GetSQL_Insert_MFG_BOM(typMFG_BOM, "@VersionNo", typConnection)
			If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()
			bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
			If bResult Then
				' Identity must be read right after the header insert, before SaveBOMData inserts
				' process rows that would give a different identity; the new ID becomes the BOMID
				' of every line.
				lCodeID = typConnection.dbcConnector.Identity()
				typMFG_BOM.ID = lCodeID
			End If
			If bResult Then
				bResult = SaveBOMData(typMFG_BOM, typConnection)
			End If
			' Routing copy and old-BOM retirement follow the same order and stop-on-failure rule
			' as in UpdateMFG_BOM.
			If bResult AndAlso typMFG_BOM._CopyRouting Then
				bResult = clsRoutingDetail.CopyRoutingDetails(typMFG_BOM, typConnection)
			End If
			If bResult AndAlso typMFG_BOM._MakeOldInactive Then
				' already copied the Routing for the new details, so we can now make the old BOM inactive.
				bResult = clsBOM.MakeOldInactive(typMFG_BOM, typConnection)
			End If
			If Not bWithinTxn Then
				If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
				If Not bResult Then
					typConnection.dbcConnector.RollbackTransaction()
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				End If
			End If
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function
	''' <summary>
	''' Writes the process lines in array order, each through its own ExecTransaction inside the
	''' caller's transaction, and stops at the first failure so the caller can roll back. Parents
	''' must come before their children, because a child's ParentID is looked up in htNewIDs, which
	''' holds only rows already written.
	''' </summary>
	Private Shared Function SaveBOMData(
				typMFG_BOM As cls_MFG_BOM,
				ByVal typConnection As IConnectionVars) As Boolean

		Dim bResult As Boolean = True
		Dim strSQL As String = ""
		' Maps each row's ID before saving to its ID after saving. New rows are inserted and take
		' their identity; existing rows keep their ID.
		Dim htNewIDs As New Hashtable
		Dim lNewID As Long
		Dim typProcess As cls_MFG_BOMProcess
		Dim lBOMID As Long					' Set to new instering BOM.ID
		Dim lTopLevelID As Long = 0		' Set to the first MFG_BOMProcess.ID of the tree during insert
		Try
			lBOMID = typMFG_BOM.ID
			' A Nothing process list is treated as empty, so only the header is saved.
			If typMFG_BOM.Processes Is Nothing Then
				typMFG_BOM.Processes = New cls_MFG_BOMProcess() {}
			End If
			For iLoop As Int32 = 0 To typMFG_BOM.Processes.Length - 1
				typProcess = typMFG_BOM.Processes(iLoop)
				' Change the BOMID and ParentID
				If typProcess._IsAddedBOM = YesNoType.No Then
					typProcess.BOMID = lBOMID
					' A parent not yet seen in the array has no entry; the Nothing lookup converts
					' to 0, so such a row is saved with no parent.
					If typProcess.ParentID > 0 Then
						typProcess.ParentID = htNewIDs(typProcess.ParentID)
					End If
					' -1 (set by CopyBOM) means "attach to the first row written". Example: new
					' BOM 40 has a root with ID 0 and a child with ParentID -1; the root is
					' inserted as 101, so the child's ParentID becomes 101 and it is inserted as
					' 102.
					If typProcess.ParentID = -1 Then
						typProcess.ParentID = lTopLevelID
					End If
					' _IsNew is tested before _IsDeleted, so the insert, delete or update
					' statement is chosen from those two flags in that order.
					If typProcess._IsNew Then
						strSQL = clsBOMProcess.GetSQL_Insert_MFG_BOMProcess(typProcess, typConnection)
					Else
						If typProcess._IsDeleted Then
							strSQL = clsBOMProcess.GetSQL_Delete_MFG_BOMProcess(typProcess, typConnection)
						Else
							strSQL = clsBOMProcess.GetSQL_Update_MFG_BOMProcess(typProcess, typConnection)
						End If
					End If
					bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
					If Not bResult Then Return False

					' Only inserts produce a new identity; updated and deleted rows keep their
					' existing ID.
					If typProcess._IsNew Then
						lNewID = typConnection.dbcConnector.Identity()
					Else
						lNewID = typProcess.ID
					End If
					htNewIDs(typProcess.ID) = lNewID
					typProcess.ID = lNewID
					' The first row written, normally the TopLevel root, becomes the parent for
					' later -1 rows.
					If lTopLevelID = 0 Then lTopLevelID = lNewID
				End If
			Next
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
			Return False
		End Try
		Return bResult
	End Function
	''' <summary>
	''' Despite the name, this returns the next free version (highest + 1, or 1 for a product with
	''' no BOMs), and 0 when the query fails.
	''' </summary>
	Public Shared Function GetLargestVersion(ByVal typBOM As cls_MFG_BOM, ByVal typConnection As IConnectionVars) As Integer
		Try
			Dim strSQL As String = ""
			strSQL = GetSQL_LargestVersion(typBOM, typConnection)
			Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
				Case TrueFalseErrorType.ErrorHasOccurred
					' Error has occured, get last error and display error message
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return 0
				Case TrueFalseErrorType.False
					Return dtsData.Tables(0).Rows(0)("Version")
			End Select
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return 0
	End Function
	''' <summary>
	''' Retires the BOM this one was copied from. _OriginalID 0 means there is nothing to retire and
	''' counts as success. Otherwise the old header loses its default and active flags and its
	''' routing details are deactivated, in one batch inside the caller's transaction.
	''' </summary>
	Public Shared Function MakeOldInactive(ByVal typBOM As cls_MFG_BOM, ByVal typConnection As IConnectionVars) As Boolean
		Dim bResult As Boolean
		Try
			Dim strSQL As String = ""
			If typBOM._OriginalID = 0 Then
				Return True
			End If
			strSQL = " UPDATE MFG_BOM SET DefaultEntry = 0, Active = 0 WHERE ID = " & typBOM._OriginalID
			strSQL = strSQL & " UPDATE MFG_RoutingDetail SET Active = 0 WHERE BOMID = " & typBOM._OriginalID
			bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function
	''' <summary>
	''' Builds a one-value query: MAX(Version) is NULL when the product has no BOMs, so the CASE
	''' yields 1; otherwise the highest + 1 (versions 2 and 5 give 6).
	''' </summary>
	Private Shared Function GetSQL_LargestVersion(ByVal typMFG_BOM As cls_MFG_BOM, ByVal typConnection As IConnectionVars) As String
		Dim sbSQL As String = ""
		Try
			sbSQL = " SELECT CASE WHEN MAX(Version) IS NULL THEN " & vbNewLine
			sbSQL = sbSQL & "   1 " & vbNewLine
			sbSQL = sbSQL & " ELSE " & vbNewLine
			sbSQL = sbSQL & "   MAX(Version) + 1 " & vbNewLine
			sbSQL = sbSQL & " END AS Version " & vbNewLine
			sbSQL = sbSQL & " FROM " & vbNewLine
			sbSQL = sbSQL & " MFG_BOM " & vbNewLine
			sbSQL = sbSQL & " WHERE ProductID = " & typMFG_BOM.ProductID & vbNewLine
		Catch err As Exception
			' Every GetSQL_ builder in this class, on an exception, returns a call to the
			' LogCriticalError procedure instead of the requested statement, so the caller still
			' executes valid SQL and the failure is recorded.
			sbSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return sbSQL
	End Function
	Public Shared Function GetSQL_Insert_MFG_BOM(ByVal typMFG_BOM As cls_MFG_BOM, ByVal sSQLVersionVar As String, ByVal typConnection As IConnectionVars) As String
		Dim sbSQL As String = ""
		Try
			With typMFG_BOM
				sbSQL = " INSERT INTO [MFG_BOM] "
				sbSQL = sbSQL & " ( "
				sbSQL = sbSQL & "  [Name] "
				sbSQL = sbSQL & ", [TypeID] "
				sbSQL = sbSQL & ", [ProductID] "
				sbSQL = sbSQL & ", [Version] "
				sbSQL = sbSQL & ", [DefaultEntry] "
				sbSQL = sbSQL & ", [Drawing] "
				sbSQL = sbSQL & ", [DrawingReference] "
				sbSQL = sbSQL & ", [Notes] "
				sbSQL = sbSQL & ", [YearText] "
				sbSQL = sbSQL & ", [LastUpdated] "
				sbSQL = sbSQL & ", [Active] "
				sbSQL = sbSQL & " ) "
				sbSQL = sbSQL & " VALUES "
				sbSQL = sbSQL & " ( "
				' Text columns go through Str2SQL; numeric and enum fields are concatenated as
				' their numeric values.
				sbSQL = sbSQL & "  " & typConnection.dbcConnector.Str2SQL(.Name)
				sbSQL = sbSQL & ", " & .TypeID
				sbSQL = sbSQL & ", " & .ProductID
				sbSQL = sbSQL & ", " & sSQLVersionVar
				sbSQL = sbSQL & ", " & .DefaultEntry
				sbSQL = sbSQL & ", " & typConnection.dbcConnector.Str2SQL(.Drawing)
				sbSQL = sbSQL & ", " & typConnection.dbcConnector.Str2SQL(.DrawingReference)
				sbSQL = sbSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
				sbSQL = sbSQL & ", " & typConnection.dbcConnector.Str2SQL(.YearText)
				sbSQL = sbSQL & ", getdate() "
				sbSQL = sbSQL & ", " & .Active
				sbSQL = sbSQL & " ) "
			End With
		Catch err As Exception
			sbSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return sbSQL
	End Function
	''' <summary>
	''' Rewrites every column, including Version and ProductID, from the entity, so the entity must
	''' be fully loaded (for example through Populate_MFG_BOM), or unloaded fields overwrite the row
	''' with defaults.
	''' </summary>
	Public Shared Function GetSQL_Update_MFG_BOM(ByVal typMFG_BOM As cls_MFG_BOM, ByVal typConnection As IConnectionVars) As String
		Dim sbSQL As String = ""
		Try
			With typMFG_BOM
				sbSQL = " UPDATE [MFG_BOM] "
				sbSQL = sbSQL & " SET "
				sbSQL = sbSQL & "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
				sbSQL = sbSQL & ", [TypeID] = " & .TypeID
				sbSQL = sbSQL & ", [ProductID] = " & .ProductID
				sbSQL = sbSQL & ", [Version] = " & .Version
				sbSQL = sbSQL & ", [DefaultEntry] = " & .DefaultEntry
				sbSQL = sbSQL & ", [Drawing] = " & typConnection.dbcConnector.Str2SQL(.Drawing)
				sbSQL = sbSQL & ", [DrawingReference] = " & typConnection.dbcConnector.Str2SQL(.DrawingReference)
				sbSQL = sbSQL & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
				sbSQL = sbSQL & ", [YearText] = " & typConnection.dbcConnector.Str2SQL(.YearText)
				sbSQL = sbSQL & ", [LastUpdated] = getdate() "
				sbSQL = sbSQL & ", [Active] = " & .Active
				sbSQL = sbSQL & " WHERE "
				sbSQL = sbSQL & " [ID] "
				sbSQL = sbSQL & " = "
				sbSQL = sbSQL & .ID
			End With
		Catch err As Exception
			sbSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return sbSQL
	End Function
	''' <summary>
	''' sCondition is appended verbatim after FROM, so it must begin with WHERE (or be empty for all
	''' rows). The column list is the set Populate_MFG_BOM reads by name.
	''' </summary>
	Public Shared Function GetSQL_MFG_BOM(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sbSQL As String = ""
		Try
			sbSQL = " SELECT "
			sbSQL = sbSQL & "  [ID] "
			sbSQL = sbSQL & ", [Name] "
			sbSQL = sbSQL & ", [TypeID] "
			sbSQL = sbSQL & ", [ProductID] "
			sbSQL = sbSQL & ", [Version] "
			sbSQL = sbSQL & ", [DefaultEntry] "
			sbSQL = sbSQL & ", [Drawing] "
			sbSQL = sbSQL & ", [DrawingReference] "
			sbSQL = sbSQL & ", [Notes] "
			sbSQL = sbSQL & ", [YearText] "
			sbSQL = sbSQL & ", [LastUpdated] "
			sbSQL = sbSQL & ", [Active] "
			sbSQL = sbSQL & " FROM [MFG_BOM] "
			sbSQL = sbSQL & sCondition
		Catch err As Exception
			sbSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return sbSQL
	End Function
	''' <summary>
	''' Get BOM header row.
	''' </summary>
	''' <param name="lBOMID"></param>
	''' <param name="typConnection"></param>
	''' <returns>BOM header data for this BOMID</returns>
	''' <remarks></remarks>
	Public Shared Function GetBOMHeader(ByVal lBOMID As Int64, ByVal typConnection As IConnectionVars) As cls_MFG_BOM
		Dim typBOM As New LANTAVIA.Entities.cls_MFG_BOM
		Try
			With typConnection
				Dim objDB As IDatabaseInterface = .dbcConnector
				Dim objHandler As Handler = .chlHandler
				Dim strSQL As String = ""
				strSQL = GetSQL_MFG_BOM(typConnection, "WHERE ID = " & lBOMID)
				Dim dtsData As DataSet = objDB.GetDataSet(strSQL)
				typBOM = Populate_MFG_BOM(typConnection, dtsData)
			End With
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return typBOM
	End Function
	''' <summary>
	''' Get the Default BOM for the product.
	''' </summary>
	''' <param name="lProductID">Product to get the BOM for.</param>
	''' <param name="typConnection">DB and Handler</param>
	''' <returns>BOM ID</returns>
	''' <remarks>If no default BOM then the function returns zero</remarks>
	Public Shared Function GetDefaultBOMID(lProductID As Int64, ByVal typConnection As IConnectionVars) As Int64
		Dim lBOMID As Int64 = 0
		Try
			Dim sSQL As String = ""
			sSQL = "SELECT TOP 1 ID FROM MFG_BOM WHERE ProductID = " & lProductID
			sSQL &= " AND DefaultEntry = 1  "
			sSQL &= " ORDER BY DefaultEntry DESC, Active DESC , ID DESC "
			Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.False Then
				lBOMID = dtsData.Tables(0).Rows(0)("ID")
			End If
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return lBOMID
	End Function
	''' <summary>
	''' Get the Default BOM ID for the Named BOM.
	''' </summary>
	''' <param name="sBOMName">Named BOM name to get the BOM for.</param>
	''' <param name="typConnection">DB and Handler</param>
	''' <returns>BOM ID</returns>
	''' <remarks>If no default BOM then the function returns zero</remarks>
	Public Shared Function GetDefaultBOMID(sBOMName As String, ByVal typConnection As IConnectionVars) As Int64
		Dim lBOMID As Int64 = 0
		Try
			Dim sSQL As String = ""
			sSQL = "SELECT TOP 1 ID FROM MFG_BOM "
			sSQL &= " WHERE Name = " & typConnection.dbcConnector.Str2SQL(sBOMName)
			sSQL &= " AND DefaultEntry = 1  "
			sSQL &= " ORDER BY DefaultEntry DESC, Active DESC , ID DESC "
			Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.False Then
				lBOMID = dtsData.Tables(0).Rows(0)("ID")
			End If
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return lBOMID
	End Function
	''' <summary>
	''' Get the latest version of the Active BOM for the product.
	''' </summary>
	''' <param name="lProductID">Product to get the BOM for.</param>
	''' <param name="typConnection">DB and Handler</param>
	''' <returns>BOM ID</returns>
	''' <remarks>If no active BOM then the function returns zero</remarks>
	Public Shared Function GetLatestBOMID(lProductID As Int64, ByVal typConnection As IConnectionVars, Optional ByVal bActiveOnly As Boolean = True) As Int64
		Dim lBOMID As Int64 = 0
		Try
			Dim sSQL As String = ""
			sSQL = "SELECT TOP 1 ID FROM MFG_BOM WHERE ProductID = " & lProductID
			If bActiveOnly Then sSQL &= " AND Active = 1  "
			sSQL &= " ORDER BY Version DESC , ID DESC "
			Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.False Then
				lBOMID = dtsData.Tables(0).Rows(0)("ID")
			End If
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return lBOMID
	End Function
	''' <summary>
	''' Get BOM ID for the version.
	''' </summary>
	''' <param name="lOldBOMID">Old BOM ID</param>
	''' <param name="lProductID">ProductID wanted</param>
	''' <returns>The active BOM ID for the version</returns>
	''' <remarks></remarks>
	Public Shared Function GetActiveBOMID_Version(ByVal lOldBOMID As Int64, ByVal lProductID As Int64, ByVal typConnection As IConnectionVars) As Int64
		Dim lNewVersionID As Int64 = 0
		Try
			Dim strSQL As String = ""
			Dim dtsVers As DataSet
			Dim tParentBOM_Old As New LANTAVIA.Entities.cls_MFG_BOM
			' With no old BOM (ID 0) this ProductID stays 0, so any positive lProductID counts as
			' a product change below.
			tParentBOM_Old.ProductID = 0
			If lOldBOMID > 0 Then
				tParentBOM_Old = GetBOMHeader(lOldBOMID, typConnection)
				' A product of 0 means "same product as the old BOM".
				If lProductID = 0 Then lProductID = tParentBOM_Old.ProductID		' Change to the same product

				If lProductID = tParentBOM_Old.ProductID And tParentBOM_Old.Active = YesNoType.Yes Then
					' Keep the same BOM
					Return tParentBOM_Old.ID		' Keep the same BOM
				End If
			End If
			' Example: old BOM 30 belongs to product 12 and the caller asks for product 18, so the
			' result is product 18's default BOM, or 0 if it has none.
			If lProductID > 0 And (tParentBOM_Old.ProductID <> lProductID) Then
				lNewVersionID = GetDefaultBOMID(lProductID, typConnection)
				Return lNewVersionID
			End If
			lNewVersionID = 0
			' Reached when the old BOM is inactive and the product is unchanged. Example: BOM 30
			' at version 2 is inactive, and active versions 3 (ID 31) and 4 (ID 35) exist, so the
			' earliest row in YearText, Version, ID order, here 31, is returned.
			strSQL = "SELECT ID FROM MFG_BOM WHERE Active = 1 AND ProductID = " & tParentBOM_Old.ProductID
			strSQL &= " AND Version > " & tParentBOM_Old.Version
			strSQL &= " ORDER BY YearText, Version, ID  "
			dtsVers = typConnection.dbcConnector.GetDataSet(strSQL)
			If typConnection.dbcConnector.DatasetIsEmpty(dtsVers) = TrueFalseErrorType.False Then
				lNewVersionID = dtsVers.Tables(0).Rows(0)("ID")
			End If
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return lNewVersionID
	End Function
	''' <summary>
	''' Get the BOM elements used in a job/workorder
	''' </summary>
	''' <param name="sWhere">Condition defining the select statement</param>
	''' <param name="bIsAddedBOM">True - add BOM data but not the Header for Jobs and Workorders</param>
	''' <param name="typConnection">DB and handler object</param>
	''' <param name="bCheckExistRouting">Check if Routing exists for this BOM</param>
	''' <param name="sOrderProcessesBy">SQL 'ORDER BY' to order processes in BOM (MANU options table)</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetMFG_BOM(
			 ByVal sWhere As String,
			 ByVal bIsAddedBOM As Boolean,
			 ByVal typConnection As IConnectionVars,
			 Optional ByVal bCheckExistRouting As Boolean = False,
			 Optional ByVal sOrderProcessesBy As String = " ",
			 Optional ByVal bApplyWastage As Boolean = False) As cls_MFG_BOM
		Dim typBOM As New LANTAVIA.Entities.cls_MFG_BOM
		Try
			Dim strSQL As String = ""
			strSQL = GetSQL_MFG_BOM(typConnection, sWhere)
			Dim dtsBOM As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			typBOM = Populate_MFG_BOM(typConnection, dtsBOM)
			' When an active default routing uses this BOM, the routing's ID and issue number are
			' recorded, and _OriginalID is set to the BOM's own ID, so a later save flagged with
			' _MakeOldInactive retires this version.
			If bCheckExistRouting Then
				' check the BOM for existing routing.
				strSQL = "SELECT ID, IssueNo FROM MFG_RoutingDetail WHERE BOMID = " & typBOM.ID
				strSQL &= " AND MFG_RoutingDetail.Active = " & YesNoType.Yes
				strSQL &= " AND DefaultEntry = " & YesNoType.Yes

				dtsBOM = typConnection.dbcConnector.GetDataSet(strSQL)
				Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBOM)
					Case TrueFalseErrorType.ErrorHasOccurred
						' Error has occurred, get last error and display error message
						typBOM = New cls_MFG_BOM
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
						Return typBOM
					Case TrueFalseErrorType.True
					'No Routing for this BOM and it goes no further
					Case TrueFalseErrorType.False
						' Existing Routing for BOMID
						typBOM._IncludedInRouting = True
						typBOM._ExistRoutingID = dtsBOM.Tables(0).Rows(0)("ID")
						typBOM._ExistRoutingIssueNo = dtsBOM.Tables(0).Rows(0)("IssueNo").ToString
						typBOM._OriginalID = typBOM.ID		' Keep the existing BOM ID
						typBOM._OriginalVersion = typBOM.Version
				End Select

				' Now check Processes and their level : 0. Note only check direct descendants.
				strSQL = " SELECT TOP 1 MFG_BOMProcess.ID "
				strSQL &= " FROM MFG_BOMProcess "
				strSQL &= " INNER JOIN MFG_RoutingDetail ON MFG_RoutingDetail.BOMID = MFG_BOMProcess.BOMID "
				strSQL &= " WHERE MFG_BOMProcess.OtherBOMID = " & typBOM.ID
				strSQL &= " AND MFG_RoutingDetail.Active = " & YesNoType.Yes

				dtsBOM = typConnection.dbcConnector.GetDataSet(strSQL)
				Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBOM)
					Case TrueFalseErrorType.ErrorHasOccurred
						' Error has occurred, get last error and display error message
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
						typBOM = New cls_MFG_BOM
						Return typBOM
					Case TrueFalseErrorType.True
					'This BOM is not used in routing and it goes no furthur
					Case TrueFalseErrorType.False
						typBOM._IncludedInRouting = True
				End Select
			End If

			' Passed by reference as lMaxPosition down every recursive GetBOMData call, so all
			' expanded levels share one counter, seeded from the current clock ticks.
			Dim lLastUpdated As Long = Now.Ticks
			Dim typProcesses() As LANTAVIA.Entities.cls_MFG_BOMProcess = GetBOMData(typBOM.ID, 0, 0, typConnection, lLastUpdated, bIsAddedBOM, , sOrderProcessesBy, bApplyWastage)
			typBOM.Processes = typProcesses
			' The first row is the BOM's root line, and it is shown with the BOM name.
			If typProcesses.Length > 0 Then typProcesses(0)._Description = typBOM.Name
			If typBOM.ProductID > 0 Then
				typBOM._ProductImage = clsProduct.GetProductImage(typBOM.ProductID, typConnection)
				Dim typProduct As cls_Product = clsProduct.GetProduct(typConnection, typBOM.ProductID, False, True)
				typBOM._ProductCustomerID = typProduct.CustomerID
				' A product with no customer is stored as -1 rather than 0; the customer's parent
				' is looked up only when a real customer ID exists.
				If typBOM._ProductCustomerID = 0 Then typBOM._ProductCustomerID = -1
				typBOM._ProductCustomerParentID = 0
				If typProduct.CustomerID > 0 Then
					typBOM._ProductCustomerParentID = clsDebtor.GetDebtor(typProduct.CustomerID, typConnection, True, False).ParentID
				End If
			End If
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return typBOM
	End Function
	''' <summary>
	''' Recursively expands a BOM into one flat array: the BOM's own rows in query order, each
	''' followed by the rows of the component BOM it points to. iLoopCntr (by reference) counts the
	''' current depth, iLevel sets display levels, and iParentMultiplier carries the product of
	''' quantities from the levels above, 0 at the top.
	''' </summary>
	Public Shared Function GetBOMData(
				ByVal lBOMID As Int64,
				ByRef iLoopCntr As Integer,
				ByVal iLevel As Integer,
				ByVal typConnection As IConnectionVars,
				Optional ByRef lMaxPosition As Long = 0,
				Optional ByVal bIsAddedBOM As Boolean = False,
				Optional ByVal iParentMultiplier As Integer = 0,
				Optional ByVal sOrderProcessesBy As String = " ",
				Optional ByVal bApplyWastage As Boolean = False) As cls_MFG_BOMProcess()
		Dim typProcesses() As cls_MFG_BOMProcess = {}
		Try
			Dim dtsBOM As DataSet
			Dim iLoop As Int32
			Dim typProcess As cls_MFG_BOMProcess
			Dim typProcessesOtherBOM() As cls_MFG_BOMProcess
			Dim typProcessOtherBOM As cls_MFG_BOMProcess
			Dim iParentMultiplierCalc As Integer = 0
			Dim iOtherLoop As Integer
			Dim typDefaultProduct As New cls_Product

			ReDim typProcesses(-1)
			' Depth and quantity guard: at 50 nested expansions, or once the accumulated
			' multiplier exceeds 100000000, the frmBOM_9 message is shown and this branch returns
			' empty.
			If iLoopCntr = 50 Or iParentMultiplier > 100000000 Then
				typConnection.chlHandler.MLMsg_Handler("frmBOM_9", MsgBoxStyle.Exclamation)
				Return typProcesses
			End If

			' ID 0 has no rows to load.
			If lBOMID = 0 Then Return typProcesses
			dtsBOM = clsBOMProcess.GetBOMProcesses(lBOMID, lMaxPosition, bIsAddedBOM, typConnection, sOrderProcessesBy)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBOM)
				Case TrueFalseErrorType.ErrorHasOccurred
					' Error has occurred, get last error and display error message
					Return typProcesses
				Case TrueFalseErrorType.True
					Return typProcesses
			End Select
			For iLoop = 0 To dtsBOM.Tables(0).Rows.Count - 1
				' The array grows by one slot per row; the new process always goes in the last
				' slot.
				ReDim Preserve typProcesses(typProcesses.Length)
				typProcess = clsBOMProcess.Populate_MFG_BOMProcess(dtsBOM, typConnection, iLoop)
				typProcesses(typProcesses.Length - 1) = typProcess
				typProcess._ParentMultiplier = iParentMultiplier
				' Adjust the quantity to the wastage percent if wastage is > 0. 3 decimal places.
				If bApplyWastage AndAlso Math.Sign(typProcess._ProductWastagePercent) > 0 Then
					typProcess.Quantity = CDec(CDbl(typProcess.Quantity) * (1.0 + CDbl(typProcess._ProductWastagePercent) * 0.01))
					typProcess.Quantity = Math.Round(typProcess.Quantity, 3)
					typProcess.WastagePercentApplied = typProcess._ProductWastagePercent
				End If
				' SOHQuantity is the quantity scaled by every quantity above it. Example: a line
				' of 2 inside a component used 3 times gives 6.
				If iParentMultiplier <> 0 Then
					' Scale the SOH quantity by the parent quantity.
					typProcess.SOHQuantity = typProcess.Quantity * iParentMultiplier
				Else
					typProcess.SOHQuantity = typProcess.Quantity
				End If
				' The root row (TopLevel 1) keeps the caller's level and other rows sit one
				' deeper. For a top call with level 0, the root is 0 and its lines are 1; a
				' component expanded from there has its root at 1 and its lines at 2.
				If typProcess.TopLevel = 1 Then
					typProcess.Level = iLevel
				Else
					typProcess.Level = iLevel + 1
				End If
				' A line pointing at its own BOM would recurse forever, so its link is cut and it
				' stays a plain line.
				If typProcess.OtherBOMID = typProcess.BOMID Or typProcess.OtherBOMID = lBOMID Then
					' Can't call itself.
					typConnection.chlHandler.MLMsg_Handler("frmBOM_9", MsgBoxStyle.Exclamation)
					clsCommonFunctions.DebugWriteline("clsBOM ***ERR***  BOM refers to itself BOMID:" & typProcess.BOMID)
					typProcess.OtherBOMID = 0
				End If
				If typProcess._ProductMakeItem = 0 Then
					' Product does not need to be made
					typProcess.OtherBOMID = 0
				End If
				' The child multiplier is held in an Integer, so fractional products are rounded.
				' Example: 3 × 2.5 = 7.5 is stored as 8.
				If typProcess.OtherBOMID > 0 Then
					' Need to change the quantity to include the parent quantity.
					If iParentMultiplier <> 0 Then
						iParentMultiplierCalc = iParentMultiplier * typProcess.Quantity
					Else
						iParentMultiplierCalc = typProcess.Quantity
					End If

					' Get assembly BOM
					iLoopCntr += 1
					typProcessesOtherBOM = GetBOMData(typProcess.OtherBOMID, iLoopCntr, iLevel + 1, typConnection, lMaxPosition, True, iParentMultiplierCalc, sOrderProcessesBy, bApplyWastage)
					If iLoopCntr >= 49 Then
						'Too far down in the one assembly. Prevent infinite DB loop (SQL times out) and infinit memory error
						clsCommonFunctions.DebugWriteline("clsBOM(476) loop protect:" & iLoopCntr)
						Continue For
					Else
						iLoopCntr -= 1
					End If
					If typProcessesOtherBOM.Length > 0 Then
						' The component's first row is its own root. It is not copied into this
						' array; its ID is remembered on the parent line instead.
						typProcessOtherBOM = typProcessesOtherBOM(0)
						typProcess._OtherBOMNodeID = typProcessOtherBOM.ID
						typProcess.OtherBOMName = typProcess._Description
						typProcessOtherBOM.DebitAssemblyOnly = typProcess.DebitAssemblyOnly		' Place the parent's debit only value in the BOM header for later routing default.
						' Everything after the component's root is appended, including rows the
						' deeper call already expanded. All of it is flagged as added, and under a
						' debit-assembly-only parent all of it gets a zero stock quantity.
						For iOtherLoop = 1 To typProcessesOtherBOM.Length - 1
							ReDim Preserve typProcesses(typProcesses.Length)
							typProcess = typProcessesOtherBOM(iOtherLoop)
							If typProcessOtherBOM.DebitAssemblyOnly = YesNoType.Yes Then
								typProcess._ParentDebitAssemblyOnly = True
								typProcess.SOHQuantity = 0
							End If
							typProcess._IsAddedBOM = YesNoType.Yes		' indicate these processes were added
							typProcesses(typProcesses.Length - 1) = typProcess
						Next
					End If
				End If
			Next
			' Added rows take their SortingPosition as their ID, so they no longer match
			' MFG_BOMProcess IDs. SaveBOMData never writes them. This BOM's own rows point at
			' their parent's SortingPosition too; deeper rows were renumbered by their own call.
			If bIsAddedBOM = True Then
				' Break sort links
				For iLoop = 0 To typProcesses.Length - 1
					typProcess = typProcesses(iLoop)
					' Example: a row with ID 812 and SortingPosition 5 becomes ID 5, and a row of
					' the same BOM whose ParentID is 812 is given 5 from the lookup in the
					' original table.
					typProcess.ID = typProcess.SortingPosition
					Dim drwParents() As DataRow = dtsBOM.Tables(0).Select("[ID] = " & typProcess.ParentID)
					If typProcess.BOMID = lBOMID AndAlso drwParents.Length > 0 Then typProcess.ParentID = CLng(drwParents(0)("SortingPosition"))
				Next
			End If
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return typProcesses
	End Function
	''' <summary>Checks for the existence of other records</summary>
	''' <param name="sCode">Code to test for existence</param>
	''' <param name="typConnection">Database connector and handler</param>
	''' <returns>True if records exist that match the Code else False</returns>
	''' <remarks></remarks>
	Public Shared Function IsExistMFG_BOM(ByVal sCode As String, ByVal lProductID As Int64, ByVal lExceptID As Int64, ByVal typConnection As IConnectionVars) As Boolean
		Try
			Dim sCondition As String = ""
			Dim sStatement As String = ""

			'Create the condition for the search (exclude current ID)
			sCondition = " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode)
			sCondition &= " AND [ID] <> " & lExceptID
			sCondition &= " AND [ProductID] <> " & lProductID

			'Create the statement for IsExistMFG_BOM
			sStatement = GetSQL_MFG_BOM(typConnection, sCondition)

			'Execute sql statement in the database
			Dim dtsDim As DataSet = typConnection.dbcConnector.GetDataSet(sStatement)

			'Test for errors
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDim)
				Case TrueFalseErrorType.ErrorHasOccurred
					'Error has occured, get last error and display error message
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return True
				Case TrueFalseErrorType.True
					'No Items found so return false
					Return False
				Case TrueFalseErrorType.False
					' found duplicate product
					Return True
			End Select
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
			Return True
		End Try
	End Function
	''' <summary>
	''' Starts from the first root node with no multiplier, so quantities are left alone and only
	''' node text is rebuilt; BeginUpdate and EndUpdate hold back redrawing while the tree is
	''' walked.
	''' </summary>
	Public Shared Sub RefreshChildNodes(
			ByVal trv As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList,
			ByVal hstProcessNodes As Hashtable,
			ByVal eDisplay As AdvancedTextBox.DisplayMode,
			ByVal typConnection As IConnectionVars)
		Try
			If trv.Nodes.Count = 0 Then Return
			trv.BeginUpdate()
			RefreshChildNodes(trv.Nodes(0), Nothing, hstProcessNodes, eDisplay, typConnection, False)
			trv.EndUpdate()
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
	End Sub
	''' <summary>
	''' Visits each direct child through RefreshAllNodes, which calls back here for its own
	''' children, so the two methods together walk the whole subtree depth-first.
	''' </summary>
	Public Shared Sub RefreshChildNodes(
			ByVal ndeNode As LANTAVIA_DX_TreeListNode,
			ByVal iParentMultiplier As Integer?,
			ByVal hstProcessNodes As Hashtable,
			ByVal eDisplay As AdvancedTextBox.DisplayMode,
			ByVal typConnection As IConnectionVars,
			Optional ByVal bUpdateSOHQuantity As Boolean = False)
		Try
			For Each nde As LANTAVIA_DX_TreeListNode In ndeNode.Nodes
				RefreshAllNodes(nde, iParentMultiplier, hstProcessNodes, eDisplay, typConnection, bUpdateSOHQuantity)
			Next
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
	End Sub
	''' <summary>
	''' hstProcessNodes maps each node's Tag to its process. When a multiplier is given, it is
	''' stored on the process, optionally applied to SOHQuantity, and multiplied into the value
	''' passed to the children of a component-BOM node.
	''' </summary>
	Public Shared Sub RefreshAllNodes(
			ByVal ndeNode As LANTAVIA_DX_TreeListNode,
			ByVal iParentMultiplier As Integer?,
			ByVal hstProcessNodes As Hashtable,
			ByVal eDisplay As AdvancedTextBox.DisplayMode,
			ByVal typConnection As IConnectionVars,
			Optional ByVal bUpdateSOHQuantity As Boolean = False)
		Try
			Dim typProcess As cls_MFG_BOMProcess
			' A Tag missing from the table gives Nothing, and the member accesses below throw into
			' the catch, so that node and its subtree are not refreshed.
			typProcess = hstProcessNodes.Item(ndeNode.Tag)
			If iParentMultiplier.HasValue Then
				typProcess._ParentMultiplier = iParentMultiplier
				If bUpdateSOHQuantity Then
					If iParentMultiplier <> 0 Then
						typProcess.SOHQuantity = typProcess.Quantity * iParentMultiplier.Value
					Else
						typProcess.SOHQuantity = typProcess.Quantity
					End If
				End If
				If typProcess.OtherBOMID > 0 Then
					' A nullable Integer used as a condition is True when non-zero. Example:
					' multiplier 3 on a component line of quantity 2 passes 6 to its children.
					' Because the parameter is ByVal, siblings still receive the original 3.
					If iParentMultiplier Then
						iParentMultiplier = CInt(typProcess.Quantity * iParentMultiplier)
					Else
						' CInt rounds half to even, so a quantity of 2.5 passes 2 and 3.5 passes
						' 4.
						iParentMultiplier = CInt(typProcess.Quantity)		' Must be zero
					End If
				End If
			End If
			Dim sText As String = GetNodeText(typProcess, eDisplay, typConnection)
			ndeNode.SetValue(0, sText)

			RefreshChildNodes(ndeNode, iParentMultiplier, hstProcessNodes, eDisplay, typConnection, bUpdateSOHQuantity)
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Builds a node caption from the display mode plus the quantity. Example in
	''' code-and-description mode, for a non-root line of quantity 2 under a multiplier of 3:
	''' "[code] description  (2 uom) x 3", with numbers formatted by mlpProcessor.
	''' </summary>
	Public Shared Function GetNodeText(
			ByVal typProcess As cls_MFG_BOMProcess,
			ByVal eDisplay As AdvancedTextBox.DisplayMode,
			ByVal typConnection As IConnectionVars) As String
		Dim sText As String = ""
		Try
			Select Case eDisplay
				Case AdvancedTextBox.DisplayMode.Codes
					sText = typProcess._ProductCode
				Case AdvancedTextBox.DisplayMode.Descriptions
					sText = typProcess._ProductDesc
				Case AdvancedTextBox.DisplayMode.Codes_Descriptions
					sText = "[" & typProcess._ProductCode & "] " & typProcess._ProductDesc
			End Select
			sText = sText & "  (" & typConnection.mlpProcessor.FormatNumber(typProcess.Quantity, "Decimal")
			' Component-BOM lines and ordinary lines keep the built text. A root row that is not a
			' component reference has that text thrown away and replaced by its _Description,
			' which GetMFG_BOM sets to the BOM name.
			If typProcess.OtherBOMID > 0 Or typProcess.TopLevel = 0 Then
				'Root is not a product
				If typProcess.TopLevel = 0 Then
					sText = sText & " " & typProcess._UOMCode
				End If
				sText &= ")"
				If typProcess._ParentMultiplier <> 0 Then
					sText = sText & " x " & typConnection.mlpProcessor.FormatNumber(typProcess._ParentMultiplier, "Decimal")
				End If
			Else
				sText = typProcess._Description
			End If
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return sText
	End Function
	''' <summary>
	''' Checks the buttons in the order code, description, both, and the first checked one wins.
	''' With none checked, or on an error, the result is Invisible, which gives the node text no
	''' product prefix.
	''' </summary>
	Public Shared Function GetDisplayMode(
			ByVal rdoCode As LANTAVIA_DX_RadioButton,
			ByVal rdoDesc As LANTAVIA_DX_RadioButton,
			ByVal rdoBoth As LANTAVIA_DX_RadioButton,
			ByVal typConnection As IConnectionVars) As AdvancedTextBox.DisplayMode
		Try
			If rdoCode.Checked = True Then
				Return AdvancedTextBox.DisplayMode.Codes
			ElseIf rdoDesc.Checked = True Then
				Return AdvancedTextBox.DisplayMode.Descriptions
			ElseIf rdoBoth.Checked = True Then
				Return AdvancedTextBox.DisplayMode.Codes_Descriptions
			End If
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return AdvancedTextBox.DisplayMode.Invisible
	End Function
	''' <summary>
	''' Same precedence as the radio-button overload, for check boxes.
	''' </summary>
	Public Shared Function GetDisplayMode(
			ByVal rdoCode As LANTAVIA_DX_Checkbox,
			ByVal rdoDesc As LANTAVIA_DX_Checkbox,
			ByVal rdoBoth As LANTAVIA_DX_Checkbox,
			ByVal typConnection As IConnectionVars) As AdvancedTextBox.DisplayMode
		Try
			If rdoCode.Checked Then
				Return AdvancedTextBox.DisplayMode.Codes
			ElseIf rdoDesc.Checked = True Then
				Return AdvancedTextBox.DisplayMode.Descriptions
			ElseIf rdoBoth.Checked = True Then
				Return AdvancedTextBox.DisplayMode.Codes_Descriptions
			End If
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return AdvancedTextBox.DisplayMode.Invisible
	End Function
	''' <summary>
	''' Reads the DESCRIPTION_IN_TREE_MANUFACTURING preference (Val turns non-numeric text into 0)
	''' and maps it through the DEF_DISPLAY_IN_TREE enum. Results 0, 1 and 2 check the code,
	''' description and both buttons. Any other result, or a Nothing preference, leaves the buttons
	''' unchanged.
	''' </summary>
	Public Shared Sub SetTreeDisplayRadioButtons(
			ByVal rdoCode As LANTAVIA_DX_RadioButton,
			ByVal rdoDesc As LANTAVIA_DX_RadioButton,
			ByVal rdoBoth As LANTAVIA_DX_RadioButton,
			ByVal typConnection As IConnectionVars,
			ByVal typPreference As clsDefaultValueVar)
		Try
			If typPreference Is Nothing Then Return

			Dim sdisplaymemo As Long = CLng(Val(typPreference.GetValue("DESCRIPTION_IN_TREE_MANUFACTURING")))
			Select Case clsParamVar.GetEnum(typConnection, "DEF_DISPLAY_IN_TREE", sdisplaymemo)
				Case 0
					rdoCode.Checked = True
				Case 1
					rdoDesc.Checked = True
				Case 2
					rdoBoth.Checked = True
			End Select
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
	End Sub
	''' <summary>
	''' Same mapping as the radio-button overload, for check boxes.
	''' </summary>
	Public Shared Sub SetTreeDisplayRadioButtons(
											ByVal rdoCode As LANTAVIA_DX_Checkbox,
											ByVal rdoDesc As LANTAVIA_DX_Checkbox,
											ByVal rdoBoth As LANTAVIA_DX_Checkbox,
											ByVal typConnection As IConnectionVars,
											ByVal typPreference As clsDefaultValueVar)
		Try
			If typPreference Is Nothing Then Return

			Dim sdisplaymemo As Long = CLng(Val(typPreference.GetValue("DESCRIPTION_IN_TREE_MANUFACTURING")))
			Select Case clsParamVar.GetEnum(typConnection, "DEF_DISPLAY_IN_TREE", sdisplaymemo)
				Case 0
					rdoCode.Checked = True
				Case 1
					rdoDesc.Checked = True
				Case 2
					rdoBoth.Checked = True
			End Select
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
	End Sub
	''' <summary>
	''' Makes lBOMID the product's only default BOM, but only when the BOM is active. The clear-all
	''' statement runs first so the second statement leaves exactly this row set to 1.
	''' </summary>
	Public Shared Function MakeBOMDefault(ByVal lBOMID As Int64, ByVal lProductID As Int64, ByVal typConnection As IConnectionVars) As Boolean
		Dim bResult As Boolean
		Try
			Dim strSQL As String = ""
			strSQL = " SELECT Active FROM MFG_BOM WHERE ID = " & lBOMID
			Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
				Case TrueFalseErrorType.ErrorHasOccurred
					' Error has occurred, get last error and display error message
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False
				Case TrueFalseErrorType.True
				Case TrueFalseErrorType.False
					' A stored Active of No shows the clsBOM_3 message and changes nothing.
					If dtsData.Tables(0).Rows(0)("Active") = YesNoType.No Then
						' Can't be active
						typConnection.chlHandler.MLMsg_Handler("clsBOM_3", MsgBoxStyle.Exclamation)
						Return False
					End If
			End Select
			' Clear the default from the product's other BOMs
			strSQL = "UPDATE MFG_BOM SET DefaultEntry = 0 WHERE ProductID = " & lProductID & vbNewLine
			strSQL &= " UPDATE MFG_BOM SET DefaultEntry = 1 WHERE ID = " & lBOMID
			bResult = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function
	''' <summary>
	''' Activating just sets the flag. Deactivating the default BOM is refused while another active
	''' BOM exists for the product. Any deactivation also deactivates the BOM's routing details, in
	''' the same CompleteTransaction call.
	''' </summary>
	Public Shared Function SetBOMActiveFlag(ByVal lBOMID As Int64, ByVal lProductID As Int64, ByVal iDefaultEntry As Integer, ByVal bActive As Boolean, ByVal typConnection As IConnectionVars) As Boolean
		Dim bResult As Boolean
		Try
			Dim strSQL As String = ""
			Dim dtsData As DataSet
			Dim eActive As YesNoType
			If bActive Then
				eActive = YesNoType.Yes
			Else
				eActive = YesNoType.No
				If iDefaultEntry = 1 Then
					' make sure no other BOMs are default.
					strSQL = "SELECT TOP 1 ID FROM MFG_BOM WHERE ProductID = " & lProductID
					strSQL &= " AND Active = " & YesNoType.Yes
					strSQL &= " AND ID <> " & lBOMID		' Except the curr BOM
					dtsData = typConnection.dbcConnector.GetDataSet(strSQL)
					Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
						Case TrueFalseErrorType.ErrorHasOccurred
							typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
							Return False
						Case TrueFalseErrorType.False
							' Found a default BOM for the product.
							typConnection.chlHandler.MLMsg_Handler("clsBOM_2", MsgBoxStyle.Exclamation)
							Return False
					End Select
				End If
			End If
			strSQL &= " UPDATE MFG_BOM SET Active = " & eActive & " WHERE ID = " & lBOMID
			If eActive = YesNoType.No Then
				strSQL &= " UPDATE MFG_RoutingDetail SET Active = 0 WHERE BOMID = " & lBOMID
			End If
			bResult = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function
	''' <summary>
	''' Looks up one BOM for the iGetDetails contract. An ID search ignores the active flag; a code
	''' search matches the name among active BOMs; a description search matches only ID 0. More than
	''' one hit counts as a failure, so a name shared by several active versions does not resolve.
	''' sDescription is always returned empty.
	''' </summary>
	Public Function GetDetails(
			ByRef lID As Long,
			ByRef sCode As String,
			ByRef sDescription As String,
			ByVal sSearch1 As String,
			ByVal sSearch2 As String,
			ByVal eSearch As eSearchField,
			ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails

		Try
			Dim strSQL As String = ""

			' An empty code cannot match anything, so the search ends at once and returns False.
			If eSearch = eSearchField.Code AndAlso sCode = "" Then Exit Function

			'SELECT Statements
			strSQL &= " SELECT "
			strSQL &= "    MFG_BOM.[ID] "
			strSQL &= "  , MFG_BOM.Name "

			'FROM Statement
			strSQL &= " FROM "
			strSQL &= "   [MFG_BOM]"

			Select Case eSearch
				Case eSearchField.ID
					strSQL &= " WHERE [ID] = " & lID

				Case Else
					'WHERE Statement
					strSQL &= " WHERE "

					Select Case eSearch
						Case eSearchField.Code
							strSQL &= " [Name] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

						Case eSearchField.Description
							strSQL &= " [ID] = 0 "
						Case eSearchField.ErrorSearch
							'Do nothing
					End Select
					strSQL &= " AND Active = " & YesNoType.Yes
			End Select

			Dim dtsData As DataSet = chlHandler.DatabaseObject.GetDataSet(strSQL)

			Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
				Case TrueFalseErrorType.ErrorHasOccurred
					'Error has occured, get last error and display error message
					chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)

					Return False
				Case TrueFalseErrorType.True
					'No Items found so reset controls
					Return False
				Case TrueFalseErrorType.False
					' Two or more rows mean the name is ambiguous, so nothing is returned through
					' the ByRef arguments.
					If dtsData.Tables(0).Rows.Count > 1 Then

						Return False
					Else
						sCode = dtsData.Tables(0).Rows(0)("Name")
						sDescription = ""
						lID = dtsData.Tables(0).Rows(0)("ID")

						Return True
					End If
			End Select
		Catch err As Exception
			chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Exclamation)
		End Try

		Return False
	End Function
	''' <summary>
	''' A HIDE_BOM_DRAWING value of 1 shows the document-storage panel in place of the drawing
	''' panel. Any other value, including text that Val turns into 0, shows the drawing panel, so
	''' exactly one of the two is visible.
	''' </summary>
	Public Shared Sub ShowOrHideBOMDrawingPanel(ByRef pnlDrawing As Panel, pnlDocumentStorage As Panel, ByVal typConnection As IConnectionVars)
		Try
			If _typBOMClientPref Is Nothing Then _typBOMClientPref = New clsDefaultValueVar(typConnection, "BOM")
			Select Case CLng(Val(_typBOMClientPref.GetValue("HIDE_BOM_DRAWING")))
				Case 1
					pnlDrawing.Visible = False
					pnlDocumentStorage.Visible = True
				Case Else
					pnlDocumentStorage.Visible = False
					pnlDrawing.Visible = True
			End Select
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
	End Sub
	''' <summary>
	''' Same rule as the WinForms Panel overload, for the custom panel type.
	''' </summary>
	Public Shared Sub ShowOrHideBOMDrawingPanel(ByRef pnlDrawing As LANTAVIA_DX_Panel, pnlDocumentStorage As LANTAVIA_DX_Panel, ByVal typConnection As IConnectionVars)
		Try
			If _typBOMClientPref Is Nothing Then _typBOMClientPref = New clsDefaultValueVar(typConnection, "BOM")
			Select Case CLng(Val(_typBOMClientPref.GetValue("HIDE_BOM_DRAWING")))
				Case 1
					pnlDrawing.Visible = False
					pnlDocumentStorage.Visible = True
				Case Else
					pnlDocumentStorage.Visible = False
					pnlDrawing.Visible = True
			End Select
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
	End Sub
	''' <summary>
	''' Replace one BOM Version with another.
	''' </summary>
	''' <param name="lOldBOMVersionBOMID">MFG_BOMProcess.BOMID where old OtherBOMID = MFG_BOM.ID to process </param>
	''' <param name="lNewBOMVersionBOMID"></param>
	''' <param name="bCreateNewVer">TRUE = create new BOM Version for old BOMID</param>
	''' <param name="bMakeDefault">TRUE = new BOM Version becomes Default BOM</param>
	''' <param name="bMakeOldInactive">TRUE = old replaced BOM becomes Inactive</param>
	''' <param name="iLevel">Recursing level routine uses to terminate</param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ReplaceBOMProducts(
			ByVal lBOMID As Int64,
			ByVal lOldProductID As Int64,
			ByVal lOldBomVersionBOMID As Int64,
			ByVal lNewProductID As Int64,
			ByVal lNewBomVersionBOMID As Int64,
			ByVal bCreateNewVer As Boolean,
			ByVal bMakeDefault As Boolean,
			ByVal bMakeOldInactive As Boolean,
			ByVal iLevel As Integer,
			ByVal typConnection As clsConnectionVars,
			Optional ByVal bIsRemoveProduct As Boolean = False,
			Optional ByVal decNewQty As Decimal = 0,
			Optional ByVal lLineID As Int64 = 0) As Int64

		' Counts the depth of the mutual recursion with ReplaceBOMVersions, which refuses to go
		' past 50.
		iLevel += 1
		'Replace The product with another for an other BOM with a BOM and BOM Version.
		Try
			Dim strSQL As String = ""
			Dim bResult As Boolean
			Dim myRoutingGeneral As New LANTAVIA.Entities.cls_MFG_RoutingDetail
			Dim lNewBOMID As Int64 = 0
			Dim lRoutingID As Int64 = 0
			Dim typProduct As New LANTAVIA.Entities.cls_Product
			Dim sProductDesc As String = ""
			Dim lOldBOMID As Int64 = lBOMID
			Dim lCurrentBom As Int64 = lBOMID
			Dim tParentBOM_Old As New LANTAVIA.Entities.cls_MFG_BOMProcess
			If lNewProductID > 0 Then
				typProduct = clsProduct.GetProduct(typConnection, lNewProductID, False, False)
			End If
			' Used when no quantity or target version is given. With a new product, that product's
			' default BOM is the target, and its routing supplies a work centre; without one there
			' is nothing to substitute, so 0 is returned. Version swaps from ReplaceBOMVersions
			' pass a target version and skip this.
			If Not bIsRemoveProduct AndAlso decNewQty <= 0 AndAlso lNewBomVersionBOMID <= 0 Then
				' need to find default BOM Version
				If lNewProductID > 0 Then
					lNewBomVersionBOMID = clsBOM.GetDefaultBOMID(lNewProductID, typConnection)
					myRoutingGeneral = clsRoutingDetail.GetMFG_RoutingDetail(" WHERE BOMID = " & lNewBomVersionBOMID, typConnection, False)
				Else
					Return 0 ' No New Version
				End If
			End If
			lCurrentBom = lOldBOMID
			If bCreateNewVer Then
				'Create a New Version of Old BOM
				Dim typBOM_Old As LANTAVIA.Entities.cls_MFG_BOM = GetBOMHeader(lOldBOMID, typConnection)
				' Copying an inactive BOM would version a retired row, so the product's current
				' default BOM is copied instead, when one exists.
				If typBOM_Old.Active = YesNoType.No Then
					' Make latest version the current BOM
					lNewBOMID = GetDefaultBOMID(typBOM_Old.ProductID, typConnection)
					If lNewBOMID > 0 Then lOldBOMID = lNewBOMID
				End If
				' CopyBOM is told the new version is optional. A BOM never used by a job comes
				' back unchanged and is edited in place, so no parent needs repointing.
				lCurrentBom = CopyBOM(lOldBOMID, bMakeDefault, True, bMakeOldInactive, typConnection)
				If lCurrentBom = 0 Then
					Return 0 ' New version fail 
				End If
			End If
			' The default routing of the BOM being edited; the operation updates below are limited
			' to it.
			lRoutingID = clsRoutingDetail.GetMFG_RoutingDetailDefault(typConnection, lCurrentBom, True, True).ID
			If lNewProductID > 0 And lOldProductID = 0 Then
				' add product to bom
				' Here we need to set  all the details of the part that are not default.

				tParentBOM_Old = clsBOMProcess.GetMFG_BOMProcess("WHERE BOMID = " & lCurrentBom & " AND TopLevel = " & 0 & " ORDER BY SortingPosition DESC", typConnection) ' Find bottom levels
				With tParentBOM_Old
					' ID 0 together with the insert statement makes this a new row with its own
					' identity.
					.ID = 0
					.Quantity = decNewQty
					.UOMID = typProduct.SOH_UOMID
					.DebitAssemblyOnly = LANTAVIA.Enums.YesNoType.Yes
					.SortingPosition += 1
					.ProductID = lNewProductID
					.TopLevel = 0
					.Level = 1
					.OtherBOMID = lNewBomVersionBOMID
					If myRoutingGeneral.WorkCentreID > 0 Then
						.WorkCentreID = myRoutingGeneral.WorkCentreID
					End If
				End With
				strSQL = clsBOMProcess.GetSQL_Insert_MFG_BOMProcess(tParentBOM_Old, typConnection)
				bResult = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
				If Not bResult Then
					Return 0
				End If
			End If
			If bIsRemoveProduct Then
				' Remove this Product From the BOM
				If Not RemoveProductFromBOM(lCurrentBom, lOldProductID, lOldBomVersionBOMID, lRoutingID, typConnection) Then Return 0
			Else
				' A non-zero quantity with no new product means only quantities change; a specific
				' lLineID limits the change to that one line.
				If decNewQty <> 0 AndAlso lNewProductID = 0 Then
					' Change the qty in the current BOM.
					If Not ChangeBOMQuantity(lCurrentBom, lOldProductID, lOldBomVersionBOMID, decNewQty, lLineID, typConnection) Then Return 0
				Else
					' substitute lines with old ID  with new ID
					' using a rotuing that passes is defaults.
					'    Replaces the product and OtherBOMID

					If lNewProductID > 0 And lOldProductID > 0 Then
						' This is a Product not raw material
						strSQL = " UPDATE MFG_BOMProcess "
						strSQL &= " SET OtherBOMID = " & lNewBomVersionBOMID
						strSQL &= ", ProductID = " & lNewProductID
						strSQL &= ", DebitAssemblyOnly = CASE WHEN OtherBOMID = 0 THEN 1 ELSE DebitAssemblyOnly END "
						If myRoutingGeneral.WorkCentreID > 0 Then
							strSQL &= ", WorkCentreID = " & myRoutingGeneral.WorkCentreID
						End If
						strSQL &= ", Quantity = " & decNewQty
						If lLineID > 0 Then
							strSQL &= " WHERE ID = " & lLineID
						Else
							strSQL &= " WHERE BOMID = " & lCurrentBom
							strSQL &= " AND ProductID = " & lOldProductID
							strSQL &= " AND TopLevel <> 1"
							strSQL &= " AND ( OtherBomID <= 0 OR OtherBomID = " & lOldBomVersionBOMID & " )"
						End If
						bResult = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
						clsCommonFunctions.DebugWriteline("clsBOM(989) bom subtitution " & bResult)
						If Not bResult Then
							Return 0 ' Version to Version Fail
						End If
					End If
					' A second pass over lines that still point at some component BOM, limited to
					' the old version when one is given.
					If lOldProductID > 0 AndAlso lNewProductID > 0 Then
						strSQL = " UPDATE MFG_BOMProcess "
						strSQL &= " SET OtherBOMID = " & lNewBomVersionBOMID
						strSQL &= ", ProductID = " & lNewProductID
						strSQL &= ", Quantity = " & decNewQty
						If lLineID > 0 Then
							strSQL &= " WHERE ID = " & lLineID
						Else
							strSQL &= " WHERE BOMID = " & lCurrentBom
							strSQL &= " AND ProductID = " & lOldProductID
							strSQL &= " AND TopLevel <> 1"
							strSQL &= " AND OtherBomID > 0"
							If lOldBomVersionBOMID > 0 Then
								strSQL &= " AND OtherBomID = " & lOldBomVersionBOMID
							End If
						End If
						bResult = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
						clsCommonFunctions.DebugWriteline("clsBOM(1028) bom subtitution " & bResult)
						If Not bResult Then
							Return 0 ' Version to Version Fail
						End If

						' Now update the routing to the same process with the new product.
						sProductDesc = typProduct.ShortDescription
						' Routing operations of this BOM that named the old product are moved to
						' the new one. This runs through ExecSQL on its own, and its result is
						' only logged.
						strSQL = " UPDATE MFG_RoutingOperation "
						strSQL &= " SET ProductID = " & lNewProductID
						strSQL &= ", ProductDesc = " & typConnection.dbcConnector.Str2SQL(sProductDesc)
						strSQL &= " WHERE RoutingDetailID = " & lRoutingID
						strSQL &= " AND ProductID = " & lOldProductID
						bResult = typConnection.dbcConnector.ExecSQL(strSQL)
						clsCommonFunctions.DebugWriteline("clsBOM(1041) Routing subtitution " & bResult)
					End If
					' Version-swap mode used by ReplaceBOMVersions: every line of this BOM
					' pointing at the old component version is repointed to the new one.
					If lNewProductID = 0 AndAlso lOldBomVersionBOMID > 0 Then
						strSQL = " UPDATE MFG_BOMProcess "
						strSQL &= " SET OtherBOMID = " & lNewBomVersionBOMID
						strSQL &= " WHERE BOMID = " & lCurrentBom
						strSQL &= " AND OtherBomID = " & lOldBomVersionBOMID
						bResult = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
						clsCommonFunctions.DebugWriteline("clsBOM(1051) " & iLevel & " bom:" & lOldBOMID & " now superceeded to:" & lCurrentBom & " due to replace BOM:" & lOldBomVersionBOMID & " with:" & lNewBomVersionBOMID & " " & bResult)
					End If
				End If
			End If
			'Replace BOM back on the original with the new BOM
			If lOldBOMID <> lCurrentBom Then
				ReplaceBOMVersions(lOldBOMID, lCurrentBom, bCreateNewVer, bMakeDefault, bMakeOldInactive, iLevel, typConnection)
			End If
			Return lCurrentBom
		Catch err As Exception
			clsCommonFunctions.DebugWriteline("clsBOM(988) **ERR bom processes " & err.Message)
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
			Return 0
		End Try
	End Function
	''' <summary>
	''' Remove the product from the BOM
	''' </summary>
	''' <param name="lBOMID">BOM ID affected</param>
	''' <param name="lProductID">Product to remove - zero for all</param>
	''' <param name="lBOMVersionID">Otherbom ID - zero for all</param>
	''' <param name="lRoutingID">Routing ID - zero for no affect</param>
	''' <param name="typConnection"></param>
	''' <returns>True = all statements suceeded.</returns>
	''' <remarks></remarks>
	Private Function RemoveProductFromBOM(
			ByVal lBOMID As Int64,
			ByVal lProductID As Int64,
			ByVal lBOMVersionID As Int64,
			ByVal lRoutingID As Int64,
			ByVal typConnection As IConnectionVars) As Boolean
		Try
			Dim strSQL As String = ""
			strSQL = "DELETE FROM MFG_BOMProcess "
			strSQL &= " WHERE BOMID = " & lBOMID
			strSQL &= " AND ProductID = " & lProductID
			If lBOMVersionID > 0 Then strSQL &= " AND OtherBOMID = " & lBOMVersionID
			strSQL &= vbNewLine & vbNewLine
			' now fix the routing
			strSQL &= " UPDATE MFG_RoutingOperation "
			strSQL &= " SET ProductID = 0"
			strSQL &= ", ProductDesc = ''"
			strSQL &= " WHERE RoutingDetailID = " & lRoutingID
			strSQL &= " AND ProductID = " & lProductID
			Return clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
			Return False 'Cancel 
		End Try
	End Function
	''' <summary>
	''' Change the Qty of the Product in the BOM
	''' </summary>
	''' <param name="lBOMID">BOM ID Affected</param>
	''' <param name="lProductID">Product Affected</param>
	''' <param name="lBOMVersionID">Otherbom ID that must be effected</param>
	''' <param name="decNewQty"></param>
	''' <param name="typConnection"></param>
	''' <returns>True - all go - False = sql fail or some thing else</returns>
	''' <remarks></remarks>
	Private Function ChangeBOMQuantity(
			ByVal lBOMID As Int64,
			ByVal lProductID As Int64,
			ByVal lBOMVersionID As Int64,
			ByVal decNewQty As Decimal,
			ByVal lLineID As Int64,
			ByVal typConnection As clsConnectionVars) As Boolean
		Try
			Dim strSQL As String = ""
			strSQL &= " UPDATE MFG_BOMProcess "
			strSQL &= " SET Quantity = " & decNewQty
			If lLineID > 0 Then
				strSQL &= " WHERE ID = " & lLineID
			Else
				strSQL &= " WHERE BOMID = " & lBOMID
				strSQL &= " AND ProductID = " & lProductID
				If lBOMVersionID > 0 Then
					strSQL &= " AND OtherBOMID = " & lBOMVersionID
				End If
			End If
			Return clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
			Return False
		End Try
	End Function
	''' <summary>
	''' Raised once for each parent BOM finished, and only by the top-level ReplaceBOMVersions call.
	''' </summary>
	Public Event ReportProgress(ByVal iProcessedBoms As Integer, ByVal iTotalBoms As Integer)
	Private Shared _lParentProductID As Int64 = 0
	''' <summary>
	''' Progress totals are Shared, so every instance sees the same counts; only a level-0 call
	''' resets them.
	''' </summary>
	Private Shared _iTotalBoms As Integer = 0
	Private Shared _iProcessedBoms As Integer = 0
	''' <summary>
	''' Finds every active BOM that has a line pointing at the old version and runs
	''' ReplaceBOMProducts on it with no products, which selects the version-swap mode. That call
	''' may create new versions and come back here one level deeper. The individual results are not
	''' checked; False is returned only when the depth exceeds 50.
	''' </summary>
	Public Function ReplaceBOMVersions(ByVal lOldBOMVersionBOMID As Int64, ByVal lNewBOMVersionBOMID As Int64, ByVal bCreateNewVer As Boolean, ByVal bMakeDefault As Boolean, ByVal bMakeOldInactive As Boolean, ByVal iLevel As Integer, ByVal typConnection As IConnectionVars) As Boolean
		Dim strSQL As String = ""
		Dim dtsData As DataSet
		Dim lBOMID As Int64
		Dim iRow As Integer = 0
		' Reset only on the top-level call. Progress is raised only for iLevel 0.
		If iLevel = 0 Then
			_iTotalBoms = 0
			_iProcessedBoms = 0
		End If
		If iLevel > 50 Then
			Return False
		End If
		Try
			' Grouping by BomID gives one row per parent BOM, so MAX just returns that ID. The
			' Active test in WHERE drops unmatched rows, so the LEFT JOIN acts as an inner join.
			strSQL = "SELECT MAX(BPR.BomID) From MFG_BOMProcess BPR"
			strSQL &= " Left Join MFG_BOM BOM on BOM.ID = BPR.BomID   "
			strSQL &= " WHERE BOM.Active = 1 AND OtherBomID = " & lOldBOMVersionBOMID
			strSQL &= " GROUP BY BPR.BomID  "
			strSQL &= " ORDER BY BPR.BomID  "
			dtsData = typConnection.dbcConnector.GetDataSet(strSQL)
			' When the query failed there may be no table, so the debug count is wrapped to keep
			' it from stopping the run.
			Try
				clsCommonFunctions.DebugWriteline("clsBOM (1075) oldBOM:" & lOldBOMVersionBOMID & "used in " & dtsData.Tables(0).Rows.Count & " boms")
			Catch
			End Try
			If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.False Then
				If iLevel = 0 Then
					_iTotalBoms = dtsData.Tables(0).Rows.Count
				End If

				For iRow = 0 To dtsData.Tables(0).Rows.Count - 1
					lBOMID = dtsData.Tables(0).Rows(iRow)(0)
					ReplaceBOMProducts(
						lBOMID,
						0,
						lOldBOMVersionBOMID,
						0,
						lNewBOMVersionBOMID,
						bCreateNewVer,
						bMakeDefault,
						bMakeOldInactive,
						iLevel,
						typConnection)
					If iLevel = 0 Then
						_iProcessedBoms += 1
						RaiseEvent ReportProgress(_iProcessedBoms, _iTotalBoms)
					End If
				Next
			End If
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return True
	End Function
	''' <summary>
	''' Lists the BOMs that use a product (lProductID &gt; 0) or a component BOM (lBOMID). Flat mode
	''' merges one result. Indented mode copies each hit with its Level and child BOM, then searches
	''' where that BOM is used, building a depth-first list. Example: product 5 is in BOM 20 and BOM
	''' 20 is in BOM 31, giving row 20 at Level 1 followed by row 31 at Level 2 with ChildBOMID 20.
	''' </summary>
	Public Shared Sub FindWhereUsed(ByVal typConnection As IConnectionVars,
			ByRef dstAllProduct As DataSet,
			ByVal lProductID As Int64,
			ByVal lBOMID As Int64,
			ByVal iComponentVersion As Integer,
			Optional ByVal iLevel As Integer = 1,
			Optional ByVal bShowActive As Boolean = False,
			Optional ByVal bShowInactive As Boolean = False,
			Optional ByVal sSearchTitle As String = "",
			Optional ByVal sSearchText As String = "",
			Optional ByVal bIntended As Boolean = False)

		Try
			Dim strSQL As String = ""
			Dim dtsData As DataSet
			Dim sCondition As String = ""
			Dim iOuterLoop As Integer
			Dim iInnerLoop As Integer
			Dim rowResults As DataRow

			If lProductID > 0 Then
				sCondition = " WHERE MFG_BOMProcess.ProductID = " & lProductID
			Else
				sCondition = " WHERE MFG_BOMProcess.OtherBOMID = " & lBOMID
			End If
			' When both flags are set or both are clear, no active filter is applied; when exactly
			' one is set, only that state is listed.
			If Not (bShowActive And bShowInactive) Then
				If bShowActive Then sCondition &= " AND MFG_BOM.Active = " & YesNoType.Yes
				If bShowInactive Then sCondition &= " AND MFG_BOM.Active = " & YesNoType.No
			End If

			' The text is used only when it compares greater than a space, which skips empty and
			' blank text. Quotes are doubled and the LIKE wildcards [, % and _ are bracketed so
			' they match literally.
			If sSearchText > " " Then
				Dim sSafeSearchText As String = sSearchText.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]")
				' The upper-cased title chooses the column: containing "BILL OF M" means the BOM
				' name, exactly "PRODUCT" means the product code, containing "PRODUCT DES" means
				' the long description.
				sSearchTitle = Trim(sSearchTitle.ToUpper)
				If sSearchTitle.Contains("BILL OF M") Then sCondition &= " AND MFG_BOM.Name LIKE '%" & sSafeSearchText & "%'"
				If sSearchTitle = "PRODUCT" Then
					sCondition &= " AND Product.Code LIKE '%" & sSafeSearchText & "%'"
				End If
				If sSearchTitle.Contains("PRODUCT DES") Then
					sCondition &= " AND Product.LongDescription LIKE '%" & sSafeSearchText & "%'"
				End If
			End If

			strSQL = GetSQL_FindBOMs(iComponentVersion, sCondition, typConnection)
			dtsData = typConnection.dbcConnector.GetDataSet(strSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
				Case TrueFalseErrorType.ErrorHasOccurred
					'Error has occurred, get the last error and display error message
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Exit Sub
			End Select
			' The first call creates the result set from this query's schema, with no rows, so
			' every later call, recursive ones included, adds to a table with the same columns.
			If dstAllProduct Is Nothing Then
				dstAllProduct = dtsData.Clone()
			End If
			If bIntended Then
				For iOuterLoop = 0 To dtsData.Tables(0).Rows.Count - 1
					' Values are copied by column index, which relies on dstAllProduct having been
					' cloned from this same query.
					dtsData.Tables(0).Rows(iOuterLoop)("Level") = iLevel
					dtsData.Tables(0).Rows(iOuterLoop)("ChildBOMID") = lBOMID
					rowResults = dstAllProduct.Tables(0).NewRow()
					For iInnerLoop = 0 To dtsData.Tables(0).Columns.Count - 1
						rowResults(iInnerLoop) = dtsData.Tables(0).Rows(iOuterLoop)(iInnerLoop)
					Next
					dstAllProduct.Tables(0).Rows.Add(rowResults)
					FindWhereUsed(typConnection, dstAllProduct, 0, dtsData.Tables(0).Rows(iOuterLoop)("ID"), iComponentVersion, iLevel + 1, bShowActive, bShowInactive, sSearchTitle, sSearchText, bIntended)
				Next
			Else
				dstAllProduct.Merge(dtsData)
			End If
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
	End Sub
	''' <summary>
	''' Builds the where-used query: one row per BOM, line level and unit, with the line quantities
	''' summed. YESNO parameter rows turn DefaultEntry and Active into descriptions, and product
	''' code and description come in the current language. ChildBOMID and ShouldReplace start at 0,
	''' and FindWhereUsed fills ChildBOMID in indented mode. CompVersion echoes iComponentVers, or
	''' NULL for 0. sWhere must start with WHERE, because it goes directly before GROUP BY.
	''' </summary>
	Public Shared Function GetSQL_FindBOMs(ByVal iComponentVers As Integer, ByVal sWhere As String, ByVal typConnection As IConnectionVars) As String
		Dim sSQL As New StringBuilder
		Try
			sSQL.AppendLine("SELECT   MFG_BOM.ID")
			sSQL.AppendLine(", 0 AS ShouldReplace")
			sSQL.AppendLine(", MFG_BOM.Name AS BOMName")
			sSQL.AppendLine(", MFG_BOM.Version")
			sSQL.AppendLine(", P_Default.Description AS DefaultDesc")
			sSQL.AppendLine(", P_Active.Description AS ActiveDesc")
			sSQL.AppendLine(", SUM(MFG_BOMProcess.Quantity) AS Quantity")
			sSQL.AppendLine(", MFG_BOMProcess.Level")
			sSQL.AppendLine(", P_UOM.Code AS UOMCode")
			sSQL.AppendLine(", MFG_BOMProcess.UOMID as UOMID")
			If iComponentVers = 0 Then
				sSQL.AppendLine(", NULL AS CompVersion")
			Else
				sSQL.AppendLine(", " & iComponentVers & " AS CompVersion")
			End If
			sSQL.AppendLine(", 0 AS ChildBOMID")
			sSQL.AppendLine("," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode"))
			sSQL.AppendLine("," & clsCommonFunctions.GetSQL_MLField(typConnection, "LongDescription", "Product", "Product_ML", "ProductDesc"))
			sSQL.AppendLine("FROM MFG_BOMProcess")
			sSQL.AppendLine("  INNER JOIN MFG_BOM ON MFG_BOM.ID = MFG_BOMProcess.BOMID")
			sSQL.AppendLine("  LEFT JOIN Param AS P_Default ON (P_Default.Param = 'YESNO'")
			sSQL.AppendLine("    AND P_Default.NumField1 = MFG_BOM.DefaultEntry)")
			sSQL.AppendLine("  LEFT JOIN Param AS P_Active ON (P_Active.Param = 'YESNO'")
			sSQL.AppendLine("    AND P_Active.NumField1 = MFG_BOM.Active)")
			sSQL.AppendLine("  LEFT JOIN Param AS P_UOM ON P_UOM.ID = MFG_BOMProcess.UOMID")
			sSQL.AppendLine("  LEFT JOIN Product ON Product.ID = MFG_BOM.ProductID")
			sSQL.AppendLine("  LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & sysInfo.CurrentLanguageID & ")")
			sSQL.AppendLine(sWhere)
			sSQL.AppendLine("GROUP BY MFG_BOM.ID")
			sSQL.AppendLine(", MFG_BOM.Name")
			sSQL.AppendLine(", MFG_BOM.Version")
			sSQL.AppendLine(", P_Default.Description")
			sSQL.AppendLine(", P_Active.Description")
			sSQL.AppendLine(", MFG_BOMProcess.Level")
			sSQL.AppendLine(", P_UOM.Code")
			sSQL.AppendLine(", MFG_BOMProcess.UOMID")
			sSQL.AppendLine("," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", ""))
			sSQL.AppendLine("," & clsCommonFunctions.GetSQL_MLField(typConnection, "LongDescription", "Product", "Product_ML", ""))
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return sSQL.ToString()
	End Function
	''' <summary>
	''' Copies a BOM as a new version and returns the new ID, or 0 when saving fails. With
	''' bNewVerIsOptional, a BOM never used by a job is returned unchanged. The copy is saved
	''' through InsertMFG_BOM in its own transaction, which also copies the routing and, when
	''' bMakeOldInactive is set, retires the source.
	''' </summary>
	Public Function CopyBOM(ByVal lFromBOMID As Int64, ByVal bNewAsDefault As Boolean, ByVal bNewVerIsOptional As Boolean, ByVal bMakeOldInactive As Boolean, ByVal typConnection As IConnectionVars) As Int64
		Dim typBOMProcessOrg As New LANTAVIA.Entities.cls_MFG_BOMProcess
		Dim typBOMProcessNew As New LANTAVIA.Entities.cls_MFG_BOMProcess
		Dim typRoutingDetail As New LANTAVIA.Entities.cls_MFG_RoutingDetail
		Dim typRoutingOp As New LANTAVIA.Entities.cls_MFG_RoutingOperation
		Dim bResult As Boolean = False
		Dim typBOM_New As New LANTAVIA.Entities.cls_MFG_BOM
		Dim iOrgVersion As Integer = 0
		Dim lOrgRoutingID As Int64 = 0
		Dim lOrgRoutingIssueNo As Int64 = 0
		Dim lProdID As Int64 = 0
		Dim lNewBomID As Int64 = 0

		If bNewVerIsOptional Then
			If Not clsBOM.hasBOMBeenUsed(lFromBOMID, typConnection) Then
				Return lFromBOMID
			End If
		End If
		' Get BOM Org Ver ID
		typBOM_New = clsBOM.GetMFG_BOM(" WHERE ID = " & lFromBOMID, bResult, typConnection, True, " ", False)
		iOrgVersion = typBOM_New.Version
		lOrgRoutingID = typBOM_New._ExistRoutingID
		' The existing routing's issue number, copied onto the new header below; an ID of 0 means
		' there is no routing.
		lOrgRoutingIssueNo = clsRoutingDetail.GetMFG_RoutingDetail(lOrgRoutingID, typConnection, False, False).IssueNo
		lProdID = typBOM_New.ProductID
		clsCommonFunctions.DebugWriteline("clsBOM(1024) bom processes " & typBOM_New.Processes.Count)
		' Every line is marked new with ID 0 so SaveBOMData inserts it. Any row with a parent gets
		' -1, so the copy hangs all such lines directly under the first row saved. Rows expanded
		' from components are skipped by SaveBOMData, so only the BOM's own lines are copied.
		For Each typBOMProcessOrg In typBOM_New.Processes
			With typBOMProcessOrg
				.BOMID = 0
				If .ParentID > 0 Then .ParentID = -1
				.ID = 0
				._IsNew = True
			End With
		Next
		With typBOM_New
			.ID = 0
			' Not stored as given: InsertMFG_BOM computes the version on the server as the
			' product's highest + 1.
			.Version = 1
			.DefaultEntry = 1
			If Not bNewAsDefault Then
				.DefaultEntry = 0
			End If
			.Active = YesNoType.Yes
			._ExistRoutingID = lOrgRoutingID
			._ExistRoutingIssueNo = lOrgRoutingIssueNo
			._CopyRouting = True
			._OriginalID = lFromBOMID
			._OriginalVersion = iOrgVersion
			._MakeOldInactive = True
			If Not bMakeOldInactive Then
				._MakeOldInactive = False
			End If
			If Not clsBOM.InsertMFG_BOM(typBOM_New, typConnection, False) Then
				Return 0 ' Version to Version Copy fail
			Else
				lNewBomID = typBOM_New.ID
				clsCommonFunctions.DebugWriteline("clsBOM copy from " & lFromBOMID & " newBOM " & lNewBomID)
				If lNewBomID = 0 Then
					Return 0
				End If
				Return lNewBomID
			End If
		End With
	End Function
	''' <summary>
	''' Returns an empty string when no BOM has this ID or the query fails.
	''' </summary>
	Public Shared Function GetBOMName(ByVal lBOMID As Int64, ByVal typConnection As IConnectionVars) As String
		Dim sBOMName As String = ""
		Try
			Dim strSQL As String = ""

			strSQL = "SELECT TOP 1 Name FROM MFG_BOM WHERE ID = " & lBOMID
			Dim dtsBOM As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			If typConnection.dbcConnector.DatasetIsEmpty(dtsBOM) = TrueFalseErrorType.False Then
				sBOMName = dtsBOM.Tables(0).Rows(0)(0)
			End If
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return sBOMName
	End Function
	''' <summary>
	''' A BOM counts as used when a job has it as its BOMID, or a job process line has it as a
	''' component (OtherBOMID). A query failure counts as unused.
	''' </summary>
	Public Shared Function hasBOMBeenUsed(ByVal lBOMID As Int64, ByVal typConnection As IConnectionVars) As Boolean
		Dim bBOMBeenUsed As Boolean = False
		Try
			Dim strSQL As String = ""
			Dim lJobProcessID As Int64 = 0

			strSQL = "SELECT TOP 1 ID FROM MFG_Job WHERE BOMID = " & lBOMID
			Dim dtsBOM As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			If typConnection.dbcConnector.DatasetIsEmpty(dtsBOM) = TrueFalseErrorType.False Then
				lJobProcessID = dtsBOM.Tables(0).Rows(0)(0)
				Return True
			End If
			strSQL = "SELECT TOP 1 ID FROM MFG_JobProcess WHERE OtherBOMID = " & lBOMID
			dtsBOM = typConnection.dbcConnector.GetDataSet(strSQL)
			If typConnection.dbcConnector.DatasetIsEmpty(dtsBOM) = TrueFalseErrorType.False Then
				lJobProcessID = dtsBOM.Tables(0).Rows(0)(0)
				Return True
			End If

		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return bBOMBeenUsed
	End Function
	Public Shared Function isBOMChanged(ByVal typBOM_NEW As LANTAVIA.Entities.cls_MFG_BOM, ByVal typBOM_OLD As LANTAVIA.Entities.cls_MFG_BOM, ByVal typConnection As IConnectionVars, Optional ByVal bCompareComponentBoms As Boolean = False) As Boolean
		'------------------------------------------------------------------------------------------
		'Purpose:   Checks to see if two MFG_BOM and their MFG_BOMProcess rows (product lines) are
		'           identical. This is used to see if a new version should create to avoid removing
		'           the BOM from History.
		'
		'Inputs:    typBOM_NEW     = the new version of the BOM
		'           typBOM_OLD     = the original version of the BOM
		'           typConnection  = DB and Handler
		'           bCompareComponentBoms
		'                          = True - checks all processes in the BOM.
		'                          = False - only checks top level products and not substitute product changes
		'
		'Returns:   True if the BOM is different, False if it is identical
		'------------------------------------------------------------------------------------------
		Dim typProcess As LANTAVIA.Entities.cls_MFG_BOMProcess			' Loop control object
		' Index into typOldProcesses, advanced only for the rows that take part in the comparison.
		Dim iProcessIndex As Int32 = -1							' Old process index
		Dim typComparableProcess As LANTAVIA.Entities.cls_MFG_BOMProcess	' The process pointed at by iProcessIndex
		Dim typOldProcesses() As cls_MFG_BOMProcess

		Try
			ReDim typOldProcesses(-1)
			' 1. Check for header changes or any changes
			If typBOM_NEW.ProductID <> typBOM_OLD.ProductID Then Return True
			' 2. Check for different amount of products.
			If IsNothing(typBOM_OLD.Processes) Then Return True
			' The new arrays are compared position by position, so reordering lines also counts as
			' a change. A Nothing new process array throws and is reported, and the method then
			' returns False.
			If typBOM_NEW.Processes.Length > typBOM_OLD.Processes.Length Then Return True

			' 3. Load processes that can be compared
			iProcessIndex = -1
			For Each typProcess In typBOM_OLD.Processes
				' Without bCompareComponentBoms, only rows at level 0 or 1 (the BOM's own root and
				' lines) are compared, not rows expanded from components.
				If bCompareComponentBoms OrElse typProcess.Level <= 1 Then
					iProcessIndex += 1
					ReDim Preserve typOldProcesses(iProcessIndex)
					typOldProcesses(iProcessIndex) = typProcess.Clone
					clsCommonFunctions.DebugWriteline("Old Bom " & iProcessIndex & " " & typOldProcesses(iProcessIndex)._ProductCode & " ProdID" & typOldProcesses(iProcessIndex).ProductID & " Qty" & typOldProcesses(iProcessIndex).Quantity & " Lvl" & typOldProcesses(iProcessIndex).Level)
				End If
			Next
			' 3. Check for different products at the same position.
			If typBOM_NEW.Processes.Count(Function(p) bCompareComponentBoms OrElse p.Level <= 1) <> typOldProcesses.Length Then Return True

			iProcessIndex = -1
			For Each typProcess In typBOM_NEW.Processes
				clsCommonFunctions.DebugWriteline("New Bom " & typProcess._ProductCode & " ProdID" & typProcess.ProductID & " Qty" & typProcess.Quantity & " Lvl" & typProcess.Level)
				If bCompareComponentBoms OrElse typProcess.Level <= 1 Then
					iProcessIndex += 1
					typComparableProcess = typOldProcesses(iProcessIndex).Clone
					With typProcess
						If .ProductID <> typComparableProcess.ProductID _
									OrElse .Quantity <> typComparableProcess.Quantity _
									OrElse .WorkCentreID <> typComparableProcess.WorkCentreID _
									OrElse .DrawingReference <> typComparableProcess.DrawingReference _
									OrElse .UnitLength <> typComparableProcess.UnitLength _
									OrElse .UnitWidth <> typComparableProcess.UnitWidth _
									OrElse .UnitCount <> typComparableProcess.UnitCount Then
							clsCommonFunctions.DebugWriteline("Old Bom " & iProcessIndex & " " & typOldProcesses(iProcessIndex)._ProductCode & " ProdID" & typOldProcesses(iProcessIndex).ProductID & " Qty" & typOldProcesses(iProcessIndex).Quantity & " *Different")
							Return True
						End If
						If typComparableProcess.ApplyProductGrainOrientation = YesNoType.Yes Then
							clsCommonFunctions.DebugWriteline(typComparableProcess._ProductCode)
						End If
						' Grain orientation is compared on its own, after the other fields have
						' matched.
						If .ApplyProductGrainOrientation <> typComparableProcess.ApplyProductGrainOrientation Then Return True
					End With
				End If

			Next
			' No differences found
			Return False
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return False
	End Function
	''' <summary>
	''' Looks only at the BOM's own lines, not expanded components, and returns True when the
	''' product appears on two or more of them; errors give False.
	''' </summary>
	Public Shared Function ProductExistsInBOMMoreThanOnce(ByVal lBOMID As Int64, ByVal lProductID As Int64, ByVal typConnection As clsConnectionVars) As Boolean
		Dim strSQL As String
		Dim dtsData As DataSet
		Try
			strSQL = "SELECT PRODUCTID FROM MFG_BOMProcess WHERE BOMID = " & lBOMID
			strSQL &= " AND PRODUCTID = " & lProductID
			strSQL &= " GROUP BY PRODUCTID"
			strSQL &= " HAVING COUNT(*) > 1"
			dtsData = typConnection.dbcConnector.GetDataSet(strSQL)
			If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.False Then
				Return True
			End If
		Catch err As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, err, MsgBoxStyle.Critical)
		End Try
		Return False
	End Function
	''' <summary>
	''' Picks a node colour: the read-only colour by default; for rows that come from a component
	''' BOM, red when they or their parent are debit-assembly-only, green when applied to a sub-job,
	''' otherwise blue. A theme colour returned as Transparent is treated as missing, and a fixed
	''' fallback colour is used instead.
	''' </summary>
	Public Shared Function GetNodeColour(ByVal typProcess As cls_MFG_BOMProcess) As Color
		Dim clrColour As Color
		clrColour = clsLANTAVIA_Colours.GetColour("LANTAVIA ReadOnly Foreground")
		If clrColour = Color.Transparent Then clrColour = Color.Silver
		Try
			' Covers rows added from a component and component lines whose own root was folded
			' into them; all other rows keep the read-only colour.
			If typProcess._IsAddedBOM = YesNoType.Yes OrElse typProcess._OtherBOMNodeID > 0 Then
				If typProcess.DebitAssemblyOnly = YesNoType.Yes OrElse typProcess._ParentDebitAssemblyOnly Then
					clrColour = clsLANTAVIA_Colours.GetColour("Red")
					If clrColour = Color.Transparent Then clrColour = Color.Crimson
					Return (clrColour)
				ElseIf typProcess.AppliedToSubJobID > 0 Then
					clrColour = clsLANTAVIA_Colours.GetColour("Green")
					If clrColour = Color.Transparent Then clrColour = Color.DarkGreen
				Else
					clrColour = clsLANTAVIA_Colours.GetColour("Blue")
					If clrColour = Color.Transparent Then clrColour = Color.Blue
					Return (clrColour)
				End If
			End If
		Catch
		End Try
		' Exceptions are ignored, so whatever colour was chosen before the failure is returned.
		Return (clrColour)
	End Function
End Class
