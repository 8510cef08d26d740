' Maps WMS_PutAwayBatchBin rows to entity objects and builds the SQL text that selects, inserts,
' updates, deletes and rolls back those rows. SaveBatchBins drives the rest in a fixed order. It
' first runs the rollback batch, which releases earlier reservations and deletes the old lines. It
' then re-inserts every line in typPutAway.BatchBins, and after that either reserves stock per
' line through CommitStock or, for an issue, records parts used and moves stock through
' TransferStock and TransferPackageLines. Failures go to typConnection.chlHandler.Err_Handler, and
' the methods return empty objects, empty lists or False instead of throwing.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CommonLibrary
''' <summary>
''' All members are Shared and no fields exist, so every call works only on the connection and
''' entities passed in.
''' </summary>
Public Class clsPutAwayBatchBin

#Region " Populate "

	''' <summary>
	''' Returns a new entity even when the view is missing, iRow is past the end, or a column read
	''' throws, so callers get a default-valued or partly filled object rather than Nothing.
	''' </summary>
	Public Shared Function Populate_WMS_PutAwayBatchBin(ByVal dtvView As DataView _
                                                          , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars _
                                                          , Optional ByVal iRow As Integer = 0) As cls_WMS_PutAwayBatchBin
		Dim typWMS_PutAwayBatchBin As New LANTAVIA.Entities.cls_WMS_PutAwayBatchBin

		Try

			' No exception object exists in this case, so the connector's last stored error is
			' what gets reported.
			If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then

				typConnection.chlHandler.Err_Handler( _
					System.Reflection.MethodBase.GetCurrentMethod.Name, _
					typConnection.dbcConnector.GetErrorException, _
					MsgBoxStyle.Critical)

				Exit Try

			ElseIf dtvView.Count <= iRow Then

				' A row index at or beyond Count, such as iRow 3 when Count is 3, returns the
				' empty entity without reporting anything.
				Exit Try

			End If

			With dtvView.Item(iRow)

				' These columns are assigned without a DBNull check, so a null in any of them
				' makes the conversion throw into the Catch, leaving the fields assigned so far in
				' place.
				typWMS_PutAwayBatchBin.ID = .Item("ID")

				typWMS_PutAwayBatchBin.PutAwayID = .Item("PutAwayID")
				typWMS_PutAwayBatchBin.PrincipalID = .Item("PrincipalID")
				typWMS_PutAwayBatchBin.ProductID = .Item("ProductID")
				' ToString turns DBNull into an empty string, so null SerialBatch or MixName
				' values never throw here.
				typWMS_PutAwayBatchBin.SerialBatch = .Item("SerialBatch").ToString
				typWMS_PutAwayBatchBin.GradeID = .Item("GradeID")
				' Null dates leave the entity's default value, which CommitStock's Year > 1 test
				' reads as "no date".
				If Not IsDBNull(.Item("UseByDate")) Then typWMS_PutAwayBatchBin.UseByDate = .Item("UseByDate")
				If Not IsDBNull(.Item("MfgDate")) Then typWMS_PutAwayBatchBin.MfgDate = .Item("MfgDate")
				typWMS_PutAwayBatchBin.StockQty = .Item("StockQty")
				typWMS_PutAwayBatchBin.PickedQty = .Item("PickedQty")
				typWMS_PutAwayBatchBin.BinLocationID = .Item("BinLocationID")
				typWMS_PutAwayBatchBin.UOMID = .Item("UOMID")
				typWMS_PutAwayBatchBin.PackageID = .Item("PackageID")
				typWMS_PutAwayBatchBin.MixName = .Item("MixName").ToString
				typWMS_PutAwayBatchBin.IssueNo = .Item("IssueNo")
				' The notes columns are optional, so views whose query omits them still load;
				' GetSQL_WMS_PutAwayBatchBin supplies both.
				If dtvView.Table.Columns.Contains("StockNotesID") Then typWMS_PutAwayBatchBin.StockNotesID = .Item("StockNotesID")
				' StockNotesText comes from a LEFT JOIN, so a line with no matching note yields
				' DBNull and ends up as an empty string.
				If dtvView.Table.Columns.Contains("StockNotesText") Then typWMS_PutAwayBatchBin._StockNotesText = .Item("StockNotesText").ToString
			End With

		Catch Exp As Exception

			typConnection.chlHandler.Err_Handler( _
													System.Reflection.MethodBase.GetCurrentMethod.Name, _
													Exp, _
													MsgBoxStyle.Critical)

		End Try

		Return typWMS_PutAwayBatchBin

	End Function
	''' <summary>
	''' sSearchClause is appended verbatim after the FROM and JOIN, so it must start with its own
	''' WHERE or ORDER BY keyword and table-qualify ID, which both joined tables have.
	''' </summary>
	Public Shared Function GetWMS_PutAwayBatchBins(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_WMS_PutAwayBatchBin)

		Try
			Dim sSQL As String = ""

			sSQL = clsPutAwayBatchBin.GetSQL_WMS_PutAwayBatchBin(typConnection, sSearchClause)

			' The SQL text goes to GetDataSet, and the resulting dataset goes to
			' Populate_WMS_PutAwayBatchBins for conversion.
			Return clsPutAwayBatchBin.Populate_WMS_PutAwayBatchBins(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

		Catch exp As Exception

			typConnection.chlHandler.Err_Handler( _
													System.Reflection.MethodBase.GetCurrentMethod.Name, _
													exp, _
													MsgBoxStyle.Critical)

		End Try

		' This is reached only after an exception, so errors give an empty list.
		Return New List(Of LANTAVIA.Entities.cls_WMS_PutAwayBatchBin)

	End Function
	''' <summary>
	''' Adds one entity per row of the first table. Row-level failures are absorbed inside
	''' Populate_WMS_PutAwayBatchBin, so the list length still equals the row count.
	''' </summary>
	Public Shared Function Populate_WMS_PutAwayBatchBins(ByVal dtsDataset As DataSet _
                                                           , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_WMS_PutAwayBatchBin)
		Dim oEntities As New List(Of LANTAVIA.Entities.cls_WMS_PutAwayBatchBin)

		Try

			' A null dataset or one with no tables is reported with the connector's last error,
			' and an empty list is returned.
			If dtsDataset Is Nothing OrElse dtsDataset.Tables.Count <= 0 Then

				typConnection.chlHandler.Err_Handler( _
					System.Reflection.MethodBase.GetCurrentMethod.Name, _
					typConnection.dbcConnector.GetErrorException, _
					MsgBoxStyle.Critical)

				Exit Try

			End If

			' Any tables after the first are ignored.
			Dim dtvDataview As DataView = New DataView(dtsDataset.Tables(0))

			For iRow = 0 To dtvDataview.Count - 1

				Dim typWMS_PutAwayBatchBin As New LANTAVIA.Entities.cls_WMS_PutAwayBatchBin
				typWMS_PutAwayBatchBin = clsPutAwayBatchBin.Populate_WMS_PutAwayBatchBin(dtvDataview, typConnection, iRow)
				oEntities.Add(typWMS_PutAwayBatchBin)

			Next iRow

		Catch Exp As Exception

			typConnection.chlHandler.Err_Handler( _
													System.Reflection.MethodBase.GetCurrentMethod.Name, _
													Exp, _
													MsgBoxStyle.Critical)

		End Try

		Return oEntities

	End Function
#End Region

#Region " GetSQL "

	''' <summary>
	''' Inserts all 15 data columns but not ID, which the database assigns; SaveBatchBins reads it
	''' back through Identity. The column list and the VALUES list must stay in the same order.
	''' Numbers are concatenated as text, while strings and dates go through Str2SQL and Date2SQL.
	''' </summary>
	Public Shared Function GetSQL_Insert_WMS_PutAwayBatchBin(typWMS_PutAwayBatchBin As cls_WMS_PutAwayBatchBin _
														   , typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typWMS_PutAwayBatchBin

				sSQL = " INSERT INTO [WMS_PutAwayBatchBin] "
				sSQL += " ( "

				sSQL += "  [PutAwayID] "
				sSQL += ", [PrincipalID] "
				sSQL += ", [ProductID] "
				sSQL += ", [SerialBatch] "
				sSQL += ", [GradeID] "
				sSQL += ", [UseByDate] "
				sSQL += ", [MfgDate] "
				sSQL += ", [StockQty] "
				sSQL += ", [PickedQty] "
				sSQL += ", [BinLocationID] "
				sSQL += ", [UOMID] "
				sSQL += ", [PackageID] "
				sSQL += ", [MixName] "
				sSQL += ", [IssueNo] "
				sSQL += ", [StockNotesID] "

				sSQL += " ) "
				sSQL += " VALUES "
				sSQL += " ( "
				sSQL += "  " & .PutAwayID
				sSQL += ", " & .PrincipalID
				sSQL += ", " & .ProductID
				sSQL += ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
				sSQL += ", " & .GradeID
				sSQL += ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
				sSQL += ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
				sSQL += ", " & .StockQty
				sSQL += ", " & .PickedQty
				sSQL += ", " & .BinLocationID
				sSQL += ", " & .UOMID
				sSQL += "," & .PackageID
				sSQL += ", " & typConnection.dbcConnector.Str2SQL(.MixName)
				sSQL += ", " & .IssueNo
				sSQL += ", " & .StockNotesID
				sSQL += " ) "

			End With

		Catch exp As Exception

			' On failure the method returns a call to LogCriticalError naming this method, so a
			' caller that executes the result logs the error instead of running half-built SQL.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

			typConnection.chlHandler.Err_Handler( _
													System.Reflection.MethodBase.GetCurrentMethod.Name, _
													exp, _
													MsgBoxStyle.Critical)

		End Try

		Return sSQL

	End Function
	''' <summary>
	''' Overwrites every data column of the row whose ID equals the entity's ID, so the entity must
	''' carry the ID loaded from the database or read back after insert.
	''' </summary>
	Public Shared Function GetSQL_Update_WMS_PutAwayBatchBin(typWMS_PutAwayBatchBin As cls_WMS_PutAwayBatchBin _
													   , typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""

		Try

			With typWMS_PutAwayBatchBin

				sSQL = " UPDATE [WMS_PutAwayBatchBin] "
				sSQL += " SET "

				sSQL += "  [PutAwayID] = " & .PutAwayID
				sSQL += ", [PrincipalID] = " & .PrincipalID
				sSQL += ", [ProductID] = " & .ProductID
				sSQL += ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
				sSQL += ", [GradeID] = " & .GradeID
				sSQL += ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
				sSQL += ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
				sSQL += ", [StockQty] = " & .StockQty
				sSQL += ", [PickedQty] = " & .PickedQty
				sSQL += ", [BinLocationID] = " & .BinLocationID
				sSQL += ", [UOMID] = " & .UOMID
				sSQL += ", [PackageID] = " & .PackageID
				sSQL += ", [MixName] = " & typConnection.dbcConnector.Str2SQL(.MixName)
				sSQL += ", [IssueNo] = " & .IssueNo
				sSQL += ", [StockNotesID] = " & .StockNotesID

				sSQL += " WHERE "
				sSQL += " [ID] "
				sSQL += " = "
				sSQL += " " & .ID

			End With

		Catch exp As Exception

			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

			typConnection.chlHandler.Err_Handler( _
													System.Reflection.MethodBase.GetCurrentMethod.Name, _
													exp, _
													MsgBoxStyle.Critical)

		End Try

		Return sSQL

	End Function
	''' <summary>
	''' Removes exactly the row with the entity's ID; the other fields are not used.
	''' </summary>
	Public Shared Function GetSQL_Delete_WMS_PutAwayBatchBin(typWMS_PutAwayBatchBin As cls_WMS_PutAwayBatchBin, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""

		Try

			sSQL = " DELETE [WMS_PutAwayBatchBin] "
			sSQL += " WHERE "
			sSQL += " [ID] = " & typWMS_PutAwayBatchBin.ID

		Catch exp As Exception

			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler( _
													System.Reflection.MethodBase.GetCurrentMethod.Name, _
													exp, _
													MsgBoxStyle.Critical)

		End Try

		Return sSQL

	End Function
	''' <summary>
	''' [ID] is table-qualified because the joined WMS_StockNotes also has an ID column. The LEFT
	''' JOIN keeps lines without a note. An empty sCondition returns every row.
	''' </summary>
	Public Shared Function GetSQL_WMS_PutAwayBatchBin(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""

		Try

			sSQL = " SELECT "
			sSQL += "  [WMS_PutAwayBatchBin].[ID] "
			sSQL += ", [PutAwayID] "
			sSQL += ", [PrincipalID] "
			sSQL += ", [ProductID] "
			sSQL += ", [SerialBatch] "
			sSQL += ", [GradeID] "
			sSQL += ", [UseByDate] "
			sSQL += ", [MfgDate] "
			sSQL += ", [StockQty] "
			sSQL += ", [PickedQty] "
			sSQL += ", [BinLocationID] "
			sSQL += ", [UOMID] "
			sSQL += ", [PackageID] "
			sSQL += ", [MixName] "
			sSQL += ", [IssueNo] "
			sSQL += ", [StockNotesID] "
			sSQL += ", WMS_StockNotes.Notes As StockNotesText "

			sSQL += " FROM [WMS_PutAwayBatchBin] "
			sSQL += " LEFT JOIN WMS_StockNotes On WMS_StockNotes.ID = [WMS_PutAwayBatchBin].StockNotesID "

			sSQL += sCondition

		Catch exp As Exception

			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

			typConnection.chlHandler.Err_Handler( _
													System.Reflection.MethodBase.GetCurrentMethod.Name, _
													exp, _
													MsgBoxStyle.Critical)

		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Builds one batch of up to three statements. The first releases the reservations a previous
	''' save made in the given warehouse and bin. The second clears IsReserved on the put-away's
	''' packages. The third deletes the put-away's lines unless bDoNotDelete is True. The statement
	''' order matters: the first two read WMS_PutAwayBatchBin for this PutAwayID, so the DELETE must
	''' come last.
	''' </summary>
	Public Shared Function GetSQL_RollbackPutAwayBatchBins(ByVal lPutAwayID As Long _
														  , ByVal lBinLocationID As Long _
														  , ByVal lWarehouseID As Long _
														  , ByVal bDoNotDelete As Boolean _
														  , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""

		Try

			' sSQL starts empty, so += builds the batch from scratch.
			sSQL += " UPDATE " & vbNewLine
			sSQL += "   [WMS_ProdWHBatchBin] " & vbNewLine
			sSQL += " SET " & vbNewLine
			sSQL += "     [ReservedQty] = [ReservedQty] - [PutAwayBin].[PickedQty] " & vbNewLine
			sSQL += " FROM " & vbNewLine
			sSQL += " ( " & vbNewLine
			sSQL += "      [WMS_ProdWHBatchBin] " & vbNewLine
			sSQL += "      INNER JOIN " & vbNewLine
			sSQL += "      (SELECT SUM(BinLines.PickedQty) AS PickedQty " & vbNewLine
			sSQL += "             , BinLines.PrincipalID " & vbNewLine
			sSQL += "             , BinLines.[ProductID] " & vbNewLine
			sSQL += "             , BinLines.[SerialBatch] " & vbNewLine
			sSQL += "             , BinLines.[GradeID] " & vbNewLine
			sSQL += "             , BinLines.[UseByDate] " & vbNewLine
			sSQL += "             , BinLines.[MfgDate] " & vbNewLine
			sSQL += "             , BinLines.StockNotesID " & vbNewLine
			sSQL += "       FROM ( SELECT " & vbNewLine
			sSQL += "            [WMS_PutAwayBatchBin].[PickedQty] , [WMS_PutAwayBatchBin].[PrincipalID] " & vbNewLine
			sSQL += "          , [WMS_PutAwayBatchBin].[ProductID] , [WMS_PutAwayBatchBin].[SerialBatch] " & vbNewLine
			sSQL += "          , [WMS_PutAwayBatchBin].[GradeID] , [WMS_PutAwayBatchBin].[UseByDate] " & vbNewLine
			sSQL += "          , [WMS_PutAwayBatchBin].[MfgDate] " & vbNewLine
			sSQL += "          , [WMS_PutawayBatchBin].[StockNotesID] " & vbNewLine
			sSQL += "      FROM " & vbNewLine
			sSQL += "            [WMS_PutAwayBatchBin] " & vbNewLine
			sSQL += "      WHERE  [WMS_PutAwayBatchBin].[PutAwayID] = " & lPutAwayID & vbNewLine
			' Only loose lines (PackageID 0) contribute their own PickedQty; packaged lines
			' contribute through their package lines in the second branch, so a package's quantity
			' is not counted twice.
			sSQL += "      AND WMS_PutAwayBatchBin.PackageID = 0 " & vbNewLine
			sSQL += "      UNION ALL " & vbNewLine & vbNewLine
			sSQL += "       SELECT " & vbNewLine
			sSQL += "            [WMS_PackageLine].[Quantity] as PickedQty , [WMS_Package].[PrincipalID] " & vbNewLine
			sSQL += "          , [WMS_PackageLine].[ProductID] , [WMS_PackageLine].[SerialBatch] " & vbNewLine
			sSQL += "          , [WMS_PackageLine].[GradeID] , [WMS_PackageLine].[UseByDate] " & vbNewLine
			sSQL += "          , [WMS_PackageLine].[MfgDate] " & vbNewLine
			' Package contents carry no notes ID, so they group under 0, which is the same
			' StockNotesID that CommitStock reserves against.
			sSQL += "          , 0 AS StockNotesID"
			sSQL += "       FROM " & vbNewLine
			sSQL += "            [WMS_PutAwayBatchBin] " & vbNewLine
			sSQL += "       INNER JOIN WMS_Package ON WMS_Package.ID = WMS_PutAwayBatchBin.PackageID " & vbNewLine
			sSQL += "       INNER JOIN WMS_PackageLine ON WMS_PackageLine.PackageID = WMS_Package.ID " & vbNewLine
			sSQL += "       WHERE  [WMS_PutAwayBatchBin].[PutAwayID] = " & lPutAwayID & vbNewLine
			sSQL += "    ) AS BinLines " & vbNewLine
			' UNION ALL keeps duplicate rows, so for example two loose lines picking 4 and 6 of a
			' batch plus a package holding 5 of it group into one row of 15, which is subtracted
			' once.
			sSQL += "    GROUP BY [SerialBatch], [GradeID], [PrincipalID], [ProductID], [UseByDate], [MfgDate], StockNotesID " & vbNewLine & vbNewLine
			sSQL += "    ) AS PutAwayBin " & vbNewLine
			sSQL += " ON ( " & vbNewLine
			sSQL += "        [WMS_ProdWHBatchBin].[WarehouseID] = " & lWarehouseID & vbNewLine
			sSQL += "    AND [WMS_ProdWHBatchBin].[PrincipalID] = [PutAwayBin].[PrincipalID] " & vbNewLine
			sSQL += "    AND [WMS_ProdWHBatchBin].[ProductID] = [PutAwayBin].[ProductID] " & vbNewLine
			sSQL += "    AND [WMS_ProdWHBatchBin].[Serial_Batch] = [PutAwayBin].[SerialBatch] " & vbNewLine
			sSQL += "    AND [WMS_ProdWHBatchBin].[GradeID] = [PutAwayBin].[GradeID] " & vbNewLine
			' In SQL, NULL = NULL is not true, so the explicit IS NULL pair lets undated stock
			' rows match undated lines; the same applies to MfgDate below.
			sSQL += "    AND ([WMS_ProdWHBatchBin].[UseByDate] = [PutAwayBin].[UseByDate] "
			sSQL += "        OR ([WMS_ProdWHBatchBin].[UseByDate] IS NULL AND [PutAwayBin].[UseByDate] IS NULL)) "
			sSQL += "    AND ([WMS_ProdWHBatchBin].[MfgDate] = [PutAwayBin].[MfgDate] "
			sSQL += "        OR ([WMS_ProdWHBatchBin].[MfgDate] IS NULL AND [PutAwayBin].[MfgDate] IS NULL)) "
			' Every line is matched against the single bin passed in, not against each line's own
			' BinLocationID.
			sSQL += "    AND [WMS_ProdWHBatchBin].[BinLocationID] = " & lBinLocationID & vbNewLine
			sSQL += "    AND [WMS_ProdWHBatchBin].[StockNotesID] = PutAwayBin.StockNotesID " & vbNewLine
			sSQL += "    ) " & vbNewLine
			sSQL += " ) " & vbNewLine & vbNewLine
			' Clears the package flag that CommitStock set when it reserved a package.
			sSQL += " UPDATE WMS_Package SET IsReserved = 0 WHERE ID IN("
			sSQL += "SELECT DISTINCT PackageID FROM WMS_PutAwayBatchBin WHERE [PutAwayID] = " & lPutAwayID & ")" & vbNewLine

			' Passing True keeps the lines while still releasing their reservations and package
			' flags.
			If Not bDoNotDelete Then
				sSQL += "DELETE FROM WMS_PutAwayBatchBin WHERE PutAwayID = " & lPutAwayID
			End If

		Catch exp As Exception

			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

			typConnection.chlHandler.Err_Handler( _
													System.Reflection.MethodBase.GetCurrentMethod.Name, _
													exp, _
													MsgBoxStyle.Critical)

		End Try

		Return sSQL

	End Function
#End Region

	''' <summary>
	''' Loads the stored grid query named grdStockPutawayBatchBin and replaces its %PutAwayID% and
	''' %LangID% tokens. It then appends the stored sort order, so the stored Order_By must not be
	''' empty. On error an empty DataView is returned.
	''' </summary>
	Public Shared Function GetPutAwayBatchBins(ByVal lPutAwayID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView
		Dim dtvDataView As New DataView

		Try
			Dim typSQLStatment As LANTAVIA.Entities.cls_SQLStatements = clsGridInfo.GetSQLStatement(" WHERE Name = 'grdStockPutawayBatchBin'", typConnection)

			Dim sSQL As String = typSQLStatment.SQL_Statement.Replace("%PutAwayID%", lPutAwayID)
			sSQL = sSQL.Replace("%LangID%", sysInfo.CurrentLanguageID)

			sSQL += " ORDER BY " & typSQLStatment.Order_By

			dtvDataView = typConnection.dbcConnector.GetDataView(sSQL)

		Catch exp As Exception
			typConnection.chlHandler.Err_Handler( _
													System.Reflection.MethodBase.GetCurrentMethod.Name, _
													exp, _
													MsgBoxStyle.Critical)

		End Try

		Return dtvDataView

	End Function
	''' <summary>
	''' Saves the whole line list of a put-away. When bIsIssue is False, each inserted line reserves
	''' stock in the put-away's bin. When bIsIssue is True, nothing is reserved. Instead, lines
	''' whose bin differs from the put-away's bin are recorded as parts used for the job or batch
	''' card. Stock is then transferred, and blank batch-card lines are removed. Processing stops at
	''' the first failure and returns False.
	''' </summary>
	Public Shared Function SaveBatchBins(ByVal typPutAway As LANTAVIA.Entities.cls_WMS_PutAway _
									   , ByVal bIsIssue As Boolean _
									   , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Try
			Dim sSQL As String = ""
			Dim bSuccess As Boolean
			Dim iLine As Integer
			Dim typJobPartsUsed As LANTAVIA.Entities.cls_MFG_JobPartsUsed
			Dim typBatchCardPartsUsed As LANTAVIA.Entities.cls_VALLATRO_BatchCardPartsUsed

			Dim clsJobPartsUsed As New clsMFGJobPartsUsed(typConnection)

			' The rollback always runs first with deletion on, so a re-save replaces the lines and
			' releases the old reservations before new ones are added, rather than doubling them.
			sSQL = clsPutAwayBatchBin.GetSQL_RollbackPutAwayBatchBins(typPutAway.ID, typPutAway.BinLocationID, typPutAway.WarehouseID, False, typConnection)
			bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
			If Not bSuccess Then Return False

			For iLine = 0 To typPutAway.BatchBins.Count - 1
				' New lines carry no PutAwayID yet, so it is stamped here before the insert SQL is
				' built.
				typPutAway.BatchBins(iLine).PutAwayID = typPutAway.ID

				sSQL = clsPutAwayBatchBin.GetSQL_Insert_WMS_PutAwayBatchBin(typPutAway.BatchBins(iLine), typConnection)
				bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

				If bSuccess And Not bIsIssue Then
					' Identity must be read straight after the insert, because CommitStock's
					' package branch finds its package lines through this line ID.
					typPutAway.BatchBins(iLine).ID = typConnection.dbcConnector.Identity
					bSuccess = CommitStock(typPutAway, iLine, typConnection)
				End If

				With typPutAway.BatchBins(iLine)
					' A line counts as consumed only when it sits in a different bin from the
					' put-away. Its picked quantity is recorded negated, so 12 picked becomes -12.
					If bSuccess And bIsIssue And typPutAway.MfgJobID > 0 AndAlso .BinLocationID <> typPutAway.BinLocationID Then
						typJobPartsUsed = New cls_MFG_JobPartsUsed

						typJobPartsUsed.JobID = typPutAway.MfgJobID
						typJobPartsUsed.ProductID = .ProductID
						typJobPartsUsed.SerialBatch = .SerialBatch
						typJobPartsUsed.GradeID = .GradeID
						typJobPartsUsed.UseByDate = .UseByDate
						typJobPartsUsed.MfgDate = .MfgDate
						typJobPartsUsed.PickedQty = .PickedQty * -1


						sSQL = clsJobPartsUsed.GetSQL_SavePartsUsed(typJobPartsUsed)

						bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

					End If

					' Follows the same rule for batch cards and also carries MixName and IssueNo.
					' After the parts-used row is saved, its ID is fetched, and that ID feeds the
					' load-sequence update.
					If bSuccess And bIsIssue And typPutAway.BatchCardID > 0 AndAlso .BinLocationID <> typPutAway.BinLocationID Then
						typBatchCardPartsUsed = New cls_VALLATRO_BatchCardPartsUsed

						typBatchCardPartsUsed.BatchCardID = typPutAway.BatchCardID
						typBatchCardPartsUsed.ProductID = .ProductID
						typBatchCardPartsUsed.SerialBatch = .SerialBatch
						typBatchCardPartsUsed.GradeID = .GradeID
						typBatchCardPartsUsed.UseByDate = .UseByDate
						typBatchCardPartsUsed.MfgDate = .MfgDate
						typBatchCardPartsUsed.PickedQty = .PickedQty * -1
						typBatchCardPartsUsed.MixName = .MixName
						typBatchCardPartsUsed.IssueNo = .IssueNo


						sSQL = clsBatchCardPartsUsed.GetSQL_SaveBatchCardPartsUsed(typBatchCardPartsUsed, typConnection)

						bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

						If bSuccess Then
							bSuccess = clsBatchCardPartsUsed.PopulateBatchCardPartID(typBatchCardPartsUsed, typConnection)
						End If

						If bSuccess Then
							bSuccess = clsBatchCardLoadSeq.SavePickedQtyAlterIntoSequence(typBatchCardPartsUsed, typConnection)
						End If

					End If
				End With
				' Lines after a failed one are never inserted, and bSuccess stays False through to
				' the return.
				If Not bSuccess Then Exit For
			Next iLine

			' Stock moves only after all lines are saved, because TransferStock walks the full
			' BatchBins list.
			If bSuccess And bIsIssue Then
				bSuccess = TransferStock(typPutAway, typConnection)
			End If

			' Runs only after a successful transfer and only when a batch card is set.
			If bSuccess And bIsIssue And typPutAway.BatchCardID > 0 Then
				sSQL = clsBatchCardPartsUsed.GetSQL_DeleteBlankLines(typPutAway.BatchCardID, typConnection)
				bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
			End If

			Return bSuccess

		Catch exp As Exception
			typConnection.chlHandler.Err_Handler( _
													System.Reflection.MethodBase.GetCurrentMethod.Name, _
													exp, _
													MsgBoxStyle.Critical)
			' Exceptions are reported and turned into False, so callers check only the Boolean.
			Return False

		End Try
	End Function

	''' <summary>
	''' Adds reservations in the put-away's own bin for one saved line, mirroring what the rollback
	''' subtracts. A packaged line sums its package contents per stock key against bins with
	''' StockNotesID 0 and marks the package reserved. A loose line adds PickedQty to the single bin
	''' row matching its exact key.
	''' </summary>
	Private Shared Function CommitStock(ByVal typPutAway As LANTAVIA.Entities.cls_WMS_PutAway _
									  , ByVal iRow As Integer _
									  , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Try
			Dim sSQL As String = ""

			If typPutAway.BatchBins(iRow).PackageID > 0 Then
				sSQL = "UPDATE WMS_ProdWHBatchBin SET ReservedQty = ReservedQty + PackLines.Quantity " & vbNewLine
				sSQL += " FROM WMS_ProdWHBatchBin " & vbNewLine
				sSQL += " INNER JOIN ( " & vbNewLine
				sSQL += "       SELECT " & vbNewLine
				sSQL += "          Sum([WMS_PackageLine].[Quantity]) as Quantity " & vbNewLine
				sSQL += "          , [WMS_Package].[PrincipalID] " & vbNewLine
				sSQL += "          , [WMS_PackageLine].[ProductID] " & vbNewLine
				sSQL += "          , [WMS_PackageLine].[SerialBatch] " & vbNewLine
				sSQL += "          , [WMS_PackageLine].[GradeID] " & vbNewLine
				sSQL += "          , [WMS_PackageLine].[UseByDate] " & vbNewLine
				sSQL += "          , [WMS_PackageLine].[MfgDate] " & vbNewLine
				sSQL += "       FROM " & vbNewLine
				sSQL += "            [WMS_PutAwayBatchBin] " & vbNewLine
				sSQL += "       INNER JOIN WMS_Package ON WMS_Package.ID = WMS_PutAwayBatchBin.PackageID " & vbNewLine
				sSQL += "       INNER JOIN WMS_PackageLine ON WMS_PackageLine.PackageID = WMS_Package.ID " & vbNewLine
				' The line is located by its saved ID, so SaveBatchBins must assign Identity
				' before calling this.
				sSQL += "       WHERE  [WMS_PutAwayBatchBin].[ID] = " & typPutAway.BatchBins(iRow).ID & vbNewLine
				sSQL += "       GROUP BY [WMS_PackageLine].[SerialBatch], [WMS_PackageLine].[GradeID], [WMS_Package].[PrincipalID], "
				sSQL += "       [WMS_PackageLine].[ProductID], [WMS_PackageLine].[UseByDate], [WMS_PackageLine].[MfgDate] " & vbNewLine
				sSQL += " ) AS PackLines " & vbNewLine
				sSQL += " ON ( " & vbNewLine
				sSQL += "        [WMS_ProdWHBatchBin].[WarehouseID] = " & typPutAway.WarehouseID & vbNewLine
				sSQL += "    AND [WMS_ProdWHBatchBin].[PrincipalID] = [PackLines].[PrincipalID] " & vbNewLine
				sSQL += "    AND [WMS_ProdWHBatchBin].[ProductID] = [PackLines].[ProductID] " & vbNewLine
				sSQL += "    AND [WMS_ProdWHBatchBin].[Serial_Batch] = [PackLines].[SerialBatch] " & vbNewLine
				sSQL += "    AND [WMS_ProdWHBatchBin].[GradeID] = [PackLines].[GradeID] " & vbNewLine
				sSQL += "    AND ([WMS_ProdWHBatchBin].[UseByDate] = [PackLines].[UseByDate] "
				sSQL += "        OR ([WMS_ProdWHBatchBin].[UseByDate] IS NULL AND [PackLines].[UseByDate] IS NULL)) "
				sSQL += "    AND ([WMS_ProdWHBatchBin].[MfgDate] = [PackLines].[MfgDate] "
				sSQL += "        OR ([WMS_ProdWHBatchBin].[MfgDate] IS NULL AND [PackLines].[MfgDate] IS NULL)) "
				sSQL += "    AND [WMS_ProdWHBatchBin].[BinLocationID] = " & typPutAway.BinLocationID & vbNewLine
				sSQL += "    AND [WMS_ProdWHBatchBin].[StockNotesID] = 0 " & vbNewLine
				sSQL += "    ) " & vbNewLine
				' Both statements go in one batch, so the package is flagged in the same execution
				' as its reservation.
				sSQL += " UPDATE WMS_Package SET IsReserved = 1 WHERE ID = " & typPutAway.BatchBins(iRow).PackageID & vbNewLine

			Else
				sSQL = "UPDATE WMS_ProdWHBatchBin SET ReservedQty = ReservedQty + " & typPutAway.BatchBins(iRow).PickedQty
				sSQL += " WHERE WarehouseID = " & typPutAway.WarehouseID
				sSQL += " AND PrincipalID = " & typPutAway.BatchBins(iRow).PrincipalID
				sSQL += " AND ProductID = " & typPutAway.BatchBins(iRow).ProductID
				sSQL += " AND BinLocationID = " & typPutAway.BinLocationID
				sSQL += " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(typPutAway.BatchBins(iRow).SerialBatch)
				sSQL += " AND GradeID = " & typPutAway.BatchBins(iRow).GradeID
				sSQL += " AND StockNotesID = " & typPutAway.BatchBins(iRow).StockNotesID

				' A Date that was never assigned holds 1/1/0001, so Year 1 means "no date" and
				' maps to IS NULL. For example, a line whose UseByDate was null in the database
				' adds "AND UseByDate IS NULL".
				If typPutAway.BatchBins(iRow).UseByDate.Year > 1 Then
					sSQL += " AND UseByDate = " & typConnection.dbcConnector.Date2SQL(typPutAway.BatchBins(iRow).UseByDate)
				Else
					sSQL += " AND UseByDate IS NULL "
				End If

				If typPutAway.BatchBins(iRow).MfgDate.Year > 1 Then
					sSQL += " AND MfgDate = " & typConnection.dbcConnector.Date2SQL(typPutAway.BatchBins(iRow).MfgDate)
				Else
					sSQL += " AND MfgDate IS NULL "
				End If
			End If

			Return typConnection.dbcConnector.ExecTransaction(sSQL)

		Catch exp As Exception
			typConnection.chlHandler.Err_Handler( _
													System.Reflection.MethodBase.GetCurrentMethod.Name, _
													exp, _
													MsgBoxStyle.Critical)

			Return False
		End Try

	End Function

	''' <summary>
	''' Moves stock for every line whose bin differs from the put-away's bin; lines in the same bin
	''' are skipped. Packaged lines are handed to TransferPackageLines, which writes its own
	''' transactions at once. Loose lines each add an outgoing and incoming pair to a list that is
	''' written at the end.
	''' </summary>
	Private Shared Function TransferStock(ByVal typPutAway As LANTAVIA.Entities.cls_WMS_PutAway _
										, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Try
			Dim bSuccess As Boolean
			Dim typReversalStockTransaction As LANTAVIA.Entities.cls_WMS_StockTransaction
			Dim oStockTransactions As New List(Of LANTAVIA.Entities.cls_WMS_StockTransaction)

			For iRow As Integer = 0 To typPutAway.BatchBins.Count - 1
				With typPutAway.BatchBins(iRow)
					If .BinLocationID <> typPutAway.BinLocationID Then
						If .PackageID > 0 Then
							bSuccess = TransferPackageLines(typPutAway, iRow, typConnection)
							' A package failure returns at once, and the loose transactions
							' collected so far are never written.
							If bSuccess Then Continue For Else Return False
						Else
							typReversalStockTransaction = New LANTAVIA.Entities.cls_WMS_StockTransaction

							typReversalStockTransaction.WarehouseID = typPutAway.WarehouseID
							typReversalStockTransaction.PrincipalID = .PrincipalID
							typReversalStockTransaction.ProductID = .ProductID
							typReversalStockTransaction.BinLocationID = typPutAway.BinLocationID
							typReversalStockTransaction.Serial_Batch = .SerialBatch
							typReversalStockTransaction.GradeID = .GradeID
							typReversalStockTransaction.UseByDate = .UseByDate
							typReversalStockTransaction.MfgDate = .MfgDate
							typReversalStockTransaction.StockNotesID = .StockNotesID
							typReversalStockTransaction._StockNotesText = ._StockNotesText
							' The outgoing leg is negative in the put-away's bin. For PickedQty 8,
							' this leg is -8 and the incoming leg below is +8 in the line's bin.
							typReversalStockTransaction.Qty = .PickedQty * -1
							typReversalStockTransaction.TransactionQty = typReversalStockTransaction.Qty
							' The line's UOM is mapped through GetProdAltUOM for this principal
							' and product, and that record's ID is stored.
							typReversalStockTransaction.UOMID =
								clsProdAltUOM.GetProdAltUOM( _
									typConnection _
								   , .PrincipalID _
								   , .ProductID _
								   , .UOMID).ID
							typReversalStockTransaction.TransactionType = StockTransType.Put_Away_Rollback
							typReversalStockTransaction.ReferenceID = typPutAway.ID
							typReversalStockTransaction.UserID = typConnection.chlHandler.UserID

							If typPutAway.MfgJobID > 0 Or typPutAway.BatchCardID > 0 Then typReversalStockTransaction._IsWIPLocation = True

							' This later assignment wins, so the put-away's LastUserID is the user
							' recorded on both legs.
							typReversalStockTransaction.UserID = typPutAway.LastUserID

							oStockTransactions.Add(typReversalStockTransaction)
							' The incoming leg is built from Clone of the outgoing leg and then
							' gets its own bin, positive quantities and WIP flag.
							typReversalStockTransaction = typReversalStockTransaction.Clone
							typReversalStockTransaction.BinLocationID = .BinLocationID
							typReversalStockTransaction.Qty = .PickedQty
							typReversalStockTransaction.TransactionQty = .PickedQty

							' This block runs only when the bins differ, so this equality is False
							' here and the incoming leg always gets _IsWIPLocation False.
							If (typPutAway.MfgJobID > 0 Or typPutAway.BatchCardID > 0) And .BinLocationID = typPutAway.BinLocationID Then
								typReversalStockTransaction._IsWIPLocation = True
							Else
								typReversalStockTransaction._IsWIPLocation = False
							End If
							oStockTransactions.Add(typReversalStockTransaction)
						End If
					End If
				End With
			Next iRow

			' If every line is packaged or sits in the put-away's bin, the list is empty and the
			' method succeeds without a database call.
			If oStockTransactions.Count > 0 Then
				bSuccess = clsStockTransaction.InsertStockTransactions(oStockTransactions, typConnection)
				' Stock levels are updated only after the transactions are inserted.
				If bSuccess Then bSuccess = clsProductWarehouseBatchBin.UpdateStockLevels(oStockTransactions, typConnection, False, False, False)
			Else
				bSuccess = True
			End If

			Return bSuccess

		Catch exp As Exception
			typConnection.chlHandler.Err_Handler( _
													System.Reflection.MethodBase.GetCurrentMethod.Name, _
													exp, _
													MsgBoxStyle.Critical)

			Return False
		End Try
	End Function


	''' <summary>
	''' Transfers one packaged line by pairing each non-zero package line as an outgoing leg in the
	''' put-away's bin and an incoming leg in the line's bin. It then writes the transactions,
	''' updates stock levels and saves the package with its new bin.
	''' </summary>
	Private Shared Function TransferPackageLines(ByVal typPutaway As LANTAVIA.Entities.cls_WMS_PutAway _
											   , ByVal iRow As Integer _
											   , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Try
			Dim typReversalStockTransaction As LANTAVIA.Entities.cls_WMS_StockTransaction
			Dim lUOMID As Long
			Dim bSuccess As Boolean
			Dim oTransactions As New List(Of LANTAVIA.Entities.cls_WMS_StockTransaction)

			Dim typPackage As LANTAVIA.Entities.cls_WMS_Package = clsPackage.GetWMS_Package(typConnection, typPutaway.BatchBins(iRow).PackageID, False, False)
			' The new bin is set only in memory here and is persisted at the end, and only if the
			' stock updates succeed.
			typPackage.BinLocationID = typPutaway.BatchBins(iRow).BinLocationID

			' Package lines are loaded only when the entity has none, and the loaded list is kept
			' on the batch-bin line.
			If typPutaway.BatchBins(iRow).PackageLines.Count = 0 Then
				typPutaway.BatchBins(iRow).PackageLines = clsPackageLine.GetPackageLines(typPutaway.BatchBins(iRow).PackageID, typConnection)
			End If

			For Each typPackageLine As LANTAVIA.Entities.cls_WMS_PackageLine In typPutaway.BatchBins(iRow).PackageLines
				' Zero-quantity package lines produce no transaction pair.
				If typPackageLine.Quantity <> 0 Then

					typReversalStockTransaction = New LANTAVIA.Entities.cls_WMS_StockTransaction

					typReversalStockTransaction.WarehouseID = typPutaway.WarehouseID
					typReversalStockTransaction.PrincipalID = typPutaway.BatchBins(iRow).PrincipalID
					typReversalStockTransaction.BinLocationID = typPutaway.BinLocationID

					With typPackageLine
						' The UOM comes from the product's stock-on-hand UOM, not from the line's
						' UOMID, and is then mapped through GetProdAltUOM.
						lUOMID = clsProduct.GetProductSOH_UOMID(.ProductID, typConnection)
						typReversalStockTransaction.ProductID = .ProductID
						typReversalStockTransaction.Serial_Batch = .SerialBatch
						typReversalStockTransaction.GradeID = .GradeID
						typReversalStockTransaction.UseByDate = .UseByDate
						typReversalStockTransaction.MfgDate = .MfgDate
						' For a package line of 5, the outgoing leg is -5 and the negated clone
						' below is +5.
						typReversalStockTransaction.Qty = .Quantity * -1
						typReversalStockTransaction.TransactionQty = typReversalStockTransaction.Qty
						typReversalStockTransaction.UOMID = clsProdAltUOM.GetProdAltUOM( _
															typConnection _
														   , typPutaway.BatchBins(iRow).PrincipalID _
														   , .ProductID _
														   , lUOMID).ID
						typReversalStockTransaction.TransactionType = StockTransType.Put_Away_Rollback
						typReversalStockTransaction.ReferenceID = typPutaway.ID
						typReversalStockTransaction.PackageID = .PackageID
						typReversalStockTransaction.UserID = typPutaway.LastUserID

						If typPutaway.MfgJobID > 0 Or typPutaway.BatchCardID > 0 Then typReversalStockTransaction._IsWIPLocation = True
					End With

					oTransactions.Add(typReversalStockTransaction)

					With typPutaway.BatchBins(iRow)
						typReversalStockTransaction = typReversalStockTransaction.Clone
						typReversalStockTransaction.BinLocationID = .BinLocationID
						' Negating the cloned quantities turns the outgoing leg into the incoming
						' one without re-reading the package line.
						typReversalStockTransaction.Qty = typReversalStockTransaction.Qty * -1
						typReversalStockTransaction.TransactionQty = typReversalStockTransaction.TransactionQty * -1

						If (typPutaway.MfgJobID > 0 Or typPutaway.BatchCardID > 0) And .BinLocationID = typPutaway.BinLocationID Then
							typReversalStockTransaction._IsWIPLocation = True
						Else
							typReversalStockTransaction._IsWIPLocation = False
						End If
					End With

					oTransactions.Add(typReversalStockTransaction)
				End If
			Next typPackageLine

			bSuccess = clsStockTransaction.InsertStockTransactions(oTransactions, typConnection)
			If bSuccess Then bSuccess = clsProductWarehouseBatchBin.UpdateStockLevels(oTransactions, typConnection, False, False, False)
			' The package is saved with today's date and its new bin only after both stock steps
			' succeed.
			If bSuccess Then bSuccess = clsPackage.UpdateWMS_Package(typPackage, True, typConnection, Today, Nothing, Nothing)

			Return bSuccess

		Catch exp As Exception
			typConnection.chlHandler.Err_Handler( _
													System.Reflection.MethodBase.GetCurrentMethod.Name, _
													exp, _
													MsgBoxStyle.Critical)

			Return False
		End Try
	End Function
	''' <summary>
	''' Returns the distinct non-zero package IDs on a put-away. An empty result or any error gives
	''' an empty list.
	''' </summary>
	Public Shared Function GetPutawayPackagesList(ByVal lPutawayID As Long, ByVal typConnection As clsConnectionVars) As List(Of Long)
		Dim lstPackageIDs As New List(Of Long)

		Try
			Dim sSQL As String = String.Format("SELECT DISTINCT PackageID FROM WMS_PutAwayBatchBin WHERE PutawayID = {0} AND PackageID > 0", lPutawayID)
			Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			' DatasetIsEmpty returns three states. An error is reported, an empty result adds
			' nothing, and any other result reads the rows.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
				Case TrueFalseErrorType.Error_Occured
					typConnection.chlHandler.Err_Handler(
					System.Reflection.MethodBase.GetCurrentMethod.Name,
					typConnection.dbcConnector.GetErrorException,
					MsgBoxStyle.Critical)

				Case TrueFalseErrorType.True_Value

				Case Else
					For Each dr As DataRow In ds.Tables(0).Rows
						' The PackageID column value is converted implicitly to Long when added.
						lstPackageIDs.Add(dr("PackageID"))
					Next

			End Select

		Catch exp As Exception
			typConnection.chlHandler.Err_Handler(
			System.Reflection.MethodBase.GetCurrentMethod.Name,
			exp,
			MsgBoxStyle.Critical)

		End Try

		Return lstPackageIDs
	End Function

End Class
