' Builds storage-charge snapshot rows for one principal in one warehouse, and caches a pallet
' unit-of-measure id. PopulateCustomerOrderCharges writes per-product detail rows from customer
' orders in selected physical statuses. It rolls them into per-receiver summary rows, takes those
' receiver totals out of the matching summary rows that have ReceiverID 0, and then deletes rows
' left at zero. When no charge date is given, it records the snapshot/receiver pairs in
' WMS_StockSnapshotPrincipal. ProcessBackDatedTransactions reads the latest GeneratedDate from
' that table for the principal's other snapshots, copies stock transactions back-dated past the
' charge week, and spreads their quantities over weekly charge dates as extra-charge rows. Each
' SQL step runs only when the one before it returned True.
Imports System.Text
Imports CentralHandlerLibrary.clsCentralHandler
Imports System.Web
Imports DBConnector.clsDBBase
Imports DBStructure.clsParamVar
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIAGrid

Partial Public Class clsStockSnapshot

#Region "Populate Stock Snapshot Summary"

    ''' <summary>
    ''' Event argument that carries an error message together with any number of string arguments.
    ''' </summary>
    Public Class ShowErrorMessageArgs
        Inherits System.EventArgs
        Public ErrorMessage As String
        Public Arguments As String()

        ''' <summary>
        ''' When the caller passes no extra strings, the ParamArray gives an empty array, not
        ''' Nothing, so Arguments is always an array.
        ''' </summary>
        Public Sub New(ByVal sMessage As String, ByVal ParamArray sArguments() As String)
            ErrorMessage = sMessage
            Arguments = sArguments
        End Sub

    End Class

    ''' <summary>
    ''' Signature for handlers that take the sender and a ShowErrorMessageArgs.
    ''' </summary>
    Public Delegate Sub ShowErrorMessageEventHandler(ByVal sender As Object, ByVal e As ShowErrorMessageArgs)

#End Region

