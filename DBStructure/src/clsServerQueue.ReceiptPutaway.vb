' Turns a received stock order into warehouse records. CreatePutawayForStockOrder builds and
' inserts an automated putaway, taking its bin from the order's batch detail when exactly one bin
' received stock. The two GetStockReceipt functions map each batch row or package row to one stock
' transaction, typed as a receipt or a return for release, for the caller to post. Each function
' reports failures through the connection's error handler; callers must check for False or
' Nothing.
Imports System.Runtime.CompilerServices
Imports DBConnector
Imports CentralHandlerLibrary
Imports LogSystem
Imports System.Collections.Concurrent
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports CommonLibrary
Imports System.Windows.Forms
Imports System.ComponentModel.Design
Imports LANTAVIA
Imports LANTAVIA.Entities


Partial Public Class clsServerQueue


#Region "Private Functions"

    ''' <summary>
    ''' Returns True without inserting anything when received stock sits in more than one bin, so
    ''' True does not always mean a putaway was created.
    ''' </summary>
    Private Shared Function CreatePutawayForStockOrder(ByVal lStockOrderID As Long, ByVal lUserID As Long, ByVal rowStockOrder As DataRow, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim strSQL As String
        Dim dtsGetBins As DataSet
        Dim typPutaway As New LANTAVIA.Entities.cls_WMS_PutAway
        Dim lBinLocationID As Long

        Try

            ' DISTINCT collapses several batch lines in the same bin into one row, and lines with
            ' nothing received are ignored. For example, three lines in bin 12 plus one
            ' zero-quantity line in bin 15 give the single row 12.
            strSQL = String.Format("SELECT DISTINCT BinLocationID FROM StockOrderBatchDetail WHERE StockOrderID = {0} AND QtyReceived <> 0 ", lStockOrderID)

            dtsGetBins = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsGetBins)
                Case LANTAVIA.Enums.TrueFalseErrorType.FalseCondition
                    'if there is only one batch detail row, then the BinLocationID is on book
                    If dtsGetBins.Tables(0).Rows.Count > 1 Then
                        'No putaway suggestion when there is more than one bin detail line
                        Return True
                    Else
                        ' Exactly one distinct bin remains here, so it becomes the putaway's bin.
                        lBinLocationID = dtsGetBins.Tables(0).Rows(0).Item("BinLocationID")
                    End If

                ' No received lines: lBinLocationID keeps its default 0, and the putaway is still
                ' built and inserted with bin 0.
                Case LANTAVIA.Enums.TrueFalseErrorType.TrueCondition

                Case LANTAVIA.Enums.TrueFalseErrorType.ErrorCondition
                    ' A query error stops the function before any putaway is built.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

            End Select

            With typPutaway
                .PutAwayDate = Today()
                ' The new putaway's status is the numeric field of entry 1 of the PUT_AWAY_STATUS
                ' parameter.
                .StatusID = clsParamVar.GetID(typConnection, "PUT_AWAY_STATUS", 1, LANTAVIA.Enums.ReturnTypes.NumField1, False)
                .WarehouseID = rowStockOrder.Item("WarehouseID")
                .BinLocationID = lBinLocationID
                .PrincipalID = rowStockOrder.Item("PrincipalID")
                .StockOrderID = lStockOrderID
                .SystemType = LANTAVIA.Enums.e_SystemType.Automated
                .EnteredByID = lUserID
                .LastUserID = lUserID

                ' The putaway is assigned to the queue user unless the DO_NOT_ASSIGN_PUTAWAY
                ' preference equals Yes.
                If clsClientPreferences.GetClientPrefDefaultID("DO_NOT_ASSIGN_PUTAWAY", typConnection) <> clsYesNoVar.Yes(typConnection) Then .AssignedToID = lUserID

                ' Suggested bins must be filled before the insert; if that fails, nothing is
                ' inserted.
                If Not clsPutAway.PopulateSuggestedBins(typPutaway, typConnection) Then Return False

            End With

            'Added false parameter, because there is no physical stock that needs to be moved

            Return clsPutAway.InsertWMS_PutAway(typPutaway, False, typConnection, True)

        Catch ex As Exception
            ' Any exception is logged and reported as False, the same result as a query error.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one transaction per row of the first table in dtsStockBatches, taking principal and
    ''' warehouse from the order row and everything else from the batch row.
    ''' </summary>
    Private Shared Function GetStockReceiptTransactions(ByVal rowStockOrder As DataRow, ByVal dtsStockBatches As DataSet, ByVal lStockOrderID As Long, ByVal dteReceiptDate As Date, ByVal typServerQueue As cls_ServerQueue,
                                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal bIsStockReturn As Boolean, ByVal dtsStockPackages As DataSet) As List(Of cls_WMS_StockTransaction)
        Try
            Dim typStockTran As cls_WMS_StockTransaction
            Dim lstStockTransactions As New List(Of cls_WMS_StockTransaction)

            For Each Row As DataRow In dtsStockBatches.Tables(0).Rows

                typStockTran = New cls_WMS_StockTransaction

                typStockTran.PrincipalID = rowStockOrder("PrincipalID")
                typStockTran.ProductID = Row("ProductID")
                typStockTran.WarehouseID = rowStockOrder("WarehouseID")
                typStockTran.Serial_Batch = Row("SerialBatch").ToString
                typStockTran.BinLocationID = Row("BinLocationID")
                typStockTran.GradeID = Row("GradeID")

                ' Dates are copied only when present, so a null leaves the transaction's own
                ' default in place.
                If Not IsDBNull(Row("UseByDate")) Then typStockTran.UseByDate = Row("UseByDate")
                If Not IsDBNull(Row("MfgDate")) Then typStockTran.MfgDate = Row("MfgDate")

                ' Qty takes the stock-on-hand figure, while TransactionQty takes QtyReceived in
                ' the row's UOMID, so the two can differ when the unit of measure is not the stock
                ' unit.
                typStockTran.Qty = Row("SOHQtyReceived")
                typStockTran.TransactionDate = Now
                ' Year 1 is the default Date, meaning no receipt date was given. The receipt date
                ' is used only when the STOCK_REQUIRES_RELEASE preference is Yes and a date is
                ' set; otherwise today is used. Or evaluates both sides, so the preference is read
                ' again for every row.
                If clsClientPreferences.GetClientPrefYesNo("STOCK_REQUIRES_RELEASE", typConnection, LANTAVIA.Enums.YesNoType.No) <> LANTAVIA.Enums.YesNoType.Yes Or
                dteReceiptDate.Year = 1 Then
                    typStockTran.DocumentDate = Today
                Else
                    typStockTran.DocumentDate = dteReceiptDate
                End If
                typStockTran.ReferenceID = lStockOrderID
                If bIsStockReturn Then
                    typStockTran.TransactionType = StockTransType.ReturnedForRelease
                Else
                    typStockTran.TransactionType = StockTransType.Receipt
                End If
                typStockTran.UserID = typServerQueue.UserID
                typStockTran.UOMID = Row("UOMID")
                typStockTran.TransactionQty = Row("QtyReceived")

                ' StockNotesID is optional in the source table and is copied only when that column
                ' exists.
                If Row.Table.Columns.Contains("StockNotesID") Then
                    typStockTran.StockNotesID = Row("StockNotesID")
                End If

                lstStockTransactions.Add(typStockTran)

            Next

            ' An empty table yields an empty list, not Nothing.
            Return lstStockTransactions

        Catch ex As Exception
            ' After an exception no value is returned, so the caller receives Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same mapping as GetStockReceiptTransactions, but one transaction per package row. It also
    ''' records PackageID and takes its quantities from SOHQuantity and Quantity.
    ''' </summary>
    Private Shared Function GetStockReceiptTransactionsFromPackages(ByVal rowStockOrder As DataRow, ByVal dtsStockPackages As DataSet, ByVal lStockOrderID As Long, ByVal dteReceiptDate As Date, ByVal typServerQueue As cls_ServerQueue,
                                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal bIsStockReturn As Boolean) As List(Of cls_WMS_StockTransaction)

        Try
            Dim typStockTran As cls_WMS_StockTransaction
            Dim lstStockTransactions As New List(Of cls_WMS_StockTransaction)

            For Each Row As DataRow In dtsStockPackages.Tables(0).Rows

                typStockTran = New cls_WMS_StockTransaction

                typStockTran.PrincipalID = rowStockOrder("PrincipalID")
                typStockTran.ProductID = Row("ProductID")
                typStockTran.WarehouseID = rowStockOrder("WarehouseID")
                typStockTran.Serial_Batch = Row("SerialBatch").ToString
                typStockTran.BinLocationID = Row("BinLocationID")
                typStockTran.GradeID = Row("GradeID")

                If Not IsDBNull(Row("UseByDate")) Then typStockTran.UseByDate = Row("UseByDate")
                If Not IsDBNull(Row("MfgDate")) Then typStockTran.MfgDate = Row("MfgDate")

                typStockTran.TransactionDate = Now
                ' Same document-date rule as the batch version: the receipt date applies only when
                ' release is required and a date was supplied.
                If clsClientPreferences.GetClientPrefYesNo("STOCK_REQUIRES_RELEASE", typConnection, LANTAVIA.Enums.YesNoType.No) <> LANTAVIA.Enums.YesNoType.Yes Or
                dteReceiptDate.Year = 1 Then
                    typStockTran.DocumentDate = Today
                Else
                    typStockTran.DocumentDate = dteReceiptDate
                End If
                typStockTran.ReferenceID = lStockOrderID
                If bIsStockReturn Then
                    typStockTran.TransactionType = StockTransType.ReturnedForRelease
                Else
                    typStockTran.TransactionType = StockTransType.Receipt
                End If

                ' PackageID is read without a null check, so every package row must carry one.
                typStockTran.PackageID = Row.Item("PackageID")
                typStockTran.UserID = typServerQueue.UserID
                typStockTran.Qty = Row("SOHQuantity")
                typStockTran.UOMID = Row("UOMID")
                typStockTran.TransactionQty = Row("Quantity")

                ' StockNotesID is optional here too and is copied only when the column exists.
                If Row.Table.Columns.Contains("StockNotesID") Then
                    typStockTran.StockNotesID = Row("StockNotesID")
                End If

                lstStockTransactions.Add(typStockTran)

            Next

            Return lstStockTransactions

        Catch ex As Exception
            ' As in the batch version, an exception leaves the function returning Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

End Class
