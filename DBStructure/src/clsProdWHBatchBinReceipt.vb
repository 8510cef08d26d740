''' <summary>
''' Keeps per-bin receipt rows for a product batch. Each row has a receipt date, a running
''' stock-on-hand quantity and the document references that created it, so stock can be traced back
''' to when it arrived. ProcessTransaction is the entry point: positive quantities go through
''' ProcessReceipt and negative ones through ProcessDespatch, which uses FindDespatchReceiptDates to
''' draw from the oldest rows first. Every write goes through SaveProdWHBatchBinReceipt, which
''' inserts a row or adds to a matching one, then writes the rows that tie it to the stock
''' transaction. Some despatches leave the rows they drew on the transaction's ReceiptDetails, so
''' the receiving leg can re-add stock under the same receipt dates.
''' </summary>
Public Class clsProdWHBatchBinReceipt

#Region "Populate"

    ''' <summary>
    ''' Maps row iRow of the first table into a new entity. On an empty dataset, or when the
    ''' connector reports an error, the untouched entity comes back, so callers such as
    ''' ProcessReceipt test ID &gt; 0 to tell a found row from none. ReceiptDate is the only column
    ''' checked for DBNull; when it is null the entity keeps its default date.
    ''' </summary>
    Public Shared Function Populate_WMS_ProdWHBatchBinReceipt(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal iRow As Integer = 0) As LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt
        Dim typWMS_ProdWHBatchBinReceipt As New LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.True

                Case LANTAVIA.Enums.TrueFalseErrorType.False

                    With dtsDataset.Tables(0).Rows(iRow)
                        typWMS_ProdWHBatchBinReceipt.ID = .Item("ID")
                        typWMS_ProdWHBatchBinReceipt.ReferenceTypeID = .Item("ReferenceTypeID")
                        typWMS_ProdWHBatchBinReceipt.ReferenceID = .Item("ReferenceID")
                        If Not IsDBNull(.Item("ReceiptDate")) Then typWMS_ProdWHBatchBinReceipt.ReceiptDate = .Item("ReceiptDate")
                        typWMS_ProdWHBatchBinReceipt.SOHQty = .Item("SOHQty")
                        typWMS_ProdWHBatchBinReceipt.ProdWHBatchBinID = .Item("ProdWHBatchBinID")
                        typWMS_ProdWHBatchBinReceipt.NegativeReceiptFlag = .Item("NegativeReceiptFlag")
                        typWMS_ProdWHBatchBinReceipt.ReferenceDetailLineID = .Item("ReferenceDetailLineID")
                    End With

                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typWMS_ProdWHBatchBinReceipt
    End Function

    ''' <summary>
    ''' Saves each entry in list order and stops at the first failure, returning that False; entries
    ''' after it are not written. An empty list returns False, because bAns is never assigned.
    ''' </summary>
    Public Shared Function SaveProdWHBatchBinReceipts(ByVal lstBinReceipts As List(Of LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt), ByVal typTransaction As LANTAVIA.Entities.cls_WMS_StockTransaction, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bAns As Boolean

        Try
            For Each objBin As LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt In lstBinReceipts
                bAns = SaveProdWHBatchBinReceipt(objBin, typTransaction, typConnection)
                If Not bAns Then Exit For
            Next

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bAns
    End Function

    ''' <summary>
    ''' Builds the INSERT without the ID column; SaveProdWHBatchBinReceipt reads the new ID back
    ''' through dbcConnector.Identity. Only the date part of ReceiptDate is stored, and the flag is
    ''' written as its integer value.
    ''' </summary>
    Private Shared Function GetSQL_Insert_WMS_ProdWHBatchBinReceipt(ByVal typWMS_ProdWHBatchBinReceipt As LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQLString As String = ""

        Try
            With typWMS_ProdWHBatchBinReceipt
                '----------------------------------------------------------------------------------------------------------------------------
                sSQLString = " INSERT INTO [WMS_ProdWHBatchBinReceipt] "
                sSQLString += " ( "
                sSQLString += "  [ReferenceTypeID] "
                sSQLString += ", [ReferenceID] "
                sSQLString += ", [ReceiptDate] "
                sSQLString += ", [SOHQty] "
                sSQLString += ", [ProdWHBatchBinID] "
                sSQLString += ", [NegativeReceiptFlag] "
                sSQLString += ", [ReferenceDetailLineID] "
                sSQLString += " ) "
                sSQLString += " VALUES "
                sSQLString += " ( "
                sSQLString += "  " & .ReferenceTypeID
                sSQLString += ", " & .ReferenceID
                sSQLString += ", " & typConnection.dbcConnector.Date2SQL(.ReceiptDate.Date)
                sSQLString += ", " & .SOHQty
                sSQLString += ", " & .ProdWHBatchBinID
                sSQLString += ", " & CInt(.NegativeReceiptFlag)
                sSQLString += ", " & .ReferenceDetailLineID
                sSQLString += " ) "
            End With
        Catch ex As System.Exception
            ' On any failure the returned text is a call to LogCriticalError naming this method,
            ' so the caller still gets a statement to run rather than a partial INSERT.
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQLString
    End Function

    ''' <summary>
    ''' Builds an UPDATE in which SOHQty is a delta: the entity's SOHQty is added to the stored
    ''' value, so a caller passes +3 to add three units and -3 to take them. NegativeReceiptFlag and
    ''' ReferenceDetailLineID are not changed by this statement.
    ''' </summary>
    Private Shared Function GetSQL_Update_WMS_ProdWHBatchBinReceipt(ByVal typWMS_ProdWHBatchBinReceipt As LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQLString As String = ""

        Try
            With typWMS_ProdWHBatchBinReceipt
                sSQLString = " UPDATE [WMS_ProdWHBatchBinReceipt] "

                sSQLString += " SET "
                sSQLString += "  [ReferenceTypeID] = " & .ReferenceTypeID
                sSQLString += ", [ReferenceID] = " & .ReferenceID
                ' A negative receipt is re-dated to today whenever it is updated, whatever date
                ' the entity carries.
                If .NegativeReceiptFlag = LANTAVIA.Enums.YesNoType.Yes Then
                    sSQLString += ", [ReceiptDate] = " & typConnection.dbcConnector.Date2SQL(Today)
                Else
                    sSQLString += ", [ReceiptDate] = " & typConnection.dbcConnector.Date2SQL(.ReceiptDate.Date)
                End If
                sSQLString += ", [SOHQty] = [SOHQty] + " & .SOHQty
                sSQLString += ", [ProdWHBatchBinID] = " & .ProdWHBatchBinID

                sSQLString += " WHERE "
                ' Without an ID, the row is found by bin, references, date and flag instead.
                ' SaveProdWHBatchBinReceipt sets ID from its lookup before updating, so it always
                ' takes the ID form.
                If .ID > 0 Then
                    sSQLString += " [ID] = " & .ID
                Else
                    sSQLString += " ProdWHBatchBinID = " & .ProdWHBatchBinID
                    sSQLString += " AND ReferenceTypeID = " & .ReferenceTypeID & " AND ReferenceID = " & .ReferenceID
                    sSQLString += " AND ReceiptDate = " & typConnection.dbcConnector.Date2SQL(.ReceiptDate.Date)
                    sSQLString += " AND NegativeReceiptFlag = " & CInt(.NegativeReceiptFlag)
                End If
            End With
        Catch ex As System.Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQLString
    End Function

    ''' <summary>
    ''' Deletes by ID alone; the entity's other fields play no part.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_ProdWHBatchBinReceipt(ByVal typWMS_ProdWHBatchBinReceipt As LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQLString As String = ""

        Try
            sSQLString = " DELETE [WMS_ProdWHBatchBinReceipt] "

            sSQLString += " WHERE "
            sSQLString += " [ID] = " & typWMS_ProdWHBatchBinReceipt.ID

        Catch ex As System.Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQLString
    End Function


    ''' <summary>
    ''' sCondition is appended after the FROM clause unchanged, so it must begin with WHERE or ORDER
    ''' BY. FindDespatchReceiptDates passes a filter followed by an ORDER BY. An empty condition
    ''' selects every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ProdWHBatchBinReceipt(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQLString As String = ""

        Try
            sSQLString = " SELECT "
            sSQLString += "  [ID] "
            sSQLString += ", [ReferenceTypeID] "
            sSQLString += ", [ReferenceID] "
            sSQLString += ", [ReceiptDate] "
            sSQLString += ", [SOHQty] "
            sSQLString += ", [ProdWHBatchBinID] "
            sSQLString += ", [NegativeReceiptFlag] "
            sSQLString += ", [ReferenceDetailLineID] "
            sSQLString += " FROM [WMS_ProdWHBatchBinReceipt] "
            sSQLString += sCondition
        Catch ex As System.Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQLString
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and defers to the string overload, so an unknown ID yields an
    ''' entity with its default values.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatchBinReceipt(ByVal lWMS_ProdWHBatchBinReceiptID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt
        Dim typWMS_ProdWHBatchBinReceipt As New LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt

        Try
            typWMS_ProdWHBatchBinReceipt = GetWMS_ProdWHBatchBinReceipt(" WHERE [ID] = " & lWMS_ProdWHBatchBinReceiptID, typConnection)
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typWMS_ProdWHBatchBinReceipt
    End Function

    ''' <summary>
    ''' Runs the built SELECT and maps only the first returned row; any further matches are ignored.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatchBinReceipt(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt
        Dim typWMS_ProdWHBatchBinReceipt As New LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt

        Try
            Dim sSQLString = GetSQL_WMS_ProdWHBatchBinReceipt(typConnection, sSearchClause)
            typWMS_ProdWHBatchBinReceipt = Populate_WMS_ProdWHBatchBinReceipt(typConnection.dbcConnector.GetDataSet(sSQLString), typConnection)
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typWMS_ProdWHBatchBinReceipt
    End Function

#End Region

#Region "Process"

    ''' <summary>
    ''' Loads the bin record for the transaction, then routes on the sign of Qty: positive means
    ''' receipt, negative means despatch, and zero writes nothing and reports success.
    ''' bIsReversePick makes ProcessReceipt skip its negative-receipt offset and makes
    ''' ProcessDespatch keep the rows it drew on ReceiptDetails.
    ''' </summary>
    Public Shared Function ProcessTransaction(ByVal typTransaction As LANTAVIA.Entities.cls_WMS_StockTransaction, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bIsReversePick As Boolean = False) As Boolean
        Dim bAns As Boolean
        Dim typProdWHBatchBin As LANTAVIA.Entities.cls_WMS_ProdWHBatchBin

        Try
            typProdWHBatchBin = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(typTransaction, typConnection)

            If typTransaction.Qty = 0 Then Return True

            If typTransaction.Qty > 0 Then
                'Receipt
                bAns = ProcessReceipt(typTransaction, typProdWHBatchBin, typConnection, bIsReversePick)
            Else
                'Despatch
                bAns = ProcessDespatch(typTransaction, typProdWHBatchBin, typConnection, bIsReversePick)
            End If
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bAns
    End Function

    ''' <summary>
    ''' Adds a received quantity to receipt rows on the bin. dSurplus starts at the full quantity
    ''' and is reduced first by offsetting any outstanding negative receipt; the remainder is then
    ''' placed according to the transaction type.
    ''' </summary>
    Private Shared Function ProcessReceipt(ByVal typTransaction As LANTAVIA.Entities.cls_WMS_StockTransaction, ByVal typProdWHBatchBin As LANTAVIA.Entities.cls_WMS_ProdWHBatchBin, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal bIsReversePick As Boolean) As Boolean
        Dim bAns As Boolean

        Try
            Dim typBinReceipt As New LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt
            Dim sSQLString As String
            Dim dtsTemp As System.Data.DataSet

            Dim dSurplus As Decimal = CDec(typTransaction.Qty)
            ' Stock takes, reverse-despatch receipts, location transfers and reverse picks skip
            ' the offset; the first three are placed from ReceiptDetails further down.
            If typTransaction.TransactionType <> StockTransType.StockTake And typTransaction.TransactionType <> StockTransType.Receive_ReverseDespatch And typTransaction.TransactionType <> StockTransType.Adjust_LocationTransfer And Not bIsReversePick Then

                If typProdWHBatchBin.SOHQty - typTransaction.Qty < 0 Then
                    'Check if there are any Negative Receipt Batch Locations with SOH
                    sSQLString = GetSQL_WMS_ProdWHBatchBinReceipt(typConnection, "WHERE ProdWHBatchBinID = " & typProdWHBatchBin.ID & " AND NegativeReceiptFlag = " & CInt(LANTAVIA.Enums.YesNoType.Yes))
                    dtsTemp = typConnection.dbcConnector.GetDataSet(sSQLString)

                    ' Only the first negative-flag row on the bin is read; when there is none,
                    ' Populate leaves ID at its default and the offset is skipped.
                    typBinReceipt = Populate_WMS_ProdWHBatchBinReceipt(dtsTemp, typConnection)

                    If typBinReceipt.ID > 0 And typBinReceipt.SOHQty <> 0 Then
                        ' Worked example: a negative receipt holding -5 and a receipt of 8 take
                        ' this branch. SOHQty becomes 5, which the UPDATE adds to bring the row to
                        ' 0, and dSurplus drops to 3 for a normal row. With a receipt of 3
                        ' instead, the else branch sends +3, leaving the row at -2, and nothing
                        ' remains to place.
                        If dSurplus >= Math.Abs(typBinReceipt.SOHQty) Then
                            typBinReceipt.SOHQty = typBinReceipt.SOHQty * -1
                            dSurplus = dSurplus - typBinReceipt.SOHQty
                        Else
                            typBinReceipt.SOHQty = typTransaction.Qty
                            dSurplus = 0
                        End If

                        ' Today matches what the UPDATE writes for a negative row; Save finds
                        ' negative rows without comparing dates.
                        typBinReceipt.ReceiptDate = Today
                        bAns = SaveProdWHBatchBinReceipt(typBinReceipt, typTransaction, typConnection)

                        If Not bAns Then Return False
                        ' When the offset consumed the whole receipt, no further row is written;
                        ' otherwise the leftover falls through to the type-based placement below.
                        If dSurplus = 0 Then Return bAns
                    End If
                End If
            End If
            ' A fresh entity carries only the leftover, so none of the negative row's ID or
            ' reference fields reach the next row.
            typBinReceipt = New LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt
            typBinReceipt.ProdWHBatchBinID = typProdWHBatchBin.ID
            typBinReceipt.SOHQty = dSurplus

            Select Case typTransaction.TransactionType
                Case StockTransType.Return_ReverseDelivery, StockTransType.Despatch_Void
                    'Check if the despatch transaction has found an original receipt date, delivery may not have found all items, so not all stock may be available
                    Dim iChk = FindOriginalReceiptDatesForReverseDespatch(typTransaction, typProdWHBatchBin, typConnection)
                    If iChk = -1 Then Return False
                    If iChk = 1 Then bAns = True
                    If iChk = 0 Then
                        sSQLString = "SELECT COUNT(*) AS NumRecords"
                        ' One round trip returns both the row count and one ID on the bin; the ID
                        ' is used only when the count is exactly 1.
                        sSQLString += ", (SELECT TOP 1 ID FROM WMS_ProdWHBatchBinReceipt WHERE ProdWHBatchBinID = " & typProdWHBatchBin.ID & ") AS FirstID "
                        sSQLString += "  FROM WMS_ProdWHBatchBinReceipt WHERE ProdWHBatchBinID = " & typProdWHBatchBin.ID
                        dtsTemp = typConnection.dbcConnector.GetDataSet(sSQLString)
                        ' Only an error stops here, because COUNT(*) always yields one row.
                        If typConnection.dbcConnector.DatasetIsEmpty(dtsTemp) = LANTAVIA.Enums.TrueFalseErrorType.Error Then Return False

                        ' With exactly one receipt row on the bin, the whole leftover is added to
                        ' it; zero or several rows go to the oldest-first search instead.
                        If dtsTemp.Tables(0).Rows(0).Item("NumRecords") = 1 Then
                            'There is only a single receipt on the batch location, assign the stock to this receipt
                            With dtsTemp.Tables(0).Rows(0)
                                typBinReceipt = GetWMS_ProdWHBatchBinReceipt(.Item("FirstID"), typConnection)
                            End With

                            typBinReceipt.SOHQty = dSurplus
                            bAns = SaveProdWHBatchBinReceipt(typBinReceipt, typTransaction, typConnection)

                        Else
                            'Use FIFO on finding the receipts
                            sSQLString = "SELECT TOP 1 ID FROM WMS_ProdWHBatchBinReceipt WHERE ProdWHBatchBinID = " & typProdWHBatchBin.ID
                            ' Picks the oldest receipt that still holds stock and is dated on or
                            ' before the document date, and adds the whole leftover to it.
                            sSQLString += " AND ReceiptDate <= " & typConnection.dbcConnector.Date2SQL(typTransaction.DocumentDate.Date)
                            sSQLString += " AND SOHQty <> 0 "
                            sSQLString += " ORDER BY ReceiptDate "

                            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQLString)

                            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                                    Return False

                                Case LANTAVIA.Enums.TrueFalseErrorType.False
                                    With dtsTemp.Tables(0).Rows(0)
                                        typBinReceipt = GetWMS_ProdWHBatchBinReceipt(.Item("ID"), typConnection)
                                    End With
                                    typBinReceipt.SOHQty = dSurplus
                                    bAns = SaveProdWHBatchBinReceipt(typBinReceipt, typTransaction, typConnection)

                                Case LANTAVIA.Enums.TrueFalseErrorType.True
                                    'Use GetStockReceiptDates to find the receipt dates
                                    With typTransaction
                                        ' When no such receipt exists, dbo.GetStockReceiptDates
                                        ' splits the quantity across receipt dates. Each returned
                                        ' date and quantity becomes its own row, typed as a sale
                                        ' despatch. An empty answer writes nothing, and bAns keeps
                                        ' whatever it already held.
                                        sSQLString = "SELECT * FROM dbo.GetStockReceiptDates(" & .Qty & ", " & .ProductID & ", " & .WarehouseID & ", " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                                        sSQLString += ", " & typConnection.dbcConnector.Date2SQL(.UseByDate) & ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                                        sSQLString += ") "
                                    End With

                                    dtsTemp = typConnection.dbcConnector.GetDataSet(sSQLString)
                                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                                        Case LANTAVIA.Enums.TrueFalseErrorType.True
                                            'Do nothing
                                        Case LANTAVIA.Enums.TrueFalseErrorType.False
                                            For Each dr As DataRow In dtsTemp.Tables(0).Rows
                                                typBinReceipt = New LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt
                                                typBinReceipt.ProdWHBatchBinID = typProdWHBatchBin.ID
                                                typBinReceipt.ReceiptDate = dr.Item("ReceiptDate")
                                                typBinReceipt.ReferenceTypeID = clsParamVar.GetID(typConnection, "STOCK_TRANSACTION_TYPE", CInt(StockTransType.Sale_Despatch), LANTAVIA.Enums.ReturnTypes.NumField1, False)
                                                typBinReceipt.SOHQty = dr.Item("Quantity")
                                                bAns = SaveProdWHBatchBinReceipt(typBinReceipt, typTransaction, typConnection)
                                                If Not bAns Then Return False
                                            Next

                                        Case LANTAVIA.Enums.TrueFalseErrorType.Error
                                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                                            Return False
                                    End Select
                            End Select
                        End If
                    End If

                Case StockTransType.StockTake, StockTransType.Receive_ReverseDespatch, StockTransType.Adjust_LocationTransfer, StockTransType.Return_ReverseReceipt And bIsReversePick
                    ' Re-adds the rows that ProcessDespatch left on ReceiptDetails. ID is cleared
                    ' so Save looks up or inserts against this bin, and the sign is flipped.
                    ' Example: a transfer that drew -4 from a row on the source bin gives +4 on
                    ' this bin, with the same receipt date and references, so the stock keeps its
                    ' original age.
                    For Each binReceipt In typTransaction.ReceiptDetails
                        binReceipt.ID = 0
                        binReceipt.ProdWHBatchBinID = typProdWHBatchBin.ID
                        binReceipt.SOHQty = binReceipt.SOHQty * -1
                    Next
                    bAns = SaveProdWHBatchBinReceipts(typTransaction.ReceiptDetails, typTransaction, typConnection)

                Case Else
                    ' Ordinary receipts add a row dated by the document, with the reference type
                    ' looked up from the STOCK_TRANSACTION_TYPE parameter for this transaction
                    ' type. Save merges it into an existing row with the same keys and date.
                    typBinReceipt.ReceiptDate = typTransaction.DocumentDate
                    typBinReceipt.ReferenceID = typTransaction.ReferenceID
                    typBinReceipt.ReferenceDetailLineID = typTransaction.ReferenceDetailLineID
                    typBinReceipt.ReferenceTypeID = clsParamVar.GetID(typConnection, "STOCK_TRANSACTION_TYPE", typTransaction.TransactionType, LANTAVIA.Enums.ReturnTypes.NumField1, False)
                    bAns = SaveProdWHBatchBinReceipt(typBinReceipt, typTransaction, typConnection)
            End Select

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bAns
    End Function

    ''' <summary>
    ''' Looks up the latest earlier stock transaction that mirrors this one: same quantity with the
    ''' opposite sign, product, batch, dates, bin location, detail line and principal. It then
    ''' follows that transaction's link rows to the receipts it drew from and writes each amount
    ''' back with its sign flipped. Example: a despatch that took -2 and -4 from two receipt dates
    ''' gives +2 and +4 on those dates here.
    ''' </summary>
    Private Shared Function FindOriginalReceiptDatesForReverseDespatch(ByVal typTransaction As LANTAVIA.Entities.cls_WMS_StockTransaction, ByVal typProdWHBatchBin As LANTAVIA.Entities.cls_WMS_ProdWHBatchBin, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Enums.TrueFalseErrorType
        'Returns 0 - Original receipts have not been found, 1 - Original receipts have been found, -1 - Error
        Dim iAns As LANTAVIA.Enums.TrueFalseErrorType

        Try
            Dim sSQLString As String = ""
            Dim typTemp As New LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt
            Dim dtsTemp As DataSet

            sSQLString += "SELECT WMS_ProdWHBatchBinReceipt.ReceiptDate "
            sSQLString += ", WMS_ProdWHBatchBinReceipt.ReferenceTypeID "
            sSQLString += ", WMS_ProdWHBatchBinReceipt.ReferenceID "
            sSQLString += ", WMS_ProdWHBatchBinReceipt.ReferenceDetailLineID "
            sSQLString += ", WMS_ProdWHBatchBinReceiptTransaction.SOHQty "
            sSQLString += ", WMS_ProdWHBatchBinReceipt.NegativeReceiptFlag "
            sSQLString += "FROM WMS_ProdWHBatchBinReceiptTransaction "
            sSQLString += "INNER JOIN ( "
            sSQLString += "SELECT TOP 1 ID FROM WMS_StockTransaction "
            sSQLString += "WHERE TransactionType = 2 AND Qty = " & typTransaction.Qty * -1 'Get the receipt date of the original despatch
            sSQLString += " AND ProductID = " & typTransaction.ProductID
            sSQLString += " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(typTransaction.Serial_Batch)

            ' A Date whose year is 1 is the unset default, so a missing use-by or manufacturing
            ' date is matched against NULL instead.
            If typTransaction.UseByDate.Year > 1 Then
                sSQLString += " AND UseByDate = " & typConnection.dbcConnector.Date2SQL(typTransaction.UseByDate)
            Else
                sSQLString += " AND UseByDate IS NULL "
            End If

            If typTransaction.MfgDate.Year > 1 Then
                sSQLString += " AND MfgDate = " & typConnection.dbcConnector.Date2SQL(typTransaction.MfgDate)
            Else
                sSQLString += " AND MfgDate IS NULL "
            End If

            sSQLString += " AND BinLocationID = " & typTransaction.BinLocationID
            sSQLString += " AND ReferenceDetailLineID = " & typTransaction.ReferenceDetailLineID
            sSQLString += " AND PrincipalID = " & typTransaction.PrincipalID

            ' Only transactions created before this one qualify, and TOP 1 with ORDER BY ID DESC
            ' takes the latest of them.
            sSQLString += " AND ID < " & typTransaction.ID
            sSQLString += " ORDER BY ID DESC "
            ' The original transaction's link rows carry the amounts each receipt gave up. The
            ' LEFT JOIN together with the ReceiptDate filter drops links whose receipt row is not
            ' found.
            sSQLString += ") AS Transactions ON Transactions.ID = WMS_ProdWHBatchBinReceiptTransaction.StockTransactionID "
            sSQLString += "LEFT JOIN WMS_ProdWHBatchBinReceipt ON WMS_ProdWHBatchBinReceipt.ID = WMS_ProdWHBatchBinReceiptTransaction.ProdWHBatchBinReceiptID "
            sSQLString += "WHERE ReceiptDate IS NOT NULL "

            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQLString)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return -1

                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    'No receipt dates have been found
                    Return 0

                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    'Write the original receipts
                    For Each dr As DataRow In dtsTemp.Tables(0).Rows
                        typTemp = New LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt
                        typTemp.ReferenceTypeID = dr.Item("ReferenceTypeID")
                        typTemp.ReferenceID = dr.Item("ReferenceID")
                        typTemp.ReceiptDate = dr.Item("ReceiptDate")
                        typTemp.NegativeReceiptFlag = dr.Item("NegativeReceiptFlag")
                        typTemp.SOHQty = dr.Item("SOHQty") * -1
                        typTemp.ReferenceDetailLineID = dr.Item("ReferenceDetailLineID")
                        typTemp.ProdWHBatchBinID = typProdWHBatchBin.ID

                        ' A failed save returns -1, so the caller stops rather than going on to
                        ' its fallback searches after some original receipts were already written.
                        If Not SaveProdWHBatchBinReceipt(typTemp, typTransaction, typConnection) Then Return -1
                    Next
            End Select

            ' Reached only when rows were found and every one of them saved.
            Return 1

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            iAns = LANTAVIA.Enums.TrueFalseErrorType.Error
        End Try

        Return iAns
    End Function

    ''' <summary>
    ''' Takes stock out of receipt rows on the bin. The quantity to cover is made positive, so a Qty
    ''' of -10 gives 10. The rows to change are collected in lstBinReceipts with negative amounts
    ''' and saved together at the end.
    ''' </summary>
    Private Shared Function ProcessDespatch(ByVal typTransaction As LANTAVIA.Entities.cls_WMS_StockTransaction, ByVal typProdWHBatchBin As LANTAVIA.Entities.cls_WMS_ProdWHBatchBin, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal bIsReversePick As Boolean) As Boolean
        Dim bAns As Boolean

        Try
            Dim lstBinReceipts As New List(Of LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt)
            Dim sSQLString, sConditionStr As String
            Dim dtsTemp As System.Data.DataSet

            Dim dNegativeDespatchQty As Decimal = CDec(typTransaction.Qty * -1)

            Select Case typTransaction.TransactionType
                Case StockTransType.Sale_Despatch 'There can only be one receipt link per despatch detail because of the ReferenceDetailLineID
                    'Look for the BinReceipt to which the despatched stock is linked
                    sConditionStr = "WHERE ProdWHBatchBinID = " & typProdWHBatchBin.ID & " AND ReferenceID = " & typTransaction.ReferenceID
                    sConditionStr += " AND ReferenceDetailLineID = " & typTransaction.ReferenceDetailLineID
                    sConditionStr += " AND ReferenceTypeID = " & clsParamVar.GetID(typConnection, "STOCK_TRANSACTION_TYPE", typTransaction.TransactionType, LANTAVIA.Enums.ReturnTypes.NumField1, False)

                    sSQLString = GetSQL_WMS_ProdWHBatchBinReceipt(typConnection, sConditionStr)
                    dtsTemp = typConnection.dbcConnector.GetDataSet(sSQLString)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)

                        Case LANTAVIA.Enums.TrueFalseErrorType.Error
                            Return False

                        Case LANTAVIA.Enums.TrueFalseErrorType.False
                            lstBinReceipts.Add(Populate_WMS_ProdWHBatchBinReceipt(dtsTemp, typConnection))

                            ' Example: with 10 to despatch, a matched row holding 12 gets SOHQty
                            ' -10 and covers it all. One holding 4 gets -4, and the remaining 6 is
                            ' drawn oldest-first by FindDespatchReceiptDates.
                            If lstBinReceipts(0).SOHQty >= Math.Abs(typTransaction.Qty) Then
                                lstBinReceipts(0).SOHQty = typTransaction.Qty
                            Else
                                'Find the difference
                                dNegativeDespatchQty -= lstBinReceipts(0).SOHQty

                                lstBinReceipts(0).SOHQty *= -1
                                bAns = FindDespatchReceiptDates(typTransaction, typProdWHBatchBin, lstBinReceipts, dNegativeDespatchQty, typConnection)
                                If Not bAns Then Return False
                            End If

                        Case LANTAVIA.Enums.TrueFalseErrorType.True
                            bAns = FindDespatchReceiptDates(typTransaction, typProdWHBatchBin, lstBinReceipts, dNegativeDespatchQty, typConnection)
                            If Not bAns Then Return False
                    End Select

                Case Else
                    bAns = FindDespatchReceiptDates(typTransaction, typProdWHBatchBin, lstBinReceipts, dNegativeDespatchQty, typConnection)
                    If Not bAns Then Return False
            End Select

            ' The collected rows are saved in order; the first failure stops the saving and
            ' becomes the result.
            bAns = SaveProdWHBatchBinReceipts(lstBinReceipts, typTransaction, typConnection)

            'Add Potential Receipt info - (Despatch Materials)
            Select Case typTransaction.TransactionType
                Case StockTransType.StockTake, StockTransType.Return_ReverseReceipt, StockTransType.Receive_ReverseDespatch, StockTransType.Adjust_LocationTransfer
                    typTransaction.ReceiptDetails = lstBinReceipts
            End Select

            If bIsReversePick Then typTransaction.ReceiptDetails = lstBinReceipts

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bAns
    End Function

    ''' <summary>
    ''' Fills lstBinReceipts in receipt-date order until decRemaining is covered. The list is
    ''' changed in place for the caller, but decRemaining is a copy, so the caller's own figure is
    ''' not reduced. Example: 10 needed against rows of 3 and 12 gives entries of -3 and -7. With
    ''' rows of only 3 and 2, the remaining 5 becomes a new negative receipt of -5 dated today.
    ''' </summary>
    Private Shared Function FindDespatchReceiptDates(ByVal typTransaction As LANTAVIA.Entities.cls_WMS_StockTransaction, ByVal typProdWHBatchBin As LANTAVIA.Entities.cls_WMS_ProdWHBatchBin, ByVal lstBinReceipts As List(Of LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt), ByVal decRemaining As Decimal, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQLString As String = ""
            sSQLString = "WHERE ProdWHBatchBinID = " & typProdWHBatchBin.ID & " AND SOHQty <> 0 "
            sSQLString += " ORDER BY ReceiptDate "
            Dim sConditionStr As String = GetSQL_WMS_ProdWHBatchBinReceipt(typConnection, sSQLString)
            Dim dtsTemp As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sConditionStr)

            Dim typTemp As LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)

                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    Return False

                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    For iCount = 0 To dtsTemp.Tables(0).Rows.Count - 1
                        typTemp = Populate_WMS_ProdWHBatchBinReceipt(dtsTemp, typConnection, iCount)

                        ' An ordinary row gives up at most what it holds. A negative-flag row
                        ' takes the whole remainder, going further below zero, and is re-dated to
                        ' today.
                        If typTemp.NegativeReceiptFlag = LANTAVIA.Enums.YesNoType.No Then
                            If typTemp.SOHQty >= decRemaining Then
                                typTemp.SOHQty = decRemaining * -1
                                decRemaining = 0
                            Else
                                decRemaining -= typTemp.SOHQty
                                typTemp.SOHQty *= -1
                            End If
                            lstBinReceipts.Add(typTemp)

                        Else
                            typTemp.ReceiptDate = Today
                            typTemp.SOHQty = decRemaining * -1
                            decRemaining = 0
                            lstBinReceipts.Add(typTemp)
                        End If

                        ' Stopping here leaves all later rows untouched.
                        If decRemaining <= 0 Then Exit For
                    Next
            End Select

            'Create a negative receipt for the balance if there is no negative receipt
            If decRemaining > 0 Then
                ' A new row appears only when no negative-flag row was among the results, because
                ' such a row absorbs everything that is left. It is typed through the
                ' manufacturing-consumption parameter lookup.
                typTemp = New LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt
                typTemp.ProdWHBatchBinID = typProdWHBatchBin.ID
                typTemp.NegativeReceiptFlag = LANTAVIA.Enums.YesNoType.Yes
                typTemp.ReceiptDate = Today
                typTemp.ReferenceTypeID = clsParamVar.GetID(typConnection, "STOCK_TRANSACTION_TYPE", StockTransType.Manufacturing_Consumption, LANTAVIA.Enums.ReturnTypes.NumField1, False)
                typTemp.SOHQty = decRemaining * -1
                decRemaining = 0
                lstBinReceipts.Add(typTemp)
            End If

            Return True

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks for a row with the same bin, reference type, reference, detail line and flag; ordinary
    ''' rows must also match the receipt date. Negative rows match whatever their date, so repeated
    ''' saves for the same references land on one negative row. A missing row is inserted with
    ''' SOHQty as its opening amount, and an existing one has SOHQty added. A successful write is
    ''' followed by a receipt-transaction row and, when the transaction has an ID, a link row.
    ''' </summary>
    Public Shared Function SaveProdWHBatchBinReceipt(ByVal typBinReceipt As LANTAVIA.Entities.cls_WMS_ProdWHBatchBinReceipt, ByVal typTransaction As LANTAVIA.Entities.cls_WMS_StockTransaction, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bAns As Boolean

        Try
            Dim sSQLString As String = ""
            Dim dtsTemp As System.Data.DataSet

            With typBinReceipt
                sSQLString = "SELECT TOP 1 ID FROM WMS_ProdWHBatchBinReceipt WHERE ProdWHBatchBinID = " & .ProdWHBatchBinID
                sSQLString += " AND ReferenceTypeID = " & .ReferenceTypeID & " AND ReferenceID = " & .ReferenceID
                sSQLString += " AND ReferenceDetailLineID = " & .ReferenceDetailLineID
                If .NegativeReceiptFlag = LANTAVIA.Enums.YesNoType.No Then sSQLString += " AND ReceiptDate = " & typConnection.dbcConnector.Date2SQL(.ReceiptDate.Date)
                sSQLString += " AND NegativeReceiptFlag = " & CInt(.NegativeReceiptFlag)

                dtsTemp = typConnection.dbcConnector.GetDataSet(sSQLString)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                    Case LANTAVIA.Enums.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                        Return False

                    Case LANTAVIA.Enums.TrueFalseErrorType.True
                        'Insert Condition
                        sSQLString = GetSQL_Insert_WMS_ProdWHBatchBinReceipt(typBinReceipt, typConnection)
                        bAns = typConnection.dbcConnector.ExecTransaction(sSQLString)
                        ' The identity is copied back so the transaction and link rows written
                        ' next refer to the new row, and the caller's entity carries its ID.
                        If bAns Then typBinReceipt.ID = typConnection.dbcConnector.Identity

                    Case LANTAVIA.Enums.TrueFalseErrorType.False
                        ' Setting the found ID makes the UPDATE target this exact row instead of
                        ' its natural-key form.
                        typBinReceipt.ID = dtsTemp.Tables(0).Rows(0).Item("ID")
                        'Update Condition
                        sSQLString = GetSQL_Update_WMS_ProdWHBatchBinReceipt(typBinReceipt, typConnection)
                        bAns = typConnection.dbcConnector.ExecTransaction(sSQLString)
                End Select

                ' Each later insert runs only if every earlier step succeeded, and the last result
                ' becomes the method's result.
                If bAns Then
                    'Only save a transaction if a receipt is being saved
                    sSQLString = clsWMS_ReceiptTransaction.GetSQL_Insert_WMS_ReceiptTransaction(typBinReceipt, typTransaction, typConnection)
                    bAns = typConnection.dbcConnector.ExecTransaction(sSQLString)
                End If

                If bAns And typTransaction.ID > 0 Then 'Transaction maybe 0 when creating negative or zero qty stock take lines
                    'Save Link between StocKTransaction and WMS_ProdWHBatchBinReceipt
                    sSQLString = clsProdWHBatchBinReceiptTransaction.GetSQL_Insert_WMS_ProdWHBatchBinReceiptTransaction(typBinReceipt, typTransaction.ID, typConnection)
                    bAns = typConnection.dbcConnector.ExecTransaction(sSQLString)
                End If

                Return bAns
            End With

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function

#End Region
End Class