#Region "Support methods For populate stock snapshot summary"

    ''' <summary>
    ''' Returns the result of the last SQL step that ran; any exception is passed to Err_Handler. A
    ''' dteChargeDate whose Year is 1 (the default Date) means no charge date was given: the
    ''' ChargeDate filters are then left out, and the receiver list is written to
    ''' WMS_StockSnapshotPrincipal.
    ''' </summary>
    Private Function PopulateCustomerOrderCharges(ByVal lStockSnapshotID As Long, _
                                                  eCalcMethod As eStorageCalcType, _
                                                  dteEffectiveDate As Date, _
                                                  typPrincipal As cls_WMS_Principal, _
                                                  bRoundUpStorageQty As Boolean, _
                                                  lWarehouseID As Long, _
                                                  typConnection As IConnectionVars, ByVal dteChargeDate As Date) As Boolean
        Try
            Dim strSQL As New StringBuilder

            ' Step 1 writes one detail row per product, storage UOM, DG flag, product group,
            ' order-line volume and receiver, summed over all qualifying order lines.
            strSQL.AppendLine("INSERT INTO WMS_StockSnapshotDetail(StockSnapshotID, ProductID, Serial_Batch, UOMID, SOHQty, DGFlag, PrincipalID, ProductGroupID, Volume, ReceiverID, ChargeDate)")

            strSQL.AppendLine("SELECT " & lStockSnapshotID & " AS StockSnapshotID ")
            strSQL.AppendLine("     , CustomerOrderLine.ProductID ")
            strSQL.AppendLine("     , '' AS Serial_Batch ")
            strSQL.AppendLine("     , Product.Storage_UOMID ")
            ' Orders in the status looked up with index 2 are charged on QtyOrdered, and every
            ' other listed status on QtyShipped. Either quantity is converted to storage units,
            ' e.g. 10 ordered in a UOM with ConversionQty 12, with a storage ConversionQty of 24,
            ' gives ROUND(10*12/24, 6) = 5.
            strSQL.AppendLine("     , SUM(CASE WHEN CustomerOrder.OperationalStatusID = " & GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 2, ReturnTypes.NumField1, False) & " THEN ")
            ' ISNULL falls back to 1 when the product has no ProdAltUOM row for its storage UOM,
            ' so the quantity stays in base units.
            strSQL.AppendLine("         ROUND((CustomerOrderLine.QtyOrdered * ProdAltUOM.ConversionQty) / ISNULL(StorageUOM.ConversionQty, 1), 6) ")
            strSQL.AppendLine("     ELSE ")
            strSQL.AppendLine("         ROUND((CustomerOrderLine.QtyShipped * ProdAltUOM.ConversionQty) / ISNULL(StorageUOM.ConversionQty, 1), 6) ")
            strSQL.AppendLine("     END) AS SOHQty ")
            strSQL.AppendLine("     , CASE WHEN Product.DGClassID > 0 THEN 1 ELSE 0 END AS DGFlag ")
            strSQL.AppendLine("     , CustomerOrder.PrincipalID ")
            ' A positive storage product group takes the place of the ordinary product group, so
            ' storage charges can be grouped separately.
            strSQL.AppendLine("     , CASE WHEN Product.StorageProdGroupID > 0 THEN")
            strSQL.AppendLine("         Product.StorageProdGroupID ")
            strSQL.AppendLine("     ELSE ")
            strSQL.AppendLine("         Product.ProductGroupID ")
            strSQL.AppendLine("     END AS ProductGroupID ")
            strSQL.AppendLine("     , ProdAltUOM.Volume ")
            strSQL.AppendLine("     , CustomerOrder.DestinationID AS ReceiverID ")
            ' The charge date is written as a literal on every row, including the Year 1 default.
            ' Later steps compare against it only when Year > 1.
            strSQL.AppendLine("     , " & typConnection.dbcConnector.Date2SQL(dteChargeDate))
            strSQL.AppendLine("FROM CustomerOrder")
            strSQL.AppendLine("INNER JOIN CustomerOrderLine ON CustomerOrderLine.CustomerOrderID = CustomerOrder.ID ")
            strSQL.AppendLine("INNER JOIN Product ON Product.ID = CustomerOrderLine.ProductID ")
            strSQL.AppendLine("INNER JOIN ProdAltUOM ON ProdAltUOM.ID = CustomerOrderLine.ProductUOMID ")
            ' This is a LEFT JOIN so that products with no storage UOM row are still included; the
            ' ISNULL above handles the missing conversion.
            strSQL.AppendLine("LEFT JOIN ProdAltUOM AS StorageUOM ON StorageUOM.ProductID = Product.ID AND StorageUOM.UOMID = Product.Storage_UOMID ")
            strSQL.AppendLine("WHERE CustomerOrder.PrincipalID = " & typPrincipal.ID)
            strSQL.AppendLine("AND CustomerOrder.WarehouseID = " & lWarehouseID)
            ' Only orders with a destination are included, because every row produced here belongs
            ' to a receiver.
            strSQL.AppendLine("AND CustomerOrder.DestinationID > 0  ")
            ' The status list holds indexes 2 to 5; the CASE above singles out index 2.
            strSQL.Append("AND CustomerOrder.OperationalStatusID IN (" & GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 2, ReturnTypes.NumField1, False))
            strSQL.Append(", " & GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 3, ReturnTypes.NumField1, False))
            strSQL.Append(", " & GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 4, ReturnTypes.NumField1, False))
            strSQL.Append(", " & GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 5, ReturnTypes.NumField1, False))
            strSQL.AppendLine(")")
            ' Because ProdAltUOM.Volume is in the grouping, lines in order UOMs with different
            ' volumes stay as separate detail rows. Step 2 sums them again per product.
            strSQL.Append("GROUP BY CustomerOrderLine.ProductID, Product.Storage_UOMID, Product.DGClassID, CustomerOrder.PrincipalID, Product.StorageProdGroupID, Product.ProductGroupID")
            strSQL.AppendLine(", ProdAltUOM.Volume, CustomerOrder.DestinationID")

            PopulateCustomerOrderCharges = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
            If PopulateCustomerOrderCharges = True Then
                strSQL.Clear()
                strSQL.AppendLine("INSERT INTO WMS_StockSnapshotSummary (StockSnapshotID, SOHQuantity, TotalCubic, DGStorageFlag, ProductGroupID, PrincipalID, UOMID, ReceiverID, ChargeDate) ")
                strSQL.AppendLine("SELECT ")
                strSQL.AppendLine("	" & lStockSnapshotID & " AS StockSnapshotID")

                ' Rounds each product's quantity up to a whole storage unit before summing. For
                ' 3.2, ROUND(3.2,2)=3.2 > 3, so ROUND(4.2,0)=4. For 3.6, ROUND(3.6,2)=3.6 is not
                ' greater than 4, so ROUND(3.6,0)=4. For 3.004, ROUND gives 3.00, which is not >
                ' 3, so the result stays 3.
                If bRoundUpStorageQty = True Then
                    strSQL.AppendLine("	, SUM(CASE WHEN ROUND(SOHQty, 2) > ROUND(SOHQty, 0) THEN ")
                    strSQL.AppendLine("       ROUND(SOHQty + 1, 0) ")
                    strSQL.AppendLine("    ELSE ")
                    strSQL.AppendLine("       ROUND(SOHQty, 0) ")
                    strSQL.AppendLine("    END) AS SOHQuantity ")
                    strSQL.AppendLine("	, SUM(CASE WHEN ROUND(SOHQty, 2) > ROUND(SOHQty, 0) THEN ")
                    strSQL.AppendLine("       ROUND(SOHQty + 1, 0) ")
                    strSQL.AppendLine("    ELSE ")
                    strSQL.AppendLine("       ROUND(SOHQty, 0) ")
                    ' Cubic uses the rounded quantity multiplied by the storage UOM's unit volume,
                    ' not the order-line volume.
                    strSQL.AppendLine("    END * ProdAltUOM.Volume) AS TotalCubic ")
                Else
                    ' Without rounding, fractional storage quantities go through unchanged.
                    strSQL.AppendLine("	, SUM(SOHQty) AS SOHQuantity ")
                    strSQL.AppendLine("	, SUM(SOHQty * ProdAltUOM.Volume) AS TotalCubic ")
                End If

                strSQL.AppendLine("	  , WMS_StockSnapshotDetail.DGFlag")

                strSQL.AppendLine("   , WMS_StockSnapshotDetail.ProductGroupID ")
                strSQL.AppendLine("   , WMS_StockSnapshotDetail.PrincipalID ")
                ' The storage UOM taken from Product in the derived table becomes the summary
                ' row's UOMID.
                strSQL.AppendLine("   , WMS_StockSnapshotDetail.Storage_UOMID ")
                strSQL.AppendLine("   , WMS_StockSnapshotDetail.ReceiverID ")
                strSQL.AppendLine("   , " & typConnection.dbcConnector.Date2SQL(dteChargeDate))
                ' The derived table first folds the detail rows into one row per product and
                ' receiver, which merges the per-volume splits from step 1.
                strSQL.AppendLine("	FROM ( ")
                strSQL.AppendLine("           SELECT WMS_StockSnapshotDetail.DGFlag ")
                strSQL.AppendLine("           , WMS_StockSnapshotDetail.ProductID ")
                strSQL.AppendLine("           , WMS_StockSnapshotDetail.PrincipalID ")
                strSQL.AppendLine("           , SUM(WMS_StockSnapshotDetail.SOHQty) AS SOHQty ")
                strSQL.AppendLine("           , WMS_StockSnapshotDetail.ProductGroupID ")
                strSQL.AppendLine("           , Product.Storage_UOMID ")
                strSQL.AppendLine("           , WMS_StockSnapshotDetail.ReceiverID ")
                strSQL.AppendLine("       FROM WMS_StockSnapshotDetail")
                strSQL.AppendLine("       INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID ")
                ' Restricted to this snapshot, this principal and rows with a receiver. The date
                ' test below also keeps apart charge dates written to the same snapshot.
                strSQL.AppendLine("	      WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & lStockSnapshotID)
                strSQL.AppendLine("       AND WMS_StockSnapshotDetail.PrincipalID = " & typPrincipal.ID)
                strSQL.AppendLine("       AND WMS_StockSnapshotDetail.ReceiverID > 0 ")
                If dteChargeDate.Year > 1 Then
                    strSQL.AppendLine(" AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate))
                End If
                strSQL.AppendLine("       GROUP BY WMS_StockSnapshotDetail.ProductID, WMS_StockSnapshotDetail.DGFlag, WMS_StockSnapshotDetail.PrincipalID ")
                strSQL.AppendLine("       ,Product.Storage_UOMID, WMS_StockSnapshotDetail.ProductGroupID, WMS_StockSnapshotDetail.ReceiverID ")
                strSQL.AppendLine("   ) AS WMS_StockSnapshotDetail ")
                ' This volume join uses the storage UOM. If that row is missing, Volume is NULL
                ' and the product adds nothing to TotalCubic, while its quantity still counts in
                ' SOHQuantity.
                strSQL.AppendLine("LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = WMS_StockSnapshotDetail.ProductID AND ProdAltUOM.UOMID = WMS_StockSnapshotDetail.Storage_UOMID ")
                ' The outer grouping leaves one summary row per product group, DG flag, storage
                ' UOM, principal and receiver.
                strSQL.AppendLine("GROUP BY WMS_StockSnapshotDetail.ProductGroupID, WMS_StockSnapshotDetail.DGFlag, WMS_StockSnapshotDetail.Storage_UOMID, WMS_StockSnapshotDetail.PrincipalID, WMS_StockSnapshotDetail.ReceiverID ")

                PopulateCustomerOrderCharges = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
            End If
            If PopulateCustomerOrderCharges = True Then
                strSQL.Clear()
                ' Step 3 takes the total of all receiver rows out of the matching ReceiverID 0
                ' row, so that row keeps only what no receiver accounts for. For example, 100 on
                ' the ReceiverID 0 row, with receivers at 30 and 20, leaves 50.
                strSQL.AppendLine("UPDATE WMS_StockSnapshotSummary SET SOHQuantity = WMS_StockSnapshotSummary.SOHQuantity - ReceiverLines.SOHQuantity")
                strSQL.AppendLine(" , TotalCubic = WMS_StockSnapshotSummary.TotalCubic - ReceiverLines.TotalCubic ")
                strSQL.AppendLine(" FROM WMS_StockSnapshotSummary ")
                strSQL.AppendLine(" INNER JOIN ( ")
                strSQL.AppendLine("       SELECT ")
                strSQL.AppendLine("              SUM(WMS_StockSnapshotSummary.SOHQuantity) AS SOHQuantity ")
                strSQL.AppendLine("            , SUM(WMS_StockSnapshotSummary.TotalCubic) AS TotalCubic ")
                strSQL.AppendLine("            , WMS_StockSnapshotSummary.ProductGroupID ")
                strSQL.AppendLine("            , WMS_StockSnapshotSummary.DGStorageFlag ")
                strSQL.AppendLine("            , WMS_StockSnapshotSummary.PrincipalID ")
                strSQL.AppendLine("            , WMS_StockSnapshotSummary.UOMID ")
                strSQL.AppendLine("        FROM ")
                strSQL.AppendLine("           WMS_StocksnapshotSummary ")
                ' The subquery reads summary rows of this snapshot, including the ones step 2 just
                ' inserted.
                strSQL.AppendLine("        WHERE StockSnapshotID = " & lStockSnapshotID)
                strSQL.AppendLine("        AND PrincipalID = " & typPrincipal.ID)
                strSQL.AppendLine("        AND ReceiverID > 0 ")
                If dteChargeDate.Year > 1 Then
                    strSQL.AppendLine(" AND ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate))
                End If

                ' ReceiverID is not in this grouping, so the totals of all receivers are added
                ' together for each product group, DG flag, principal and UOM.
                strSQL.AppendLine("        GROUP BY WMS_StockSnapshotSummary.StockSnapshotID,  WMS_StockSnapshotSummary.ProductGroupID, WMS_StockSnapshotSummary.DGStorageFlag ")
                strSQL.AppendLine("       , WMS_StockSnapshotSummary.PrincipalID, WMS_StockSnapshotSummary.UOMID ")
                ' Because this is an INNER JOIN, a ReceiverID 0 row with no matching receiver
                ' totals is left unchanged.
                strSQL.AppendLine(" ) AS ReceiverLines ON ReceiverLines.ProductGroupID = WMS_StockSnapshotSummary.ProductGroupID ")
                strSQL.AppendLine(" AND ReceiverLines.DGStorageFlag = WMS_StockSnapshotSummary.DGStorageFlag ")
                strSQL.AppendLine(" AND ReceiverLines.PrincipalID = WMS_StockSnapshotSummary.PrincipalID ")
                strSQL.AppendLine(" AND ReceiverLines.UOMID = WMS_StockSnapshotSummary.UOMID ")
                ' Only rows with ReceiverID 0 are reduced; the receiver rows themselves are left
                ' as written.
                strSQL.AppendLine(" WHERE WMS_StockSnapshotSummary.ReceiverID = 0")
                strSQL.AppendLine(" AND WMS_StockSnapshotSummary.StockSnapshotID = " & lStockSnapshotID)
                If dteChargeDate.Year > 1 Then
                    strSQL.AppendLine(" AND WMS_StockSnapshotSummary.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate))
                End If
                ' The UPDATE and the DELETE are sent together as one batch through ExecSQL, so the
                ' DELETE sees the reduced quantities.
                strSQL.AppendLine()
                ' Removes rows that the subtraction brought to exactly zero in both quantity and
                ' cubic. This applies to any rows of this principal and snapshot, whatever their
                ' charge date.
                strSQL.AppendLine(" DELETE FROM WMS_Stocksnapshotsummary WHERE PrincipalID = " & typPrincipal.ID & " AND StockSnapshotID = " & lStockSnapshotID & " AND SOHQuantity = 0 AND TotalCubic = 0 ")

                PopulateCustomerOrderCharges = typConnection.dbcConnector.ExecSQL(strSQL.ToString)
            End If

            ' Step 4 runs only when no charge date was given. It records each distinct receiver
            ' with GetDate() as GeneratedDate, which ProcessBackDatedTransactions later reads as
            ' the principal's last snapshot time.
            If PopulateCustomerOrderCharges = True AndAlso dteChargeDate.Year = 1 Then
                strSQL.Clear()
                strSQL.AppendLine("INSERT INTO WMS_StockSnapshotPrincipal(StockSnapshotID, PrincipalID, GeneratedDate, ReceiverID) ")
                strSQL.AppendLine("SELECT DISTINCT " & lStockSnapshotID & ", " & typPrincipal.ID & ", GetDate(), ReceiverID ")
                strSQL.AppendLine(" FROM WMS_StockSnapshotSummary ")
                strSQL.AppendLine(" WHERE PrincipalID = " & typPrincipal.ID)
                strSQL.AppendLine(" AND StockSnapshotID = " & lStockSnapshotID)
                strSQL.AppendLine(" AND ReceiverID > 0 ")
                PopulateCustomerOrderCharges = typConnection.dbcConnector.ExecSQL(strSQL.ToString)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns False when a step fails or an exception occurs, and True when no back-dated
    ''' transactions exist. Each extra-charge row is inserted in its own ExecTransaction call.
    ''' </summary>
    Private Function ProcessBackDatedTransactions(ByVal lStockSnapshotID As Long, _
                                                  ByVal typPrincipal As cls_WMS_Principal, _
                                                  ByVal lWarehouseID As Long, _
                                                  ByVal dteEffectiveDate As Date, _
                                                  ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dsBackDatedTransactions As DataSet
            Dim dctExtraCharges As Dictionary(Of Long, Dictionary(Of DateTime, Decimal)) = New Dictionary(Of Long, Dictionary(Of DateTime, Decimal))
            Dim dteWeekDate As DateTime
            Dim lProductID As Long
            ' The charge week is the seven days that end on the effective date: if the effective
            ' date is day D, dteLastWeek is midnight of D−6.
            Dim dteLastWeek As Date = dteEffectiveDate.AddDays(-6).Date

            '2015.02.19 - Excluded those who does not have last chargedate for cases like when flexible table is added only when all else has been charged
            sSQL = "IF EXISTS(SELECT TOP 1 ID FROM WMS_StockSnapshotPrincipal WHERE PrincipalID = " & typPrincipal.ID _
                & " AND StockSnapshotID <> " & lStockSnapshotID & ")" & vbNewLine

            sSQL += " BEGIN " & vbNewLine
            ' Copies the qualifying stock transactions into WMS_StockSnapshotTransaction under
            ' this snapshot id, so that they can be read back and bucketed below.
            sSQL += "INSERT INTO WMS_StockSnapshotTransaction(StockSnapshotID, PrincipalID, ProductID, BinLocationID, Serial_Batch, GradeID, Qty, TransactionDate, TransactionType, ReferenceID " & vbNewLine
            sSQL += ", UserID, ReasonID, UOMID, TransactionQty, DocumentDate, UseByDate, MFGDate, Reference, PackageID, ReferenceDetailLineID, NonTraceSerialBatch) " & vbNewLine
            sSQL += " SELECT " & lStockSnapshotID & _
            ", WMS_StockTransaction.PrincipalID, WMS_StockTransaction.ProductID, WMS_StockTransaction.BinLocationID, WMS_StockTransaction.Serial_Batch "
            sSQL += ", WMS_StockTransaction.GradeID" & _
                    ", WMS_StockTransaction.Qty, WMS_StockTransaction.TransactionDate, WMS_StockTransaction.TransactionType, WMS_StockTransaction.ReferenceID " & vbNewLine
            sSQL += ", WMS_StockTransaction.UserID, WMS_StockTransaction.ReasonID, WMS_StockTransaction.UOMID, WMS_StockTransaction.TransactionQty, " & _
            "ISNULL(WMS_StockTransaction.DocumentDate, WMS_StockTransaction.TransactionDate)"
            sSQL += " , WMS_StockTransaction.UseByDate, WMS_StockTransaction.MFGDate, WMS_StockTransaction.Reference, " & _
            "WMS_StockTransaction.PackageID, WMS_StockTransaction.ReferenceDetailLineID, WMS_StockTransaction.NonTraceSerialBatch " & vbNewLine

            sSQL += " FROM WMS_StockTransaction" & vbNewLine
            sSQL += " INNER JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_StockTransaction.BinLocationID "

            sSQL += " WHERE WMS_StockTransaction.PrincipalID = " & typPrincipal.ID & vbNewLine
            ' A transaction counts as back-dated when its document date falls before the start of
            ' the charge week.
            sSQL += " AND WMS_StockTransaction.DocumentDate < " & typConnection.dbcConnector.Date2SQL(dteLastWeek) & vbNewLine
            sSQL += " AND WMS_BinLocation.BinTypeID <> " & GetID(typConnection, "WMS_BIN_LOCATION_TYPE", BinLocationType.LOADING_BAY, ReturnTypes.NumField1, False) 'Exluded transactions not supposed to be charged(Loading bay for now )
            ' Keeps only transactions posted after the newest GeneratedDate of this principal's
            ' other snapshots. The warehouse test is inside this subquery, so for a transaction
            ' from another warehouse the subquery returns no row, the comparison with NULL fails,
            ' and the row is left out.
            sSQL += " AND WMS_StockTransaction.TransactionDate > (SELECT TOP 1 GeneratedDate FROM WMS_StockSnapshotPrincipal WHERE PrincipalID = " & _
                typPrincipal.ID & vbNewLine
            sSQL += " AND StockSnapshotID <> " & lStockSnapshotID & vbNewLine
            sSQL += " AND WMS_StockTransaction.WarehouseID = " & lWarehouseID
            sSQL += " ORDER BY GeneratedDate DESC) " & vbNewLine
            sSQL += " END " & vbNewLine

            ProcessBackDatedTransactions = typConnection.dbcConnector.ExecTransaction(sSQL)

            If ProcessBackDatedTransactions = False Then
                Return ProcessBackDatedTransactions
            End If

            ' Reads back only the rows just copied for this snapshot and principal.
            sSQL = "SELECT * FROM WMS_StockSnapshotTransaction WHERE StockSnapshotID = " & lStockSnapshotID & " AND PrincipalID = " & typPrincipal.ID
            dsBackDatedTransactions = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty result means nothing was back-dated, so the method returns True without
            ' writing extra charges.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsBackDatedTransactions)
                Case TrueFalseErrorType.Error
                    Return False
                Case TrueFalseErrorType.IsEmpty
                    Return True
                Case Else
                    For Each drBackDatedTransaction As DataRow In dsBackDatedTransactions.Tables(0).Rows
                        'check trans date
                        lProductID = CLng(drBackDatedTransaction("ProductID"))
                        ' Issues are charged only when they are more than a week older than
                        ' dteLastWeek, and their loop stops at 2, so the most recent prior week is
                        ' skipped. With dteLastWeek = D−6 and a document date of D−30: daysBetween
                        ' is 24 and the ceiling of 24/7 is 4. An issue then goes to D−28, D−21 and
                        ' D−14. Any other type also goes to D−7.
                        If drBackDatedTransaction("TransactionType") = StockTransType.Issue_ Then
                            If drBackDatedTransaction("DocumentDate") < dteLastWeek.AddDays(-7) Then
                                dteWeekDate = drBackDatedTransaction("DocumentDate")
                                ' Only whole days are counted, because the document date's time
                                ' part is dropped.
                                Dim daysBetween = dteLastWeek.Subtract(dteWeekDate.Date)
                                For i As Integer = CInt(Math.Ceiling(daysBetween.Days / 7)) To 2 Step -1
                                    ' Week dates are stepped back from the effective date, not
                                    ' from the document date, so every product uses the same
                                    ' weekly charge dates.
                                    dteWeekDate = dteEffectiveDate.AddDays(i * -7)
                                    dteWeekDate = dteWeekDate.Date

                                    If Not dctExtraCharges.ContainsKey(lProductID) Then
                                        dctExtraCharges.Add(lProductID, New Dictionary(Of DateTime, Decimal))
                                    End If
                                    If Not dctExtraCharges(lProductID).ContainsKey(dteWeekDate.Date) Then
                                        dctExtraCharges(lProductID).Add(dteWeekDate.Date, 0)
                                    End If
                                    ' The transaction quantity is added to each week it spans, so
                                    ' a transaction three weeks back is charged in three separate
                                    ' weeks.
                                    dctExtraCharges(lProductID)(dteWeekDate.Date) += drBackDatedTransaction("Qty")
                                Next
                            End If
                        Else
                            ' Non-issue transactions use the same week calculation as issues, but
                            ' without the extra age test, and their loop runs down to 1.
                            dteWeekDate = drBackDatedTransaction("DocumentDate")

                            Dim daysBetween = dteLastWeek.Subtract(dteWeekDate.Date)

                            For i As Integer = CInt(Math.Ceiling(daysBetween.Days / 7)) To 1 Step -1
                                dteWeekDate = dteEffectiveDate.AddDays(i * -7)
                                dteWeekDate = dteWeekDate.Date

                                If Not dctExtraCharges.ContainsKey(lProductID) Then
                                    dctExtraCharges.Add(lProductID, New Dictionary(Of DateTime, Decimal))
                                End If
                                If Not dctExtraCharges(lProductID).ContainsKey(dteWeekDate.Date) Then
                                    dctExtraCharges(lProductID).Add(dteWeekDate.Date, 0)
                                End If
                                dctExtraCharges(lProductID)(dteWeekDate.Date) += drBackDatedTransaction("Qty")
                            Next
                        End If


                    Next
            End Select


            For Each i As Long In dctExtraCharges.Keys
                For Each dteKey As DateTime In dctExtraCharges(i).Keys
                    ' Weeks whose quantities cancel out to exactly zero get no row.
                    If dctExtraCharges(i)(dteKey) = 0 Then Continue For
                    sSQL = "INSERT INTO WMS_StocksnapshotExtraCharge(StockSnapshotID, PrincipalID, ProductID, SOHQuantity, ChargeDate) "

                    sSQL += " VALUES(" & lStockSnapshotID
                    sSQL += ", " & typPrincipal.ID
                    sSQL += ", " & i
                    ' InvariantCulture keeps a period as the decimal separator in the SQL literal,
                    ' whatever the server's locale.
                    sSQL += ", " & dctExtraCharges(i)(dteKey).ToString(System.Globalization.CultureInfo.InvariantCulture)
                    sSQL += ", " & typConnection.dbcConnector.Date2SQL(dteKey) & ")"

                    ' When an insert fails, the method stops straight away and returns False. Rows
                    ' inserted before it are not removed here.
                    ProcessBackDatedTransactions = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If ProcessBackDatedTransactions = False Then
                        Return ProcessBackDatedTransactions
                    End If
                Next
            Next


            ' Converts the base-unit totals into the storage UOM. In a SQL Server UPDATE, every
            ' SET expression reads the values from before the update, so TotalCubic uses the
            ' original quantity. For example, 48 base units with ConversionQty 24 and Volume 0.5
            ' gives 2 units and 1.0 cubic.
            sSQL = "UPDATE WMS_StockSnapshotExtraCharge SET SOHQuantity = ROUND(WMS_StockSnapshotExtraCharge.SOHQuantity / ISNULL(ProdAltUOM.ConversionQty, 1), 6) "
            sSQL += ", UOMID = Product.Storage_UOMID "
            sSQL += ", TotalCubic = (WMS_StockSnapshotExtraCharge.SOHQuantity / ISNULL(ProdAltUOM.ConversionQty, 1)) * ISNULL(ProdAltUOM.Volume, 0) "

            sSQL += " FROM WMS_StockSnapshotExtraCharge "
            sSQL += " INNER JOIN Product ON Product.ID = WMS_StockSnapshotExtraCharge.ProductID "
            ' With no storage UOM row, the quantity is divided by 1 and the cubic becomes 0.
            sSQL += " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID AND ProdAltUOM.UOMID = Product.Storage_UOMID "
            sSQL += " WHERE WMS_StockSnapshotExtraCharge.StockSnapshotID = " & lStockSnapshotID
            sSQL += " AND WMS_StockSnapshotExtraCharge.PrincipalID = " & typPrincipal.ID

            ProcessBackDatedTransactions = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' On success the result is that of the final UPDATE.
            Exit Function

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ProcessBackDatedTransactions = False
        End Try

        Return ProcessBackDatedTransactions
    End Function

#End Region

    ''' <summary>
    ''' Search and populate _lPalletUOMID
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <param name="bFromTask">True if you are calling this code from TASKS (WMS difference)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PopulatePalletUOMID(ByVal typConnection As IConnectionVars, Optional ByVal bFromTask As Boolean = False _
                                               , Optional ByRef sReturnMessage As String = "") As Boolean
        Try
            ' _lPalletUOMID is a shared cache: once it is positive, every later call returns True
            ' without another lookup.
            If _lPalletUOMID > 0 Then
                Return True
            End If
            ' A result of zero or less means the parameter was not found, and the cache stays
            ' unset.
            Dim lPalletUOMID As Long = CLng(typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", SearchParam_Types.pConst_, "1", SearchParam_SortByTypes.ChlHandlerPolicy))
            If lPalletUOMID > 0 Then
                _lPalletUOMID = lPalletUOMID
                Return True
            End If
            ' Callers from tasks get the message back through sReturnMessage, while other callers
            ' see it shown through MLMsg_Handler.
            If bFromTask = True Then
                sReturnMessage = typConnection.chlHandler.GetMLMessage("clsStockSnapshot_1")
            Else
                typConnection.chlHandler.MLMsg_Handler("clsStockSnapshot_1", MsgBoxStyle.Exclamation)
            End If

            Return False

        Catch ex As Exception
            ' An exception is reported and returns False, leaving the cache unchanged.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class
