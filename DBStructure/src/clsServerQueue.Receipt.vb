' Moves a staged receipt for one stock order from the ServerStockOrderReceipt tables into the live
' StockOrder tables inside one database transaction. ProcessReceipt reads the staged header,
' batches, charges, packages and answers keyed by the queue item's ReferenceID. It then either
' creates a new stock order or rolls back and rewrites the existing one, and saves bin lines,
' charges, packages and answers. For a non-new action it also posts stock transactions, updates
' stock levels and status, and may send emails; depending on settings it then creates a putaway,
' queues label printing or creates cross-dock orders. Staging rows are deleted only after the
' commit succeeds, and a queue item whose order changed is added to the caller's reprice list with
' its ReferenceID set to the live order ID.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA_DX_TextEditLookups
Imports Newtonsoft.Json
Imports System.Web.HttpUtility
Imports LANTAVIA_DX_Controls
Imports DevExpress.Pdf.CryptoApi.Der
Imports DevExpress.XtraScheduler.iCalendar

Partial Public Class clsServerQueue

#Region "Process Receipt"

    ''' <summary>
    ''' Returns True when the receipt was written and committed, and also when a non-new receipt is
    ''' found already receipted. Returns False after logging on any failure, having rolled back the
    ''' transaction if one was started. lstRePriceList is filled for the caller,
    ''' typRePriceConsignment is used only for cross-dock order creation, and bFromServer is passed
    ''' unchanged to the email calls.
    ''' </summary>
    Private Shared Function ProcessReceipt(ByVal typServerQueue As cls_ServerQueue, ByVal typConnection As IConnectionVars, ByVal lstRePriceList As List(Of cls_ServerQueue), ByVal typRePriceConsignment As IRepriceConsignment, Optional ByVal bFromServer As Boolean = False) As Boolean
        Try

            Dim strSQL As New System.Text.StringBuilder

            ' bIsNew comes from the queue action. The separate bNewReceipt flag further down comes
            ' from the staged header's IsNew column. bIsNew chooses between setting status 4 and
            ' posting stock, while bNewReceipt chooses between inserting a new order and rewriting
            ' the existing one.
            Dim bIsNew As Boolean
            Dim dtmReceiptDate As Date
            If typServerQueue.ActionEnum = eServerQueueAction.ReceiptNew Then
                bIsNew = True
            Else
                bIsNew = False
            End If
            ' The staging tables are keyed by this ID for the whole call. lStockOrderID starts
            ' equal to it and is replaced by the new identity when a new order is inserted, so
            ' cleanup at the end deletes under both IDs.
            Dim lPDAuseStockOrderID As Long = typServerQueue.ReferenceID
            Dim lStockOrderID As Long = lPDAuseStockOrderID
            Dim bIsConsignment As Boolean
            Dim dsReceipts As DataSet                       ' Header Info
            Dim dsBatchDetails As DataSet                   ' BatchDetails
            ' LEFT JOINs return the staged header even when no StockOrder row matches yet. ISNULL
            ' turns missing ImportedFlag and EnteredByID into 0, so the email checks further down
            ' compare numbers rather than DBNull.
            strSQL.Append("SELECT ServerStockOrderReceipt.*, StockOrder.ReceiptDate, StockOrder.IsStockReturn, ISNULL(StockOrder.ImportedFlag,0) AS ImportedFlag")
            strSQL.AppendLine(", ISNULL(StockOrder.EnteredByID, 0) AS EnteredByID, WMS_Principal.CustomerID, StockOrder.OrderNo + '-' + StockOrder.BackOrderNo AS OrderNo ")
            strSQL.AppendLine(" FROM ServerStockOrderReceipt ")
            strSQL.AppendLine("LEFT JOIN StockOrder ON StockOrder.ID = ServerStockOrderReceipt.StockOrderID")
            strSQL.AppendLine("LEFT JOIN WMS_Principal ON WMS_Principal.ID = ServerStockOrderReceipt.PrincipalID ")
            strSQL.AppendLine("WHERE ServerStockOrderReceipt.StockOrderID = " & lPDAuseStockOrderID)
            dsReceipts = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
            strSQL.Clear()
            ' DatasetIsEmpty has three results: Error logs the exception and fails, True means no
            ' rows, False means rows were found. A missing header or missing batches fail the
            ' receipt, while missing charges or packages are treated as normal.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsReceipts)
                Case TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException) : Return False
                Case TrueFalseErrorType.True : typConnection.chlHandler.LogError("ProcessReceipt", "Unable to find header receipt information for Stock Order ID " & lPDAuseStockOrderID) : Return False
                Case TrueFalseErrorType.False                                 ' Found receipt data
            End Select

            ' Only the first staged header row is used.
            Dim drReceipt As DataRow = dsReceipts.Tables(0).Rows(0)
            ' When ReceiptDate is null, dtmReceiptDate keeps the default Date value, whose Year is
            ' 1. The ReceiptDate update further down tests for that.
            If Not IsDBNull(drReceipt.Item("ReceiptDate")) Then dtmReceiptDate = CDate(drReceipt.Item("ReceiptDate"))
            ' A stock return is handled as a consignment. That flag suppresses
            ' ReApplyStockOrderOnOrder and can suppress the order email.
            If Val(drReceipt.Item("IsStockReturn").ToString) = CInt(YesNoType.Yes) Then bIsConsignment = True
            dsBatchDetails = typConnection.dbcConnector.GetDataSet("SELECT * FROM ServerStockOrderReceiptBatches WHERE StockOrderID = " & lPDAuseStockOrderID)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsBatchDetails)
                Case TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException) : Return False
                Case TrueFalseErrorType.True : typConnection.chlHandler.LogError("ProcessReceipt", "Unable to find batch receipt information for Stock Order ID " & lPDAuseStockOrderID) : Return False
                Case TrueFalseErrorType.False                                     ' Found receipt data
            End Select

            Dim dsCharges As DataSet                        ' Charge Lines
            dsCharges = typConnection.dbcConnector.GetDataSet("SELECT * FROM ServerStockOrderReceiptCharges WHERE StockOrderID = " & lPDAuseStockOrderID)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsCharges)
                Case TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException) : Return False
                Case TrueFalseErrorType.True                                          ' No charges
                Case TrueFalseErrorType.False                             ' Found  data
            End Select

            Dim dsPackageInfo As DataSet                     ' Packages
            ' Each package row gets an extra PackageID column preset to -1. ProcessPackages and
            ' GetStockReceiptTransactionsFromPackages receive the rows with that column.
            dsPackageInfo = typConnection.dbcConnector.GetDataSet("SELECT *, -1 AS PackageID FROM ServerStockOrderReceiptPackages WHERE StockOrderID = " & lPDAuseStockOrderID)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsPackageInfo)
                Case TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException) : Return False
                Case TrueFalseErrorType.True                                          ' No Packages
                Case TrueFalseErrorType.False                             ' Found  data
            End Select

            Dim bResult As Boolean
            Dim bPerformedUpdate As Boolean
            ' IsNew is stored as a YesNoType value, so Yes means the order did not exist when the
            ' receipt was staged.
            Dim bNewReceipt As Boolean = CBool(drReceipt.Item("IsNew") = YesNoType.Yes) ' Check if receipt was originally new or if receipting  existing via release

            If Not bIsNew Then          ' If its not new, check if its allready been updated...
                Dim dsStatus As DataSet
                ' Status parameter 2 is the one written after stock is posted further down.
                ' Finding it here means this queue item was already processed, so the method
                ' returns True before the transaction starts and leaves the staging rows in place.
                dsStatus = typConnection.dbcConnector.GetDataSet("SELECT StatusID FROM StockOrder WHERE ID = " & lStockOrderID)
                If typConnection.dbcConnector.DatasetIsEmpty(dsStatus) = TrueFalseErrorType.False Then
                    If dsStatus.Tables(0).Rows(0).Item("StatusID") = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 2) Then
                        Return True
                    End If
                End If
            End If

            ' The defaults are held in a shared field, loaded on first use and reused by later
            ' calls.
            If _typStockOrderDefaults Is Nothing Then _typStockOrderDefaults = New clsDefaultValueVar(typConnection, "STOCK_ORDER")

            ' All writes from here until CommitTransaction go through ExecTransaction on this
            ' transaction, so a later failure can roll back the new order, bin lines and stock
            ' postings together.
            bResult = typConnection.dbcConnector.BeginTransaction()
            If bResult = False Then Return False

            If bNewReceipt Then
                ' The new order's ID is read from Identity straight after this EXEC, before any
                ' other insert can change it. The StockOrderCreated event is raised only when the
                ' insert succeeded.
                strSQL.Append("EXEC dbo.InsertStockOrder " & drReceipt.Item("PrincipalID") & ", " & drReceipt.Item("WarehouseID") & ", ")
                strSQL.AppendLine(typConnection.dbcConnector.Str2SQL(drReceipt.Item("Reference").ToString))
                strSQL.AppendLine(", " & typServerQueue.UserID)
                strSQL.AppendLine(", " & typConnection.dbcConnector.Str2SQL(drReceipt.Item("CustomerReference").ToString))
                strSQL.AppendLine(", " & typConnection.dbcConnector.Str2SQL(drReceipt.Item("Instructions").ToString))
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()
                If bResult Then
                    lStockOrderID = typConnection.dbcConnector.Identity
                    clsEvent.CreateStockOrderEvent(eEventType.StockOrderCreated, lStockOrderID, Guid.NewGuid, typConnection, True, 0, 0)
                End If
            Else
                ' These statements are only queued here, not run. They execute at the later
                ' ExecTransaction call together with the SaveStockorderBinLine calls, so the old
                ' batch detail is rolled back and deleted before the lines are saved again in the
                ' same batch.
                strSQL.AppendLine("EXEC dbo.RollbackStockOrder " & lStockOrderID)
                strSQL.AppendLine(" DELETE FROM StockOrderBatchDetail WHERE StockOrderID = " & lStockOrderID)
                strSQL.Append("UPDATE StockOrder SET DeliveryDocketNo = " & typConnection.dbcConnector.Str2SQL(drReceipt.Item("DeliveryDocketNo").ToString))
                strSQL.AppendLine(", CustomerReference = " & typConnection.dbcConnector.Str2SQL(drReceipt.Item("CustomerReference").ToString))
                strSQL.AppendLine(", Reference = " & typConnection.dbcConnector.Str2SQL(drReceipt.Item("Reference").ToString))
                strSQL.AppendLine(", Instructions = " & typConnection.dbcConnector.Str2SQL(drReceipt.Item("Instructions").ToString))
                strSQL.AppendLine(" WHERE ID = " & lStockOrderID)
            End If

            ' SQL was created in a previous version by trigger on pda table.  Correct table name now is ServerStockOrderReceiptBatches
            ' This line updates PDA Table ServerStockOrderReceiptBatches using field PDAuseStockOrderID, in case data in entered on the WMS side before transfer to WH
            If bNewReceipt Then
                ' Staged batches and answers are moved to the new order ID.
                ' GetServerStockOrderAnswers is later called with lStockOrderID, and cleanup
                ' deletes these tables under either ID. The in-memory dsBatchDetails rows keep the
                ' StockOrderID they were loaded with.
                strSQL.AppendLine(" UPDATE ServerStockOrderReceiptBatches SET StockOrderID = " & lStockOrderID & " WHERE StockOrderID = " & lPDAuseStockOrderID)
                strSQL.AppendLine(" UPDATE ServerStockOrderAnswer SET StockOrderID = " & lStockOrderID & " WHERE StockOrderID = " & lPDAuseStockOrderID)
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()
            End If

            Dim drBatchDetail As DataRow
            If bResult Then
                For Each drBatchDetail In dsBatchDetails.Tables(0).Rows
                    ' A staged row is saved when either quantity is non-zero. For example, ordered
                    ' 5 and received 0 is still saved so the order line is kept, while ordered 0
                    ' and received 0 is skipped.
                    If Val(drBatchDetail.Item("QtyReceived")) <> 0 Or Val(drBatchDetail.Item("QtyOrdered").ToString) <> 0 Then    ' OR line on order, even if QtyReceived = 0
                        ' Arguments are positional, so their order here must match
                        ' SaveStockorderBinLine's parameter list. The new-flag argument further on
                        ' comes from bIsNew, not bNewReceipt.
                        strSQL.Append(" EXEC dbo.SaveStockorderBinLine " & lStockOrderID & ", " & drBatchDetail.Item("StockOrderLineID"))
                        strSQL.Append(", " & drBatchDetail.Item("ProductID") & ", " & typConnection.dbcConnector.Str2SQL(drBatchDetail.Item("SerialBatch").ToString) & ", " & drBatchDetail.Item("QtyReceived") & ", " & drBatchDetail.Item("UOMID") & ", " & drBatchDetail.Item("GradeID"))
                        ' Missing use-by and manufacture dates are sent as SQL NULL rather than a
                        ' date literal.
                        If Not IsDBNull(drBatchDetail.Item("UseByDate")) Then
                            strSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(drBatchDetail.Item("UseBydate"))))
                        Else
                            strSQL.Append(", NULL")
                        End If
                        If Not IsDBNull(drBatchDetail.Item("MfgDate")) Then
                            strSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(drBatchDetail.Item("MfgDate"))))
                        Else
                            strSQL.Append(", NULL")
                        End If
                        strSQL.Append(", " & drBatchDetail.Item("BinLocationID"))
                        strSQL.Append(", " & drBatchDetail.Item("ScannedFlag"))
                        strSQL.Append(", " & clsCommonFunctions.BooleanToYesNo(bIsNew, typConnection))
                        strSQL.AppendLine(", " & drBatchDetail.Item("QtyOrdered")) ' put at end to invalid subsequent entreis
                        strSQL.Append(", " & drBatchDetail.Item("PDAStockOrderBatchDetailID"))
                        ' A missing StockNotesID column or a null value both send 0. A present
                        ' value is sent as a quoted string through Str2SQL.
                        If drBatchDetail.Table.Columns.Contains("StockNotesID") Then
                            If Not IsDBNull(drBatchDetail.Item("StockNotesID")) Then
                                strSQL.Append(", " & typConnection.dbcConnector.Str2SQL(CStr(drBatchDetail.Item("StockNotesID"))))
                            Else
                                strSQL.Append(", 0")
                            End If
                        Else
                            strSQL.Append(", 0")
                        End If
                        ' StockNotes is appended only when the column exists and holds a value.
                        ' Otherwise the argument is left out entirely, so the call has one
                        ' argument fewer.
                        If drBatchDetail.Table.Columns.Contains("StockNotes") AndAlso Not IsDBNull(drBatchDetail.Item("StockNotes")) Then
                            strSQL.Append(", " & typConnection.dbcConnector.Str2SQL(CStr(drBatchDetail.Item("StockNotes"))))
                        End If
                    End If
                Next
            End If

            If bResult Then
                ' Every queued EXEC, plus the rollback and update statements for an existing
                ' order, runs as one batch in the transaction.
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()
            End If

            Dim dsBatchdetails2 As DataSet
            If bResult Then
                ' Otherwise get info on this order


                ' This code is added because in the box scan case. If the order has partail that original order created. Now for same PDA flow new record goes to table ServerStockOrderReceiptBatches
                'if user scans another box against same product code, same lot number. Before this code same line id was not updating the stockorderbtachdetailid.
                ' Lets think there is another line has been in transation to ServerStockOrderReceiptBatches. That line is with the same stockorderlineid.This code is fetching the stockorderbatchdetailid of the last one (the latest one) and updating the stockorderbatchdetailid against the stockorderlineid which is same. 
                strSQL.Clear()
                ' Reads back the batch detail rows just saved for the live order, taking ProductID
                ' and UOMID from StockOrderLine so they can be compared with the staged rows.
                strSQL.Append("SELECT StockOrderLine.ProductID, StockOrderLine.ProductUOMID as UOMID,  StockOrderBatchDetail.* ")
                strSQL.AppendLine(" FROM            StockOrderBatchDetail ")

                strSQL.AppendLine(" INNER JOIN StockOrderLine ON StockOrderBatchDetail.StockOrderLineID = StockOrderLine.ID ")

                strSQL.AppendLine(" WHERE StockOrderBatchDetail.StockOrderID = " & lStockOrderID.ToString)
                dsBatchdetails2 = typConnection.dbcConnector.GetDataSet(strSQL.ToString)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsBatchdetails2)
                    Case TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException) : Return False
                    Case TrueFalseErrorType.True
                        ' Don't remove, needed for orders without batch details
                    Case TrueFalseErrorType.False
                        ' For each stored row, the first staged row matching on order, line,
                        ' product, UOM, grade and bin is found. A staged line ID of 0 matches any
                        ' line. The inner loop restarts for every stored row, so when several
                        ' stored rows match the same staged row, the last one read sets its
                        ' StockNotesID.
                        For Each drStockOrderBatchDetail As DataRow In dsBatchdetails2.Tables(0).Rows
                            For Each drQty As DataRow In dsBatchDetails.Tables(0).Rows
                                If drQty.Item("StockOrderID") = drStockOrderBatchDetail.Item("StockOrderID") AndAlso (drQty.Item("StockOrderLineID") = drStockOrderBatchDetail.Item("StockOrderLineID") Or drQty.Item("StockOrderLineID") = 0) AndAlso drQty.Item("ProductID") = drStockOrderBatchDetail.Item("ProductID") AndAlso drQty.Item("UOMID") = drStockOrderBatchDetail.Item("UOMID") AndAlso drQty.Item("GradeID") = drStockOrderBatchDetail.Item("GradeID") AndAlso drQty.Item("BinLocationID") = drStockOrderBatchDetail.Item("BinLocationID") Then
                                    Dim blsSerialBatch As Boolean = False
                                    Dim blsUseByDate As Boolean = False
                                    Dim blsMFGDate As Boolean = False
                                    ' if both  is isnothing then data is there
                                    If IsDBNull(drQty.Item("SerialBatch")) AndAlso IsDBNull(drStockOrderBatchDetail.Item("SerialBatch")) Then
                                        blsSerialBatch = True
                                        ' if any one of the is nothing then either entry is wrong or data mismatch
                                    ElseIf Not IsDBNull(drQty.Item("SerialBatch")) AndAlso Not IsDBNull(drStockOrderBatchDetail.Item("SerialBatch")) AndAlso drQty.Item("SerialBatch") = drStockOrderBatchDetail.Item("SerialBatch") Then
                                        ' Two nulls count as a match, as do two equal values. One
                                        ' null and one value do not match, so that row is not
                                        ' updated.
                                        blsSerialBatch = True
                                    End If
                                    If IsDBNull(drQty.Item("UseByDate")) AndAlso IsDBNull(drStockOrderBatchDetail.Item("UseByDate")) Then
                                        blsUseByDate = True
                                        ' if any one of the is nothing then either entry is wrong or data mismatch
                                    ElseIf Not IsDBNull(drQty.Item("UseByDate")) AndAlso Not IsDBNull(drStockOrderBatchDetail.Item("UseByDate")) AndAlso drQty.Item("UseByDate") = drStockOrderBatchDetail.Item("UseByDate") Then
                                        blsUseByDate = True
                                    End If
                                    If IsDBNull(drQty.Item("MfgDate")) AndAlso IsDBNull(drStockOrderBatchDetail.Item("MfgDate")) Then
                                        blsMFGDate = True
                                    ElseIf Not IsDBNull(drQty.Item("MfgDate")) AndAlso Not IsDBNull(drStockOrderBatchDetail.Item("MfgDate")) AndAlso drQty.Item("MfgDate") = drStockOrderBatchDetail.Item("MfgDate") Then
                                        blsMFGDate = True
                                    End If

                                    ' SerialBatch, UseByDate and MfgDate must all match before the
                                    ' value is copied. Exit For then moves on to the next stored
                                    ' row.
                                    If blsSerialBatch Then
                                        If blsUseByDate Then
                                            If blsMFGDate Then
                                                ' This writes only to the in-memory staged row.
                                                ' dsBatchDetails, now carrying these IDs, is later
                                                ' passed to GetStockReceiptTransactions. If the
                                                ' staged table has no StockNotesID column, this
                                                ' assignment throws and the Catch block rolls back.
                                                drQty.Item("StockNotesID") = drStockOrderBatchDetail.Item("StockNotesID")
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next
                End Select
            End If

            If bResult And typConnection.dbcConnector.DatasetIsEmpty(dsCharges) = TrueFalseErrorType.False Then

                ' Charges mark the order for repricing whether or not their insert succeeds. Each
                ' charge row becomes a separate INSERT, and all of them run in one batch.
                bPerformedUpdate = True
                ' Add in charges for consignment
                For Each drCharge As DataRow In dsCharges.Tables(0).Rows
                    ' Add Detail Line
                    strSQL.AppendLine("INSERT INTO StockOrderExtraCharges(StockOrderID, ChargeID, ChargeQuantity, ChargeUOMID)")
                    strSQL.Append("VALUES(" & lStockOrderID & ", " & drCharge.Item("ChargeID"))
                    strSQL.Append(", " & drCharge.Item("ChargeQuantity"))
                    strSQL.AppendLine(", " & drCharge.Item("ChargeUOMID") & ")")
                Next
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()
            End If

            If bResult And typConnection.dbcConnector.DatasetIsEmpty(dsPackageInfo) = TrueFalseErrorType.False Then
                ' Packages are handed to ProcessPackages with the principal, warehouse, user and
                ' printer area. Its result replaces bResult.
                bResult = ProcessPackages(dsPackageInfo, lStockOrderID, drReceipt!PrincipalID, drReceipt.Item("WarehouseID"), typServerQueue.UserID, typConnection, typServerQueue.PrinterAreaID)
            End If

            strSQL.Clear()
            ' Answers are fetched under the live order ID, which is why staged answers were moved
            ' to the new ID earlier. This fetch runs even after a failure, but only an Error
            ' result changes bResult here.
            strSQL.Append("EXEC [dbo].[GetServerStockOrderAnswers] " & lStockOrderID)
            Dim dsAnswerInfo As DataSet = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
            strSQL.Clear()

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsAnswerInfo)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                    bResult = False
            End Select

            Dim bQARequired As Boolean = False
            ' Each answer row becomes one INSERT, and all of them run together. AnswerTime,
            ' EnteredDate and LastUpdated go through CDate, so a null in any of them throws and is
            ' caught below.
            If bResult And typConnection.dbcConnector.DatasetIsEmpty(dsAnswerInfo) = TrueFalseErrorType.False Then

                For Each drAnswerInfo As DataRow In dsAnswerInfo.Tables(0).Rows

                    ' Add Detail Line
                    strSQL.AppendLine("INSERT INTO StockOrderAnswer(StockOrderID, StockOrderLineID, StockOrderBatchDetailID, QuestionID, DisplayOrder, AnswerTime, AnswerType, ")
                    strSQL.AppendLine(" TextAnswer, NumericAnswer, EnteredByID, EnteredByDate, LastUpdated, LastUserID, IncorrectAnswer, PackageID) ")
                    strSQL.AppendLine("VALUES(" & lStockOrderID)
                    strSQL.AppendLine(", " & drAnswerInfo.Item("StockOrderLineID"))
                    strSQL.AppendLine(", " & drAnswerInfo.Item("StockOrderBatchDetailID"))
                    strSQL.AppendLine(", " & drAnswerInfo.Item("QuestionID"))
                    strSQL.AppendLine(", " & drAnswerInfo.Item("DisplayOrder"))
                    strSQL.AppendLine(", " & typConnection.dbcConnector.Date2SQL(CDate(drAnswerInfo.Item("AnswerTime"))))
                    strSQL.AppendLine(", " & drAnswerInfo.Item("AnswerType"))
                    strSQL.AppendLine(", " & typConnection.dbcConnector.Str2SQL(CStr(drAnswerInfo.Item("TextAnswer"))))
                    strSQL.AppendLine(", " & drAnswerInfo.Item("NumericAnswer"))
                    strSQL.AppendLine(", " & drAnswerInfo.Item("EnteredByID"))
                    strSQL.AppendLine(", " & typConnection.dbcConnector.Date2SQL(CDate(drAnswerInfo.Item("EnteredDate"))))
                    strSQL.AppendLine(", " & typConnection.dbcConnector.Date2SQL(CDate(drAnswerInfo.Item("LastUpdated"))))
                    strSQL.AppendLine(", " & drAnswerInfo.Item("LastUserID"))
                    strSQL.AppendLine(", " & IIf(CBool(drAnswerInfo.Item("IncorrectAnswer")), 1, 0))
                    strSQL.AppendLine(", " & drAnswerInfo.Item("PackageID"))
                    strSQL.AppendLine(") ")

                    ' A single incorrect answer is enough to send the QA email later in the
                    ' non-new path.
                    If drAnswerInfo.Item("IncorrectAnswer") = True Then bQARequired = True
                Next
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()
            End If

            ' InsertStockOrder is not passed DeliveryDocketNo, so this update applies the docket
            ' to new orders as well. An empty value leaves the stored docket unchanged.
            If bResult And Not drReceipt.Item("DeliveryDocketNo").ToString = "" Then
                strSQL.Append(" UPDATE StockOrder SET DeliveryDocketNo = " & typConnection.dbcConnector.Str2SQL(CStr(drReceipt.Item("DeliveryDocketNo"))))
                strSQL.AppendLine(" WHERE ID = " & lStockOrderID)
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()
            End If

            ' Added consignment if existing in this queue item need to reprice on order!!
            If bResult And bNewReceipt Then bPerformedUpdate = True


            ' For a non-new receipt, any line partly received triggers repricing. For example,
            ' ordered 10 and received 6 counts, while received 0 or received 10 does not.
            If bResult Then
                If Not bIsNew Then
                    strSQL.Append(String.Format(" SELECT ID, StockOrderID, QtyReceived, QtyOrdered FROM StockOrderLine WHERE StockOrderID = {0} And QtyReceived <> QtyOrdered And QtyReceived > 0 ", lStockOrderID))
                    Dim dsStockOrderLines As DataSet = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
                    strSQL.Clear()
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dsStockOrderLines)
                        Case TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException) : bResult = False
                        Case TrueFalseErrorType.True
                        Case TrueFalseErrorType.False
                            If dsStockOrderLines.Tables(0).Rows.Count > 0 Then bPerformedUpdate = True
                    End Select
                End If
                strSQL.Clear()
            End If


            ' Only a new-action receipt gets status 4 and is unassigned here. It posts no stock
            ' transactions, and ReApplyStockOrderOnOrder is skipped for consignments.
            If bResult And bIsNew Then
                strSQL.Append("UPDATE StockOrder SET StatusID = " & clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 4))
                strSQL.AppendLine(", LastUpdated = GetDate(), AssignedToID = 0 ")
                strSQL.AppendLine("WHERE ID = " & CStr(lStockOrderID))
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()

                If bResult = True And Not bIsConsignment Then
                    bResult = typConnection.dbcConnector.ExecTransaction("EXEC dbo.[ReApplyStockOrderOnOrder] " & lStockOrderID)
                End If
            End If

            Dim typStockTransactions As List(Of cls_WMS_StockTransaction)
            ' Only a non-new receipt posts stock. Returning Nothing fails the receipt. Zero
            ' transactions skips the status, audit and event steps but still reaches the email
            ' block.
            If bResult And Not bIsNew Then
                If typConnection.dbcConnector.DatasetIsEmpty(dsPackageInfo) = TrueFalseErrorType.False Then
                    ' Package rows, when any exist, take priority over batch rows as the source of
                    ' stock transactions.
                    typStockTransactions = GetStockReceiptTransactionsFromPackages(drReceipt, dsPackageInfo, lStockOrderID, dtmReceiptDate, typServerQueue, typConnection, bIsConsignment)

                Else
                    typStockTransactions = GetStockReceiptTransactions(drReceipt, dsBatchDetails, lStockOrderID, dtmReceiptDate, typServerQueue, typConnection, bIsConsignment, dsPackageInfo)
                End If
                If typStockTransactions Is Nothing Then bResult = False
                If bResult AndAlso typStockTransactions.Count > 0 Then

                    ' Stock levels are updated only after the transactions are inserted. Status 2,
                    ' the value checked near the start, is set only after both succeed.
                    bResult = clsStockTransaction.InsertStockTransactions(typStockTransactions, typConnection)
                    If bResult Then bResult = clsProductWarehouseBatchBin.UpdateStockLevels(typStockTransactions, typConnection, False, False, False)

                    If bResult Then
                        strSQL.Append("UPDATE StockOrder SET StatusID = " & clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 2))
                        strSQL.AppendLine(", LastUpdated = GetDate(), ReceiptedByID = " & typServerQueue.UserID & ", AllItemsScanned = 0 ")
                        ' The ReceiptDate is kept only when STOCK_REQUIRES_RELEASE is Yes and a
                        ' date was loaded. For example, with the preference No, or with no date
                        ' (Year 1), it becomes GetDate().
                        If Not (clsClientPreferences.GetClientPrefYesNo("STOCK_REQUIRES_RELEASE", typConnection, YesNoType.No) = YesNoType.Yes) Or dtmReceiptDate.Year = 1 Then
                            strSQL.AppendLine(", ReceiptDate = GetDate() ")
                        Else
                            ' ReceiptDate stays the same as when the booking was imported
                        End If
                        strSQL.AppendLine("WHERE ID = " & lStockOrderID)

                        'Check for the Pending lines that need to be scanned and scan type is on BatchDetail level (To manage the case when this is ST_Date == "BatchDetail").
                        strSQL.AppendLine(" IF Not EXISTS(SELECT TOP 1 StockOrderBatchDetail.ID  ")
                        strSQL.AppendLine("FROM StockOrderBatchDetail ")
                        strSQL.AppendLine("INNER JOIN StockOrderLine ON StockOrderLine.ID = StockOrderBatchDetail.StockOrderLineID ")
                        strSQL.AppendLine("INNER JOIN Product ON Product.ID = StockorderLine.ProductID ")
                        strSQL.AppendLine("INNER JOIN Param AS P_ScanType ON P_ScanType.ID = Product.InwardScanTypeID ")
                        strSQL.AppendLine("WHERE StockOrderBatchDetail.StockOrderID = " & lStockOrderID)
                        strSQL.AppendLine("And StockOrderBatchDetail.ScannedFlag = 0 ")
                        strSQL.AppendLine("And Not (Product.InwardScanTypeID = 0 Or P_ScanType.NumField1 = 1 ) )") 'When the scan type for that product is "Not scan items" or "ScanType_BatchDetail"
                        strSQL.AppendLine(" BEGIN ")
                        strSQL.AppendLine("      UPDATE StockOrder SET AllItemsScanned = 1 WHERE ID = " & lStockOrderID)
                        strSQL.AppendLine(" END ")


                        bResult = typConnection.dbcConnector.ExecTransaction(strSQL.ToString())
                        strSQL.Clear()
                    End If
                    If bResult Then
                        ' The handler's UserID is set first, so the audit entry is recorded
                        ' against the queue item's user.
                        typConnection.chlHandler.UserID = CInt(typServerQueue.UserID)
                        clsAuditLog.AuditLog(ENumAuditLog_SourceName.Stock_Order, EnumAuditLog_Action.Receipt_Stock, CStr(lStockOrderID), "Order No: " & drReceipt.Item("OrderNo").ToString, typConnection, True)
                        clsEvent.CreateStockOrderEvent(eEventType.StockOrderReceipted, lStockOrderID, Guid.NewGuid, typConnection, True, 0, 0)
                    End If

                End If                                     ' Stocktransactions > 0

                If bResult Then
                    ' send order email if required
                    Dim bSendEmail As Boolean = _typStockOrderDefaults.GetValue_DefaultValue("STOCKORD_SEND_EMAIL") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)
                    Dim bHideEmail As Boolean = _typStockOrderDefaults.GetValue_HideValue("STOCKORD_SEND_EMAIL")
                    ' For a consignment, a visible email setting turns the email off.
                    If bIsConsignment And Not bHideEmail = True Then
                        bSendEmail = False
                    End If
                    ' When the setting is mandatory and STOCKORD_ONLY_EMAIL_IMPORTED_WEB is Yes,
                    ' the email is kept only for orders entered by the default login or marked
                    ' imported. For example, an order entered by another user with ImportedFlag No
                    ' gets no email.
                    If _typStockOrderDefaults.GetValue_MandatoryValue("STOCKORD_SEND_EMAIL") Then
                        If _typStockOrderDefaults.GetValue_DefaultValue("STOCKORD_ONLY_EMAIL_IMPORTED_WEB") = clsYesNoVar.Yes(typConnection) Then    ' ONLY when imported and imported from the web (see below)
                            Dim lDefaultLoginNameID As Long = clsClientPreferences.GetClientPrefDefaultID("DEFAULT_LOGIN_NAME", typConnection)
                            If (drReceipt.Item("EnteredByID") <> lDefaultLoginNameID) And (drReceipt.Item("ImportedFlag") = YesNoType.No) Then
                                bSendEmail = False
                            End If
                        End If
                    End If
                    ' A failed email send fails the whole receipt, and the transaction is still
                    ' open at this point.
                    If bSendEmail = True Then bResult = clsStockOrderEmail.StockOrderEmail(lStockOrderID, drReceipt.Item("CustomerID"), typConnection, True, True, bFromServer)
                    ' send QA order email if required        
                    If Not bIsNew And bQARequired Then bResult = clsStockOrderQAEmail.StockOrderQAEmail(lStockOrderID, drReceipt.Item("CustomerID"), typConnection, True, True, bFromServer)
                End If
            End If

            ' Putaway creation runs for both new and non-new receipts, inside the transaction, and
            ' its failure rolls everything back.
            If bResult AndAlso (_typStockOrderDefaults.GetValue_DefaultValue("AUTO_CREATE_PUTAWAY") = clsYesNoVar.Yes(typConnection)) Then
                bResult = CreatePutawayForStockOrder(lStockOrderID, typServerQueue.UserID, drReceipt, typConnection)
            End If

            If bResult Then

                If _typStockOrderDefaults Is Nothing Then _typStockOrderDefaults = New clsDefaultValueVar(typConnection, "STOCK_ORDER")
                ' The print request goes through ExecSQL, and its result is not checked, so a
                ' failed print request leaves bResult unchanged.
                Dim defPrintLabelsWhenReceipted As Double = _typStockOrderDefaults.GetValue_DefaultValue("PRINT_LABELS_WHEN_RECEIPTED")
                If defPrintLabelsWhenReceipted = clsYesNoVar.Yes(typConnection) Then
                    Dim typPrintReqeust As New cls_PrintRequest
                    typPrintReqeust.DocumentType = EnumPrintRequestDocumentType.StockOrderReceipts
                    typPrintReqeust.DocumentID = lStockOrderID
                    typPrintReqeust.PrinterAreaID = typServerQueue.PrinterAreaID
                    typPrintReqeust.UserID = typServerQueue.UserID
                    strSQL.AppendLine(clsPrintRequest.GetSQL_Insert_PrintRequest(typPrintReqeust, typConnection))
                    typConnection.dbcConnector.ExecSQL(strSQL.ToString)
                End If

            End If

            If bResult And Not bIsNew Then

                ' Cross-dock customer orders are created only for non-new receipts when the
                ' preference is Yes, the order has a cross-dock bin and its warehouse allows
                ' cross-dock orders.
                Dim defShowCreateCrossDockOrders As Long = clsClientPreferences.GetClientPrefDefaultID("SHOW_CREATE_CROSS_DOCK_ORDERS", typConnection)
                If defShowCreateCrossDockOrders = clsYesNoVar.Yes(typConnection) Then
                    Dim Result As TrueFalseErrorType = clsStockOrder.DoesStockOrderHaveCrossDockBin(lStockOrderID, typConnection)
                    If Result = TrueFalseErrorType.True Then
                        Dim typSO As cls_StockOrder = clsStockOrder.GetStockOrder(lStockOrderID, typConnection, False)
                        If typSO._WarehouseCreateCrossDockOrders Then
                            bResult = clsStockOrder.CreateCrossDockCustomerOrder(typSO, typRePriceConsignment, typConnection)

                        End If
                    End If
                End If

            End If

            ' Every ExecTransaction call above becomes permanent only here. A failed commit falls
            ' through to the rollback below.
            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction

            ' Photos are processed after the commit, and its result is ignored.
            If bResult Then
                ' Dont break transaction as update to server will run again
                clsStockOrderPhotos.ProcessServerStockOrderPhotos(typConnection)
            End If

            If bResult Then
                ' Staging rows are removed only after a successful commit, so a failed attempt
                ' leaves them for the queue item to run again. Batches and answers are deleted
                ' under either ID because they may have been moved to the new order. The ExecSQL
                ' results are not checked.
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerStockOrderReceipt WHERE StockOrderID = " & lPDAuseStockOrderID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerStockOrderReceiptBatches WHERE StockOrderID = " & lPDAuseStockOrderID & " Or StockOrderID = " & lStockOrderID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerStockOrderReceiptCharges WHERE StockOrderID = " & lPDAuseStockOrderID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerStockOrderReceiptPackages WHERE StockOrderID = " & lPDAuseStockOrderID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerStockOrderAnswer WHERE StockOrderID = " & lPDAuseStockOrderID & " Or StockOrderID = " & lStockOrderID)
                ' Staged photos are deleted only once their PDAUID already exists in
                ' StockOrderPhoto, meaning they have been copied.
                typConnection.dbcConnector.ExecSQL("IF EXISTS (SELECT PDAUID FROM StockOrderPhoto WHERE PDAUID IN (SELECT PDAUID FROM ServerStockOrderPhoto WHERE StockOrderID = " & lPDAuseStockOrderID & ")) " &
                                                    "BEGIN " &
                                                    "DELETE FROM ServerStockOrderPhoto WHERE StockOrderID = " & lPDAuseStockOrderID & " " &
                                                    "END ")
            End If

            If bResult = False Then
                ' Undoes every write made since BeginTransaction and logs the connector's last
                ' error.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
            End If

            ' Added consignment if existing in this queue item need to reprice on order!!
            If bResult And bPerformedUpdate Then
                ' The caller's queue object is changed in place, so after this its ReferenceID
                ' holds the live order ID rather than the staging ID.
                typServerQueue.ReferenceID = lStockOrderID
                lstRePriceList.Add(typServerQueue)
            End If

            Return bResult
        Catch ex As Exception
            ' Any exception, including a missing column or a failed CDate, rolls back the open
            ' transaction and is logged as critical.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region

End Class
