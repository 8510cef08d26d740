' Builds and saves replenishment stock movements that move stock from other bins into pick-face
' bin locations within one warehouse. AutoPickFaceReplenishment runs a stored listing query, tags
' each row with a priority option, and groups the rows either per product or, in consolidated
' mode, per principal, warehouse and priority. For each group, AssignStockToReplenishment finds
' source bins and adds batch detail lines to a new or reused movement. Movements that get detail
' lines are inserted and kept in a shared list, then updated and committed, and can afterwards be
' marked despatched in a second transaction.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CommonLibrary
Imports LANTAVIA.Enums
Public Class clsPickFaceReplenishment

    ''' <summary>
    ''' Shared by every call: it holds each movement inserted since the last call that opened its
    ''' own transaction. Consolidated grouping reuses entries from it, and the update and completion
    ''' steps walk it.
    ''' </summary>
    Private Shared _lstStockMovements As New List(Of cls_StockMovement)

#Region "Get SQL Statements"

    ''' <summary>
    ''' Fetches the stored listing statement by name and fills its language and replenish-to-max
    ''' placeholders. It then appends a WHERE clause in which each filter argument adds an AND
    ''' condition only when it is greater than zero, so zero means no filter. Example: warehouse 5
    ''' and product 12 give " WHERE 1 = 1  AND WarehouseID = 5 AND ProductID = 12". The stored
    ''' statement must therefore end where a WHERE clause can follow.
    ''' </summary>
    Public Shared Function GetSQL_AutoPickFaceReplenishment(ByVal typConnection As IConnectionVars,
                                                Optional ByVal lForFromWarehouseID As Long = 0,
                                                Optional ByVal lForPrincipalID As Long = 0,
                                                Optional ByVal lForProductID As Long = 0,
                                                Optional ByVal lForPickBinLocationID As Long = 0,
                                                Optional ByVal typReplenishToMax As YesNoType = Nothing) As String
        'cls_SQLStatements
        Dim Sql = clsGridInfo.GetSQLStatement("WHERE Name = 'TaskActions_PickFaceReplenishListing'", typConnection)
        Dim strSql = ""
        strSql = Sql.SQL_Statement.Replace("%LangID%", sysInfo.CurrentLanguageID)
        strSql = strSql.Replace("%ReplenishToMax%", typReplenishToMax)
        ' 1 = 1 lets each optional filter start with AND, whichever filters are set.
        strSql += " WHERE 1 = 1 "
        If lForFromWarehouseID > 0 Then strSql += " AND WarehouseID = " & lForFromWarehouseID.ToString()
        If lForPrincipalID > 0 Then strSql += " AND PrincipalID = " & lForPrincipalID.ToString()
        If lForProductID > 0 Then strSql += " AND ProductID = " & lForProductID.ToString()
        If lForPickBinLocationID > 0 Then strSql += " AND BinLocationID = " & lForPickBinLocationID.ToString()
        Return strSql

    End Function

#End Region

    ''' <summary>
    ''' Projects each row to its principal, computed priority option and warehouse, then removes
    ''' repeats, so each combination is handled as one consolidated group. It reads the
    ''' PriorityOption column, which AutoPickFaceReplenishment adds before calling.
    ''' </summary>
    Private Shared Function GetPriorityGroups(dt As DataTable) As List(Of structPriorityGroup)
        Return dt.AsEnumerable().Select(Function(row) New structPriorityGroup With
       {.PrincipalID = row.Field(Of Long)("PrincipalID"),
        .PriorityOption = row.Field(Of Integer)("PriorityOption"),
        .WarehouseID = row.Field(Of Long)("WarehouseID")}).Distinct().ToList()
    End Function

    ''' <summary>
    ''' Projects each row to principal, product, product code and warehouse and removes repeats,
    ''' giving one group per product for the non-consolidated path.
    ''' </summary>
    Private Shared Function GetProductGroups(dt As DataTable) As List(Of structProductGroup)
        Return dt.AsEnumerable().Select(Function(row) New structProductGroup With
       {.PrincipalID = row.Field(Of Long)("PrincipalID"),
        .ProductID = row.Field(Of Long)("ProductID"),
        .ProductCode = row.Field(Of String)("ProductCode"),
        .WarehouseID = row.Field(Of Long)("WarehouseID")}).Distinct().ToList()
    End Function


    ''' <summary>
    ''' Zero filter arguments mean no filter. A negative iPriority forces consolidated mode, and a
    ''' positive iPriority below a group's computed priority replaces the movement's priority. A
    ''' positive decPickQty caps each row's required quantity in consolidated mode. With
    ''' bCommitTrans False, the transaction is left open for the caller and the update, commit and
    ''' completion steps are skipped. The result carries created, skipped and error counts plus
    ''' message text.
    ''' </summary>
    Public Shared Function AutoPickFaceReplenishment(ByVal typConnection As IConnectionVars,
                                                Optional ByVal lForFromWarehouseID As Long = 0,
                                                Optional ByVal lForPrincipalID As Long = 0,
                                                Optional ByVal lForProductID As Long = 0,
                                                Optional ByVal lForPickBinLocationID As Long = 0,
                                                Optional ByVal iPriority As Integer = 0,
                                                Optional ByVal decPickQty As Decimal = 0,
                                                Optional ByVal bCompleteStockMovement As Boolean = False,
                                                Optional ByVal bCommitTrans As Boolean = True,
                                                Optional ByVal bManualReplenishment As Boolean = False,
                                                Optional ByVal typReplenishToMax As YesNoType = YesNoType.No) As clsPickFaceReplenishmentResult

        ' The error list is created before the Try so that every return path, including the Catch,
        ' can add messages to it.
        Dim typResult As New clsPickFaceReplenishmentResult
        typResult.Errors = New List(Of String)

        Try
            Dim blnResult As Boolean
            Dim strSQL As String = ""
            Dim dsReplenishment As DataSet
            Dim decRequiredQty As Decimal = 0
            Dim decSOHQty As Decimal = 0
            Dim strProductDescription As String = 0
            Dim lBinLocationID As Long = 0
            Dim lUOMID As Long
            ' Consolidation comes from the client preference, or is forced by any negative
            ' iPriority value.
            Dim bConsolidateReplenishments As Boolean = clsClientPreferences.GetClientPrefYesNo("CONSOLIDATE_REPLENISHMENTS", typConnection, YesNoType.No) = YesNoType.Yes OrElse iPriority < 0
            ' This is the starting UOM for every row. It is reset per row because the fallback
            ' below can switch a row to the product's stock-on-hand UOM.
            Dim lReplenishmentUOMID As Long = clsClientPreferences.GetClientPrefDefaultID("REPLENISHMENT_UOM", typConnection)

            ' A new transaction is opened, and the shared list reset, only when no transaction is
            ' active. Inside a caller's transaction, movements from earlier calls stay in the
            ' list, so consolidated grouping can extend them and the update loop saves them again.
            If Not typConnection.dbcConnector.IsInTransaction Then
                _lstStockMovements = New List(Of cls_StockMovement)
                blnResult = typConnection.dbcConnector.BeginTransaction()
            Else
                blnResult = True
            End If

            If blnResult Then
                strSQL = GetSQL_AutoPickFaceReplenishment(typConnection, lForFromWarehouseID, lForPrincipalID, lForProductID, lForPickBinLocationID, typReplenishToMax)
                If String.IsNullOrEmpty(strSQL) Then
                    typResult.Errors.Add("Error: could not find auto replenishment SQL in GridInfo")
                    typResult.Result = ReturnTypes.Error
                    blnResult = False
                End If
            End If
            Dim blnDataSetLoaded As Boolean = False
            dsReplenishment = typConnection.dbcConnector.GetDataSet(strSQL)
            ' An empty listing sets neither flag. Nothing is then built, but blnResult stays True,
            ' so the run still commits and reports Complete with zero movements created.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsReplenishment)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    typResult.Errors.Add("Error: could not find auto replenishment SQL in GridInfo")
                    typResult.Result = ReturnTypes.Error
                    blnResult = False
                Case Else
                    blnDataSetLoaded = True
            End Select

            If blnResult And blnDataSetLoaded Then
                Dim dt = dsReplenishment.Tables(0)
                ' Each row gets priority option 1 when the ordered quantity exceeds stock on hand
                ' and 2 otherwise. Example: QtyOrdered 10 with SOHQty 4 gives 1, while 4 with 4
                ' gives 2.
                dt.Columns.Add(New DataColumn("PriorityOption", GetType(Integer)))
                For Each dataRow As DataRow In dt.Rows
                    If dataRow("QtyOrdered") > dataRow("SOHQty") Then
                        'PriorityOption= "Qtys > SOH"
                        dataRow("PriorityOption") = 1
                    Else
                        'PriorityOption= "Qtys < SOH"
                        dataRow("PriorityOption") = 2
                    End If
                Next
                ' In per-product mode, each product group gets its own movement, which is inserted
                ' on its own.
                If Not bConsolidateReplenishments Then
                    For Each group As structProductGroup In GetProductGroups(dt)
                        ' After a failed insert, the remaining groups are left unprocessed so the
                        ' failure can reach the rollback below.
                        If Not blnResult Then Exit For
                        ' These checks repeat the SQL filters against the grouped values. The
                        ' product filter applies here but is not used in consolidated mode.
                        If lForFromWarehouseID <= 0 OrElse group.WarehouseID = lForFromWarehouseID Then
                            If lForProductID <= 0 OrElse group.ProductID = lForProductID Then
                                If lForPrincipalID <= 0 OrElse group.PrincipalID = lForPrincipalID Then

                                    ' The warehouse code and product description are loaded for
                                    ' the error and skip messages.
                                    Dim warehouseParam As cls_WMS_Warehouse = clsWarehouse.GetWarehouse(typConnection, group.WarehouseID, True, False)
                                    Dim productParam As cls_Product = clsProduct.GetProduct(typConnection, group.ProductID, False, False)

                                    ' Priority 0 is passed so the new movement's priority stays
                                    ' unset until the first matching row supplies one.
                                    Dim typReplenishment As cls_StockMovement = GetNewReplenishmentStockMovement(typConnection, group.PrincipalID, group.WarehouseID, group.WarehouseID, $"Product Auto Pick Location Replenishment {group.ProductCode}", 0)
                                    For Each aRow As DataRow In dt.Rows
                                        ' The movement takes the priority of the first matching
                                        ' row in table order. The PriorityOption = 0 test stops
                                        ' later rows from overwriting it.
                                        If typReplenishment.PriorityOption = 0 AndAlso aRow("PrincipalID") = group.PrincipalID AndAlso aRow("ProductID") = group.ProductID AndAlso aRow("WarehouseID") = group.WarehouseID Then
                                            typReplenishment.PriorityOption = aRow("PriorityOption")
                                        End If
                                        If aRow("PrincipalID") = group.PrincipalID And aRow("ProductID") = group.ProductID And aRow("WarehouseID") = group.WarehouseID Then
                                            lUOMID = lReplenishmentUOMID
                                            Dim lID As Long = aRow("ID")
                                            lBinLocationID = aRow("BinLocationID")
                                            decRequiredQty = aRow("RequiredQty")
                                            decSOHQty = aRow("SOHQty")
                                            If aRow("PickQty") <= decPickQty Then decPickQty = aRow("PickQty")
                                            If lForPickBinLocationID <= 0 OrElse lBinLocationID = lForPickBinLocationID Then
                                                ' The required quantity is converted from
                                                ' stock-on-hand units into the replenishment UOM. A
                                                ' zero result for a nonzero requirement is treated
                                                ' as unconvertible, and the row falls back to the
                                                ' product's stock-on-hand UOM with the raw quantity.
                                                Dim decRequiredQtyConv As Decimal = clsUnitOfMeasure.GetFromStockOnHandUOMQty(group.ProductID, lUOMID, decRequiredQty, typConnection, False)
                                                If decRequiredQtyConv = 0 AndAlso decRequiredQty <> 0 Then
                                                    lUOMID = clsProduct.GetProductSOH_UOMID(group.ProductID, typConnection)
                                                    decRequiredQtyConv = decRequiredQty
                                                End If
                                                ' The quantity is floored to whole replenishment
                                                ' units and then converted back, so both figures
                                                ' describe the same whole units. Example: with 12
                                                ' per carton, 25 required gives 2.08, floored to 2
                                                ' cartons, which converts back to 24 stock-on-hand
                                                ' units.
                                                decRequiredQtyConv = Math.Floor(decRequiredQtyConv)
                                                Dim decConverstionRequiredQty As Decimal = clsUnitOfMeasure.GetStockOnHandUOMQty(group.ProductID, lUOMID, decRequiredQtyConv, typConnection)
                                                AssignStockToReplenishment(typReplenishment, group.PrincipalID, group.ProductID, lBinLocationID, group.WarehouseID, decSOHQty, decConverstionRequiredQty, decRequiredQtyConv, lReplenishmentUOMID, typConnection)
                                            End If
                                        End If
                                    Next
                                    ' Batch detail lines are counted across all lines. A movement
                                    ' whose lines found no source stock has none and is not saved.
                                    Dim iReplenishLines As Integer = 0

                                    For Each itm In typReplenishment.StockMovementLines
                                        iReplenishLines += itm.BatchDetailLines.Count
                                    Next
                                    If iReplenishLines > 0 Then

                                        ' After the insert, the stored record is read back to copy
                                        ' the generated ID, number, movement date and last-updated
                                        ' value onto the in-memory object. The update and
                                        ' completion steps then work with the saved identity and
                                        ' timestamp.
                                        blnResult = clsStockMovement.InsertStockMovement(typReplenishment, True, False, typConnection, False, True, False)
                                        If blnResult Then
                                            Dim stockMovement = clsStockMovement.GetStockMovement(typReplenishment.ID, typConnection)
                                            'Update with saved data
                                            typReplenishment.ID = stockMovement.ID
                                            typReplenishment.StockMovementNo = stockMovement.StockMovementNo
                                            typReplenishment.ActualMovementDate = stockMovement.ActualMovementDate
                                            typReplenishment.LastUpdated = stockMovement.LastUpdated
                                            _lstStockMovements.Add(typReplenishment)
                                            typResult.StockMovementsCreated += 1
                                        End If
                                        If Not blnResult Then
                                            typResult.ReplenishmentsError += 1
                                            ' decSOHQty here holds the value from the last
                                            ' matching row that was processed, not a total for the
                                            ' product.
                                            typResult.Errors.Add(warehouseParam.Code & " - " & String.Format("Error saving new replenishment stock movement for product {0} - {1}, current stock available: {2}", group.ProductCode, productParam.LongDescription, decSOHQty))
                                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "LANTAVIA_Replenishment - Error inserting new stock movement", MsgBoxStyle.Critical)
                                        End If
                                    Else
                                        ' A skipped group counts toward ReplenishmentsSkipped,
                                        ' which turns the final result into Partial.
                                        typResult.Errors.Add(warehouseParam.Code & " - " & String.Format("Skipped new replenishment stock movement for product {0} - {1}, could not match stock, current stock available: {2}", group.ProductCode, productParam.LongDescription, decSOHQty))
                                        typResult.ReplenishmentsSkipped += 1
                                    End If
                                End If
                            End If
                        End If
                    Next
                Else
                    ' In consolidated mode, there is one movement per principal, warehouse and
                    ' priority. It can be one already built earlier in the same transaction.
                    For Each group As structPriorityGroup In GetPriorityGroups(dt)
                        If Not blnResult Then Exit For
                        If lForFromWarehouseID <= 0 OrElse group.WarehouseID = lForFromWarehouseID Then
                            If lForPrincipalID <= 0 OrElse group.PrincipalID = lForPrincipalID Then
                                ' The computed priority is kept for row matching, because the
                                ' group's priority may be overridden. Example: rows tagged 2 with
                                ' iPriority 1 give a movement with priority 1 whose rows are still
                                ' selected by 2.
                                Dim iGroupPriorityOption As Integer = group.PriorityOption
                                If iPriority < group.PriorityOption AndAlso iPriority > 0 Then
                                    'Bypass the system prioritization
                                    group.PriorityOption = iPriority
                                End If
                                ' Manual runs leave the priority out of the movement note.
                                Dim strProgress As String = CStr(IIf(bManualReplenishment, "Manual Pick Location ", "Auto Pick Location ")) & "Replenishment " & CStr(IIf(bManualReplenishment, "", $" Priority {group.PriorityOption}"))
                                Dim warehouseParam As cls_WMS_Warehouse = clsWarehouse.GetWarehouse(typConnection, group.WarehouseID, True, False)
                                ' blnFound stays True when no existing movement matches, which
                                ' means a new one must be inserted. It becomes False when a
                                ' movement from the shared list is reused.
                                Dim blnFound As Boolean = True
                                Dim typReplenishment As cls_StockMovement = Nothing
                                For Each typExistingReplenishment In _lstStockMovements
                                    ' A match needs the same principal, both warehouses and the
                                    ' (possibly overridden) priority. A reused movement gets its
                                    ' new lines in memory, and the update loop after the groups
                                    ' saves them.
                                    If typExistingReplenishment.PrincipalID = group.PrincipalID And typExistingReplenishment.FromWarehouseID = group.WarehouseID And typExistingReplenishment.ToWarehouseID = group.WarehouseID And typExistingReplenishment.PriorityOption = group.PriorityOption Then
                                        typReplenishment = typExistingReplenishment
                                        blnFound = False
                                        Exit For
                                    End If
                                Next

                                If typReplenishment Is Nothing Then
                                    typReplenishment = GetNewReplenishmentStockMovement(typConnection, group.PrincipalID, group.WarehouseID, group.WarehouseID, strProgress, group.PriorityOption)
                                End If
                                Dim lProductID As Long = 0
                                Dim strBins As String = ""
                                For Each aRow As DataRow In dt.Rows
                                    ' Rows are selected by the group's original computed priority,
                                    ' not by the override.
                                    If aRow("PrincipalID") = group.PrincipalID And aRow("WarehouseID") = group.WarehouseID And aRow("PriorityOption") = iGroupPriorityOption Then
                                        lUOMID = lReplenishmentUOMID
                                        lProductID = aRow("ProductID")
                                        Dim lID As Long = aRow("ID")
                                        lBinLocationID = aRow("BinLocationID")
                                        decRequiredQty = aRow("RequiredQty")
                                        decSOHQty = aRow("SOHQty")
                                        ' A positive pick quantity caps the requirement. Example:
                                        ' required 30 with pick quantity 10 becomes 10, while
                                        ' required 5 with pick quantity 10 stays 5.
                                        If decPickQty > 0 AndAlso decRequiredQty >= decPickQty Then decRequiredQty = decPickQty
                                        If lForPickBinLocationID <= 0 OrElse lBinLocationID = lForPickBinLocationID Then
                                            Dim decRequiredQtyConv As Decimal = clsUnitOfMeasure.GetFromStockOnHandUOMQty(lProductID, lUOMID, decRequiredQty, typConnection, True)
                                            If decRequiredQtyConv = 0 AndAlso decRequiredQty <> 0 Then
                                                lUOMID = clsProduct.GetProductSOH_UOMID(lProductID, typConnection)
                                                decRequiredQtyConv = decRequiredQty
                                            End If
                                            decRequiredQtyConv = Math.Floor(decRequiredQtyConv)
                                            Dim decConverstionRequiredQty As Decimal = clsUnitOfMeasure.GetStockOnHandUOMQty(lProductID, lUOMID, decRequiredQtyConv, typConnection)
                                            Dim productParam As cls_Product = clsProduct.GetProduct(typConnection, lProductID, False, False)
                                            ' Rows without stock on hand are gathered into text
                                            ' for the skip message below.
                                            If decSOHQty <= 0 Then
                                                If Not String.IsNullOrEmpty(strBins) Then strBins += ", "
                                                strBins += $"{productParam.Code} - {productParam.LongDescription}, stock on hand quantity {decSOHQty}"
                                            End If
                                            AssignStockToReplenishment(typReplenishment, group.PrincipalID, lProductID, lBinLocationID, group.WarehouseID, decSOHQty, decConverstionRequiredQty, decRequiredQtyConv, lUOMID, typConnection)
                                        End If
                                    End If
                                Next
                                Dim iReplenishLines As Integer = 0
                                For Each itm In typReplenishment.StockMovementLines
                                    iReplenishLines += itm.BatchDetailLines.Count
                                Next
                                ' There are three outcomes here. A new movement with detail lines
                                ' is inserted. A reused movement, which already holds detail
                                ' lines, only needs blnResult set to True and is saved by the
                                ' update loop. A movement with no detail lines is reported as
                                ' skipped.
                                If blnFound AndAlso iReplenishLines > 0 Then
                                    blnResult = clsStockMovement.InsertStockMovement(typReplenishment, False, False, typConnection, False, True, False)
                                    If blnResult Then
                                        Dim stockMovement = clsStockMovement.GetStockMovement(typReplenishment.ID, typConnection)
                                        'Update with saved data
                                        typReplenishment.ID = stockMovement.ID
                                        typReplenishment.StockMovementNo = stockMovement.StockMovementNo
                                        typReplenishment.ActualMovementDate = stockMovement.ActualMovementDate
                                        typReplenishment.LastUpdated = stockMovement.LastUpdated
                                        _lstStockMovements.Add(typReplenishment)
                                        typResult.StockMovementsCreated += 1
                                    End If
                                    If Not blnResult Then
                                        typResult.ReplenishmentsError += 1
                                        typResult.Errors.Add(warehouseParam.Code & " - " & "Error saving new replenishment stock movement for priority " & group.PriorityOption)
                                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "LANTAVIA_Replenishment - Error inserting new stock movement", MsgBoxStyle.Critical)
                                    End If
                                ElseIf iReplenishLines > 0 Then
                                    blnResult = True
                                Else
                                    typResult.Errors.Add(warehouseParam.Code & " - " & $"Skipped new replenishment stock movement for some product(s), could not match stock - {strBins}")
                                    typResult.ReplenishmentsSkipped += 1
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            ' Every movement in the shared list is saved again, including lines added to reused
            ' movements after their insert. The loop stops calling updates after the first
            ' failure.
            If blnResult Then
                If bCommitTrans Then
                    For Each stockMovement In _lstStockMovements
                        If blnResult Then
                            blnResult = clsStockMovement.UpdateStockMovement(stockMovement, True, False, typConnection, False, True)
                        End If
                    Next
                End If
            End If

            'Then commit
            If blnResult Then
                If bCommitTrans Then
                    If blnResult Then blnResult = typConnection.dbcConnector.CommitTransaction
                End If
            End If

            If blnResult Then
                If bCommitTrans Then
                    If bCompleteStockMovement Then
                        ' Completion runs in a second transaction after the first commit. A
                        ' completion failure therefore rolls back only the status changes, not the
                        ' inserted movements.
                        blnResult = typConnection.dbcConnector.BeginTransaction()
                        For Each stockMovement In _lstStockMovements
                            If blnResult Then
                                blnResult = CompleteStockMovementReplenishment(stockMovement, typConnection)
                            End If
                        Next

                        If blnResult Then
                            blnResult = typConnection.dbcConnector.CommitTransaction()
                        End If
                    End If
                End If
            End If
            ' A failed step lands here and rolls back the open transaction. Result changes only
            ' where an earlier step set Error, and the failure is counted in Exceptions.
            If blnResult = False Then
                Call typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typResult.Exceptions += 1
                Return typResult
            End If

            If blnResult Then
                ' Any skipped group makes the run Partial, even when other movements were created.
                If typResult.ReplenishmentsSkipped > 0 Then
                    typResult.Result = ReturnTypes.Partial
                Else
                    typResult.Result = ReturnTypes.Complete
                End If
            End If

            Return typResult
        Catch ex As Exception
            ' The rollback runs whether or not this call opened the transaction, so a caller's
            ' open transaction is rolled back as well.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            typResult.Result = ReturnTypes.Error
            typResult.Exceptions += 1
            Return typResult
        End Try

    End Function


    ''' <summary>
    ''' Sets the movement's status to the Despatched status looked up from the parameter table, then
    ''' saves it. It returns False on a failed save or an exception and leaves the rollback to the
    ''' caller.
    ''' </summary>
    Public Shared Function CompleteStockMovementReplenishment(ByVal typStockMovement As cls_StockMovement,
                                                              ByVal typConnection As IConnectionVars) As Boolean
        Dim blnResult As Boolean = True
        Try
            'Update the replenishment to completed
            If blnResult Then
                typStockMovement.StatusID = clsParamVar.GetID(typConnection, "STOCK_MOVEMENT_STATUS", eStockMovementStatus.Despatched, ReturnTypes.NumField1, False)
                blnResult = clsStockMovement.UpdateStockMovement(typStockMovement, True, True, typConnection, False, True)
            End If

            Return blnResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds an unsaved replenishment movement with ID 0, Entered status, moves from packages
    ''' allowed, the replenishment flag set and an empty line array. The priority is set only when
    ''' it is positive, so 0 leaves the object's default.
    ''' </summary>
    Public Shared Function GetNewReplenishmentStockMovement(ByVal typConnection As IConnectionVars,
                                                            ByVal lPrincipalID As Long,
                                                            ByVal lFromWarehouseID As Long,
                                                            ByVal lToWarehouseID As Long,
                                                            ByVal sDescription As String,
                                                            ByVal iPriorityOption As Integer) As cls_StockMovement
        Dim typStockMovement As New cls_StockMovement
        typStockMovement.ID = 0
        typStockMovement.StockMovementType = e_StockMovementType.Replenishment
        typStockMovement.StockMovementDate = Date.Now
        typStockMovement.PrincipalID = lPrincipalID
        typStockMovement.FromWarehouseID = lFromWarehouseID
        typStockMovement.ToWarehouseID = lToWarehouseID
        typStockMovement.Reference = ""
        typStockMovement.Notes = sDescription
        typStockMovement.UserID = typConnection.chlHandler.UserID
        typStockMovement.StatusID = clsParamVar.GetID(typConnection, "STOCK_MOVEMENT_STATUS", eStockMovementStatus.Entered, ReturnTypes.NumField1, False)
        typStockMovement.LastUpdated = Date.Now
        typStockMovement.AllowMoveFromPackagesFlag = YesNoType.Yes
        If iPriorityOption > 0 Then
            typStockMovement.PriorityOption = iPriorityOption
        End If
        typStockMovement.IsReplenishmentFlag = 1

        Dim lstLines As New List(Of cls_StockMovementLine)
        ' The empty array lets the line-counting loops in AutoPickFaceReplenishment run before any
        ' line is added.
        typStockMovement.StockMovementLines = lstLines.ToArray
        Return typStockMovement
    End Function

    ''' <summary>
    ''' Builds a line in the given UOM. TransferQty is in that UOM, and SOHQuantity is the same
    ''' amount converted to stock-on-hand units. The empty batch detail list is filled later by
    ''' AddBatchDetailLineToStockMovementLine.
    ''' </summary>
    Public Shared Function GetNewReplenishmentStockMovementLine(ByVal lProductID As Long,
                                                                ByVal decRequiredQtyConv As Decimal,
                                                                ByVal lUOMID As Long,
                                                                ByVal typConnection As IConnectionVars) As cls_StockMovementLine
        Dim typLine As New cls_StockMovementLine
        typLine.ProductID = lProductID
        typLine.SOHQuantity = clsUnitOfMeasure.GetStockOnHandUOMQty(lUOMID, decRequiredQtyConv, typConnection)
        typLine.TransferQty = decRequiredQtyConv
        typLine.UOMID = lUOMID
        typLine.ToProductID = 0
        typLine.ProductCost = 0
        Dim lstDetails As New List(Of cls_StockMovementBatchDetail)
        typLine.BatchDetailLines = lstDetails
        Return typLine
    End Function

    ''' <summary>
    ''' Finds the product's alternate UOM record for the replenishment UOM. When none is found or
    ''' its ID is not positive, it falls back to the product's stock-on-hand alternate UOM record.
    ''' </summary>
    Private Shared Function GetReplenishmentProdAltUOMID(ByVal lPrincipalID As Long, lProductID As Long, lReplenishmentUOMID As Long, typConnection As IConnectionVars) As Long
        Dim lReplenishmentProdAltUOMID As Long = 0
        Dim typProdAltUOM = clsProdAltUOM.GetProdAltUOM_ProdUOMID(lProductID, typConnection, lReplenishmentUOMID)
        If typProdAltUOM IsNot Nothing AndAlso typProdAltUOM.ID > 0 Then
            lReplenishmentProdAltUOMID = typProdAltUOM.ID
        End If
        If lReplenishmentProdAltUOMID <= 0 Then
            lReplenishmentProdAltUOMID = clsProdAltUOM.GetProdAltUOM_SOH(lPrincipalID, lProductID, typConnection).ID
        End If
        Return lReplenishmentProdAltUOMID
    End Function

    ''' <summary>
    ''' Fills a line for one pick bin from the product's other bins in the warehouse. decRequiredQty
    ''' is in stock-on-hand units, and decRequiredQtyConv is in whole units of the line's UOM. When
    ''' a bin's stock does not divide into whole units, its leftover can go onto a second line in
    ''' stock-on-hand UOM, and the main line is shrunk if the need cannot be met.
    ''' </summary>
    Public Shared Sub AssignStockToReplenishment(ByVal typStockMovement As cls_StockMovement, ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal lBinLocationID As Long, ByVal lFromWarehouseID As Long, ByVal decSOHQty As Decimal, ByVal decRequiredQty As Decimal, ByVal decRequiredQtyConv As Decimal, ByVal lReplenishmentUOMID As Long, ByVal typConnection As IConnectionVars, Optional ByVal typLine As cls_StockMovementLine = Nothing, Optional ByVal typLineSOHUOM As cls_StockMovementLine = Nothing)
        'decRequiredQtyConv comes through already converted
        Dim lReplenishmentProdAltUOMID As Long = GetReplenishmentProdAltUOMID(lPrincipalID, lProductID, lReplenishmentUOMID, typConnection)
        ' This stock-on-hand alternate UOM is used for the second line that carries leftovers
        ' below one whole unit.
        Dim typProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM_SOH(lPrincipalID, lProductID, typConnection)
        Dim blnNewReplenishmentLine As Boolean
        Dim blnDoSOHUOMReplenishmentLine As Boolean
        ' A line is created, and later added to the movement, only when the caller passes none.
        ' When lines are passed in, they are filled further but not added again.
        If typLine Is Nothing Then 'This code block is for new stock movements to be replenished to SOH
            blnNewReplenishmentLine = True
            typLine = GetNewReplenishmentStockMovementLine(lProductID, decRequiredQtyConv, lReplenishmentProdAltUOMID, typConnection)
        End If

        Dim lPackageID As Long = 0
        ' The target pick bin is passed in, and the returned rows are adjusted in place below as
        ' stock is taken from them.
        Dim dsPickBins = clsSalesOrderPickBin.GetPickBins(DateTime.Now, New List(Of Long), lProductID, _
                                                          decRequiredQty, lFromWarehouseID, _
                                                          New DataView, typConnection, _
                                                          0, False, True, lPrincipalID, 0, False, False, _
                                                          0, False, False, lBinLocationID)
        'Findbins automatically works off required qty then SOH Qty of sorted datasource in clsSalesOrderPickBin.GetPickBins
        Dim decTotalStockAvailable As Decimal = 0
        Dim decTotalSOHUOMStock As Decimal = 0
        If dsPickBins IsNot Nothing AndAlso dsPickBins.Tables.Count > 0 Then
            Dim dtPickBins As DataTable = dsPickBins.Tables(0)
            Dim decStockOnHand As Decimal
            Dim decConvRequiredQty As Decimal
            For Each aRow As DataRow In dtPickBins.Rows
                ' The target bin itself is never used as a source.
                If Not aRow("BinLocationID") = lBinLocationID Then 'If current bin is the same as new bin then skip
                    Dim lProdWHBatchBinID As Long = aRow("ID")
                    ' Available stock is stock on hand minus reserved, converted to the line's UOM
                    ' and floored to whole units.
                    decStockOnHand = aRow("SOHQty") - aRow("ReservedQty")
                    decConvRequiredQty = clsUnitOfMeasure.GetFromStockOnHandUOMQty(typLine.UOMID, decStockOnHand, typConnection)
                    decConvRequiredQty = Math.Floor(decConvRequiredQty)

                    ' The test is strictly greater than. Example: needing 2 cartons, a bin with 3
                    ' is used in one step here, while a bin with exactly 2 goes through the next
                    ' branch, which also takes 2 and then ends the loop.
                    If decConvRequiredQty > decRequiredQtyConv Then 'If bin has enough stock for full movement qty
                        'No need to find extra stock
                        lProdWHBatchBinID = aRow("ID")
                        lPackageID = aRow("PackageID")
                        Dim typProdWHBatchBin = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(lProdWHBatchBinID, typConnection)
                        AddBatchDetailLineToStockMovementLine(typLine, typProdWHBatchBin, decRequiredQtyConv, lBinLocationID, lPackageID, typConnection)
                        ' The row's stock is reduced by the full requirement, and both
                        ' requirements drop to zero, so no further bins are needed.
                        aRow("SOHQty") = aRow("SOHQty") - decRequiredQty
                        decStockOnHand = aRow("SOHQty") - aRow("ReservedQty")
                        decRequiredQty = 0
                        decRequiredQtyConv = 0
                        decTotalStockAvailable += decStockOnHand
                        Exit For
                    ElseIf decConvRequiredQty > 0 Then 'If bin has limited stock for full movement qty
                        'Find extra stock
                        lProdWHBatchBinID = aRow("ID")
                        lPackageID = aRow("PackageID")
                        Dim typProdWHBatchBin = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(lProdWHBatchBinID, typConnection)
                        AddBatchDetailLineToStockMovementLine(typLine, typProdWHBatchBin, decConvRequiredQty, lBinLocationID, lPackageID, typConnection)
                        Dim decConversionSOH As Decimal = clsUnitOfMeasure.GetStockOnHandUOMQty(typLine.UOMID, decConvRequiredQty, typConnection)
                        aRow("SOHQty") = aRow("SOHQty") - decConversionSOH
                        decStockOnHand = aRow("SOHQty") - aRow("ReservedQty")
                        decRequiredQty -= decConversionSOH
                        ' The part of the bin left below one whole unit goes onto the
                        ' stock-on-hand UOM line while need remains. Example: with 12 per carton,
                        ' a need of 36 and a bin holding 30, 2 cartons (24) are taken, the 6 left
                        ' over go onto that line, and 6 remain needed.
                        If decStockOnHand > 0 AndAlso decRequiredQty > 0 Then
                            If typLineSOHUOM Is Nothing Then
                                typLineSOHUOM = GetNewReplenishmentStockMovementLine(lProductID, decStockOnHand, typProdAltUOM.ID, typConnection)
                            Else
                                typLineSOHUOM.SOHQuantity += decStockOnHand
                                typLineSOHUOM.TransferQty += decStockOnHand
                            End If
                            AddBatchDetailLineToStockMovementLine(typLineSOHUOM, typProdWHBatchBin, decStockOnHand, lBinLocationID, lPackageID, typConnection)
                            decRequiredQty -= decStockOnHand
                            decTotalSOHUOMStock += decStockOnHand
                            blnDoSOHUOMReplenishmentLine = True
                        End If
                        ' The remaining need is recomputed in whole line units, and the scan stops
                        ' when none is left. In the example, 6 over 12 floors to 0.
                        decRequiredQtyConv = Math.Floor(clsUnitOfMeasure.GetFromStockOnHandUOMQty(typLine.UOMID, decRequiredQty, typConnection))
                        If decRequiredQtyConv <= 0 Then Exit For
                    End If

                End If
            Next
            ' A new line is added to the movement only if some source bin gave it a batch detail.
            If blnNewReplenishmentLine AndAlso typLine.BatchDetailLines IsNot Nothing AndAlso typLine.BatchDetailLines.Count > 0 Then
                clsCommonFunctions.AddLine(typStockMovement.StockMovementLines, typLine)
            End If
            If blnDoSOHUOMReplenishmentLine AndAlso typLineSOHUOM IsNot Nothing AndAlso typLineSOHUOM.BatchDetailLines IsNot Nothing AndAlso typLineSOHUOM.BatchDetailLines.Count > 0 Then
                clsCommonFunctions.AddLine(typStockMovement.StockMovementLines, typLineSOHUOM)
            End If
            If decRequiredQty > 0 AndAlso decTotalStockAvailable > 0 Then
                'Recursive call AssignStockToReplenishment if can't find enough stock in bins
                AssignStockToReplenishment(typStockMovement, lPrincipalID, lProductID, lBinLocationID, lFromWarehouseID, decSOHQty, decRequiredQty, decRequiredQtyConv, lReplenishmentUOMID, typConnection, typLine, typLineSOHUOM)
            ElseIf decRequiredQty > 0 Then
                ' The line is shrunk to what was actually found by removing the unmet need and the
                ' amount moved on the stock-on-hand line. Example: starting at 36, the line
                ' becomes 36 - 6 - 6 = 24 stock-on-hand units, so TransferQty becomes 2 cartons,
                ' matching its detail.
                typLine.SOHQuantity = typLine.SOHQuantity - decRequiredQty
                typLine.SOHQuantity = typLine.SOHQuantity - decTotalSOHUOMStock
                typLine.TransferQty = clsUnitOfMeasure.GetFromStockOnHandUOMQty(typLine.UOMID, typLine.SOHQuantity, typConnection)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends one batch detail that moves stock from a source batch-bin record to the pick bin.
    ''' The detail copies the product, batch, grade and any non-null dates, records the quantity in
    ''' the line's UOM and in stock-on-hand units, and requires the line's detail list to exist.
    ''' </summary>
    Public Shared Sub AddBatchDetailLineToStockMovementLine(ByVal typLine As cls_StockMovementLine,
                                                            ByVal typBatchBin As cls_WMS_ProdWHBatchBin,
                                                            ByVal decQtyToMove As Decimal,
                                                            ByVal lToBinlocationID As Long,
                                                            ByVal lPackageID As Long,
                                                            ByVal typConnection As IConnectionVars)
        Dim typDetail As New cls_StockMovementBatchDetail
        typDetail.ProductID = typBatchBin.ProductID
        typDetail.SerialBatch = typBatchBin.Serial_Batch
        typDetail.GradeID = typBatchBin.GradeID
        ' Setting the new grade equal to the current grade keeps the stock's grade unchanged by
        ' the move.
        typDetail.NewGradeID = typBatchBin.GradeID
        If Not IsDBNull(typBatchBin.MfgDate) Then typDetail.MfgDate = typBatchBin.MfgDate
        If Not IsDBNull(typBatchBin.UseByDate) Then typDetail.UseByDate = typBatchBin.UseByDate
        typDetail.TransferQty = decQtyToMove
        Dim decConversionSOH As Decimal = clsUnitOfMeasure.GetStockOnHandUOMQty(typLine.UOMID, decQtyToMove, typConnection)
        typDetail.SOHQuantity = decConversionSOH
        typDetail.FromProdWHBatchBinID = typBatchBin.ID
        ' ToBinLocationID is the pick bin being replenished, while _FromBinLocationID below is the
        ' source bin taken from the batch-bin record.
        typDetail.ToBinLocationID = lToBinlocationID
        typDetail.PackageID = lPackageID
        typDetail._UOMID = typLine.UOMID
        typDetail._FromBinLocationID = typBatchBin.BinLocationID
        If Not IsDBNull(typBatchBin.LastReceiptDate) Then typDetail._LastReceiptDate = typBatchBin.LastReceiptDate
        typLine.BatchDetailLines.Add(typDetail)
    End Sub

End Class
