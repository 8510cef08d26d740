' Chooses the warehouse bins that stock for a sales order line is picked from. It builds SQL
' around the database function dbo.GetPickBins in GetPickBinsSQL, then walks the ranked rows in
' GetPickBins until the requested quantity is covered. A bin's usable quantity is its SOHQty less
' its ReservedQty, plus what the caller's reservations view records as originally taken from that
' bin and package, less what it records as currently allocated there; InitialiseReservationsView
' creates that view with the columns both lookups read. GetPickBins_Kit splits a kit into its
' components, calls GetPickBins for each, and trims each returned row to the quantity actually
' allocated. GetSalesOrderCreditBins and GetTotalPickableSOH are separate queries over shipped
' batch detail and accessible bin stock. Each method reports exceptions through the connection's
' error handler and then returns whatever it had built so far.
Imports System.Reflection
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' All members are Shared and keep no fields. The only state passed between calls is the caller's
''' reservations DataView, whose RowFilter GetReservations and GetOtherAllocations overwrite on
''' every call and leave set afterwards.
''' </summary>
Public Class clsSalesOrderPickBin

    ''' <summary>
    ''' Returns the pick bins that cover the requested quantity, taking reservations into account.
    ''' </summary>
    ''' <param name="dteOrderDate"></param>
    ''' <param name="lstPackageIDToBeExcluded">List of PackageID (of all the entries placed already)</param>
    ''' <param name="lProductID"></param>
    ''' <param name="decSOHQty"></param>
    ''' <param name="lWarehouseID"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="lSerialBatchID"></param>
    ''' <returns></returns>
    Public Shared Function GetPickBins(
                                ByVal dteOrderDate As Date,
                                ByVal lstPackageIDToBeExcluded As List(Of Long),
                                ByVal lProductID As Long,
                                ByVal decSOHQty As Decimal,
                                ByVal lWarehouseID As Long,
                                ByVal dtvReservations As DataView,
                                ByVal typConnection As IConnectionVars,
                                Optional ByVal lSerialBatchID As Long = 0,
                                Optional ByVal bRequirePackage As Boolean = False,
                                Optional ByVal bPickNegative As Boolean = False,
                                Optional ByVal lPrincipalID As Long = -1,
                                Optional ByVal lGradeID As Long = -1,
                                Optional ByVal bGradedStockOnly As Boolean = False,
                                Optional ByVal bDefaultBinOnly As Boolean = False,
                                Optional ByVal iMinShelfLifePerc As Integer = 0,
                                Optional ByVal bShowShelfLife As Boolean = False,
                                Optional ByVal bRequireSlipSheet As Boolean = False,
                                Optional ByVal lExcludeBinLocationID As Long = 0
                                ) As DataSet

        ' The returned set takes the schema of the query result but holds only the chosen rows.
        ' They are imported unchanged with their full SOHQty, so the quantity to take from each
        ' bin is not written into them.
        Dim dtlResult As DataSet = Nothing

        Try
            Dim decRemainingSOHQty As Decimal
            Dim StrSQL As String = ""
            Dim dtsResult As DataSet = New DataSet
            Dim decQty As Decimal
            Dim dtvResult As DataView = New DataView

            ' Counts down as bins are chosen. It can fall below zero, because each chosen bin's
            ' whole usable quantity is subtracted, not just the part still needed.
            decRemainingSOHQty = decSOHQty

            'Loop through optimal bins
            StrSQL = GetPickBinsSQL(dteOrderDate, lstPackageIDToBeExcluded, lProductID, decRemainingSOHQty, lWarehouseID, typConnection, lSerialBatchID, bRequirePackage, lPrincipalID, lGradeID, bGradedStockOnly, bDefaultBinOnly, iMinShelfLifePerc, bShowShelfLife, bRequireSlipSheet, lExcludeBinLocationID)
            dtsResult = typConnection.dbcConnector.GetDataSet(StrSQL)
            Dim blnQtyFound As Boolean
            ' Only Undefined, a failed query, is reported here. An empty result makes the loop
            ' below do nothing and returns an empty table.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
                Case LANTAVIA.Enums.TrueFalseErrorType.Undefined
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

            ' dtlResult is always Nothing at this point, so the clone always runs. dtvResult is a
            ' view over the chosen rows and is used only to skip bins already taken.
            If dtlResult Is Nothing Then
                dtlResult = New DataSet
                dtlResult.Tables.Add(dtsResult.Tables(0).Clone)
                dtvResult = New DataView(dtlResult.Tables(0))
            End If

            ' Each pass takes at most one bin: it scans from the top of the ranked list and takes
            ' the first row not yet chosen that has positive usable quantity. Example: need 10
            ' with usable 4, 0, 8. Pass one takes the first row (remaining 6). Pass two skips it
            ' and the zero row and takes the third (remaining -2), which ends the loop.
            Do While decRemainingSOHQty > 0 AndAlso
                        typConnection.dbcConnector.DatasetIsEmpty(dtsResult) = LANTAVIA.Enums.TrueFalseErrorType.No_Error

                blnQtyFound = False
                For Each dtrResult As DataRow In dtsResult.Tables(0).Rows
                    ' ID and PackageID together identify a candidate, so the same ID with a
                    ' different PackageID is treated as a separate row.
                    dtvResult.RowFilter = "ID = " & dtrResult("ID") &
                            " AND PackageID = " & dtrResult("PackageID")

                    If dtvResult.Count = 0 Then
                        ' Usable quantity, for example SOHQty 10, ReservedQty 6, original
                        ' reservations 2, other allocations 1 gives 10 - 6 + 2 - 1 = 5. Rows at
                        ' zero or below are passed over.
                        decQty = gcmlFunction.GetValue(dtrResult("SOHQty").ToString, 6) _
                                - gcmlFunction.GetValue(dtrResult("ReservedQty").ToString, 6) _
                                + GetReservations(dtrResult, dtvReservations, typConnection) _
                                - GetOtherAllocations(dtrResult, dtvReservations, typConnection)

                        If decQty > 0 Then
                            dtlResult.Tables(0).ImportRow(dtrResult)

                            decRemainingSOHQty = decRemainingSOHQty - decQty
                            blnQtyFound = True
                            ' Leaving the For restarts the scan from the top on the next pass, so
                            ' bins are always taken in the query's ranking order.
                            Exit For
                        End If
                    End If
                Next
                ' When no further bin has usable stock, the loop stops even if the quantity is not
                ' covered. The shortfall is not reported here, and the caller only sees fewer
                ' rows.
                If Not blnQtyFound Then Exit Do

            Loop

            ' With bPickNegative, whenever the remaining quantity is not exactly zero, every row
            ' not already chosen is appended after the chosen ones, whatever its usable quantity.
            If bPickNegative And
                typConnection.dbcConnector.DatasetIsEmpty(dtsResult) = LANTAVIA.Enums.TrueFalseErrorType.No_Error And
                decRemainingSOHQty <> 0 Then

                For Each dtrResult As DataRow In dtsResult.Tables(0).Rows
                    dtvResult.RowFilter = "ID = " & dtrResult("ID") &
                                            " AND PackageID = " & dtrResult("PackageID")
                    If dtvResult.Count = 0 Then 'Only import those not already imported
                        dtlResult.Tables(0).ImportRow(dtrResult)
                    End If
                Next
            End If

        Catch ex As Exception
            ' After an error, dtlResult is Nothing if the failure came before it was created;
            ' otherwise it holds the rows chosen so far.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtlResult

    End Function

    ''' <summary>
    ''' Unlike GetPickBins, the rows returned for a kit carry the allocated quantity in SOHQty, with
    ''' ReservedQty set to 0. Each row is booked against a component product.
    ''' </summary>
    Public Shared Function GetPickBins_Kit(
                                ByVal dteOrderDate As Date,
                                ByVal lstPackageIDToBeExcluded As List(Of Long),
                                ByVal lProductID As Long,
                                ByVal decProductSOHQty As Decimal,
                                ByVal lWarehouseID As Long,
                                ByVal dtvReservations As DataView,
                                ByVal typConnection As IConnectionVars,
                                Optional ByVal lSerialBatchID As Long = 0,
                                Optional ByVal bRequirePackage As Boolean = False,
                                Optional ByVal bPickNegative As Boolean = False,
                                Optional ByVal lPrincipalID As Long = -1,
                                Optional ByVal lGradeID As Long = -1,
                                Optional bShowErrors As Boolean = True
                                ) As DataSet

        Dim dtsComp As DataSet
        Dim dtsResult As DataSet = Nothing
        Dim decQty As Decimal

        Try
            decQty = 0
            Dim product As cls_Product
            Dim dts As DataSet
            Dim lLoop As Integer = 0
            Dim lComponentProductID As Long = 0
            Dim decCompSOHQty As Decimal = 0
            Dim decOriginalCompSOHQty As Decimal = 0
            Dim blnError As Boolean = False
            product = clsProduct.GetProduct(typConnection, lProductID, False, True)
            ' Ordinary products, and kits assembled before picking, are handled as a single
            ' product. GetPickBins' rows are returned untrimmed, with their full SOHQty.
            If product.IsKitProduct = YesNoType.No Or product.IsKitAssembledPrePick = YesNoType.Yes Then
                dtsResult = GetPickBins(dteOrderDate, lstPackageIDToBeExcluded, lProductID, decProductSOHQty, lWarehouseID, dtvReservations, typConnection, lSerialBatchID, bRequirePackage, False, lPrincipalID, lGradeID)
                Return dtsResult
            End If
            ' Each kit row gives a component and its quantity per kit. For example, KitQuantity 2
            ' for 3 kits needs 6 of that component. Components whose need is zero or less are
            ' skipped.
            dts = clsProdKitProd.GetProdKitProdSet(lProductID, typConnection)
            For lLoop = 0 To dts.Tables(0).Rows.Count - 1
                lComponentProductID = dts.Tables(0).Rows(lLoop).Item("KitProductID")
                decCompSOHQty = dts.Tables(0).Rows(lLoop).Item("KitQuantity")
                decCompSOHQty = decCompSOHQty * decProductSOHQty
                If decCompSOHQty > 0 Then
                    dtsComp = GetPickBins(dteOrderDate, lstPackageIDToBeExcluded, lComponentProductID, decCompSOHQty, lWarehouseID, dtvReservations, typConnection, lSerialBatchID, bRequirePackage, False, lPrincipalID, lGradeID)
                    ' The first component with a need sets the schema. Rows for every later
                    ' component are imported into the same table, since all come from the same
                    ' query shape.
                    If dtsResult Is Nothing Then 'First time thru, Then clone table
                        dtsResult = New DataSet
                        dtsResult.Tables.Add(dtsComp.Tables(0).Clone)
                    End If
                    ' The full need is kept for the shortage message, because decCompSOHQty is
                    ' counted down below.
                    decOriginalCompSOHQty = decCompSOHQty

                    For Each dtrResult As DataRow In dtsComp.Tables(0).Rows
                        'Rows are booked against the component product, not the kit product.

                        dtrResult("ProductID") = lComponentProductID

                        ' The same usable-quantity formula as GetPickBins, evaluated against the
                        ' same reservations view. It therefore gives the value that made
                        ' GetPickBins choose the row.
                        decQty = gcmlFunction.GetValue(dtrResult("SOHQty").ToString, 6) _
                            - gcmlFunction.GetValue(dtrResult("ReservedQty").ToString, 6) _
                            + GetReservations(dtrResult, dtvReservations, typConnection) _
                                - GetOtherAllocations(dtrResult, dtvReservations, typConnection)

                        ' Caps each row at what is still needed. For example, need 6 with rows
                        ' usable 4 and 5 gives 4 (remaining 2), then 2 (remaining 0). Any later
                        ' row gets 0.
                        If decQty > decCompSOHQty Then
                            decQty = decCompSOHQty
                        End If
                        decCompSOHQty = decCompSOHQty - decQty
                        ' The Decimal is converted to Boolean, so any nonzero value counts as
                        ' True. Rows that received nothing are not imported.
                        If decQty Then
                            ' The row is rewritten before ImportRow so that the imported copy
                            ' carries the allocated amount and no reservation.
                            dtrResult("SOHQty") = decQty
                            dtrResult("ReservedQty") = 0
                            dtsResult.Tables(0).ImportRow(dtrResult)
                        End If
                    Next
                    ' A component that could not be fully covered stops processing of all
                    ' remaining components.
                    If decCompSOHQty > 0 Then
                        blnError = True
                        Exit For
                    End If
                End If
            Next
            ' On a shortfall, the rows already gathered for earlier components are cleared too, so
            ' a kit is returned either fully allocated or empty. AcceptChanges commits the
            ' removal.
            If blnError Then
                If Not typConnection.dbcConnector.DatasetIsEmpty(dtsResult) = LANTAVIA.Enums.TrueFalseErrorType.Undefined Then
                    dtsResult.Tables(0).Rows.Clear()
                    dtsResult.AcceptChanges()
                End If
                If bShowErrors Then
                    Dim objProduct As New clsProduct
                    Dim compProdDesc As String = ""
                    Dim compProdCode As String = ""
                    ' Looks up the failing component's description for the message. The message
                    ' shows the kit's code, the component's full need formatted with grouping (for
                    ' example 1234.5 as 1,234.5), and that description.
                    objProduct.GetDetails(lComponentProductID, compProdDesc, compProdCode, "", "", CType(1, AdvancedTextBox.eSearchField), typConnection.chlHandler)
                    typConnection.chlHandler.MLMsg_Handler("frmStockMovement_26",
                                            MsgBoxStyle.Exclamation,
                                            product.Code,
                                            Format(decOriginalCompSOHQty, "#,##0.##"),
                                            compProdDesc)
                End If
                Return dtsResult
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Normal end: the combined rows for all components. This is Nothing if no component had a
        ' positive need.
        Return dtsResult
    End Function


    ''' <summary>
    ''' Sums OrigSOHQtyShipped over reservation rows whose original bin row and package match this
    ''' bin row. That quantity is added back to the bin's usable stock.
    ''' </summary>
    Private Shared Function GetReservations(ByVal rowResult As DataRow, ByVal dtvReservations As DataView,
                                            ByVal typConnection As IConnectionVars) As Decimal
        Dim dec As Decimal = 0
        Try
            ' Overwrites the shared view's filter. An exception while filtering or summing goes to
            ' the error handler, and the sum reached so far is returned.
            dtvReservations.RowFilter = "OrigProdWHBatchBinID = " & rowResult("ID") &
                            " AND OrigPackageID = " & rowResult("PackageID")
            For x = 0 To dtvReservations.Count - 1
                dec += dtvReservations(x)("OrigSOHQtyShipped")
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dec
    End Function

    ''' <summary>
    ''' Sums SOHQtyShipped over reservation rows currently allocated to this bin row and package.
    ''' That quantity is subtracted from the bin's usable stock.
    ''' </summary>
    Private Shared Function GetOtherAllocations(ByVal rowResult As DataRow, ByVal dtvReservations As DataView,
                                            ByVal typConnection As IConnectionVars) As Decimal
        Dim dec As Decimal = 0
        Try
            dtvReservations.RowFilter = "ProdWHBatchBinID = " & rowResult("ID") &
                            " AND PackageID = " & rowResult("PackageID")
            For x = 0 To dtvReservations.Count - 1
                dec += dtvReservations(x)("SOHQtyShipped")
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dec
    End Function

    ''' <summary>
    ''' Creates the empty reservations view the caller fills and passes to GetPickBins. The plain
    ''' columns describe the current allocation, which GetOtherAllocations reads. The Orig columns
    ''' describe the original allocation, which GetReservations reads.
    ''' </summary>
    Public Shared Function InitialiseReservationsView(ByVal typConnection As IConnectionVars) As DataView

        Dim dtv As New DataView
        Try
            Dim dts As New DataSet
            Dim dtlTemp As New DataTable("TABLE")

            dtlTemp.Columns.Add("ProdWHBatchBinID", GetType(Long))
            dtlTemp.Columns.Add("PackageID", GetType(Long))
            dtlTemp.Columns.Add("SOHQtyShipped", GetType(Decimal))

            dtlTemp.Columns.Add("OrigProdWHBatchBinID", GetType(Long))
            dtlTemp.Columns.Add("OrigPackageID", GetType(Long))
            dtlTemp.Columns.Add("OrigSOHQtyShipped", GetType(Decimal))

            ' The table is put inside a DataSet because gcmlFunction.SetDefault is applied to the
            ' set. If anything fails, an empty DataView with no table is returned.
            dts.Tables.Add(dtlTemp)
            gcmlFunction.SetDefault(dts, "")
            dtv = New DataView(dtlTemp)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtv
    End Function

    ''' <summary>
    ''' Returns SQL text only, with every value concatenated directly into it. On an exception, the
    ''' text returned is an empty string.
    ''' </summary>
    Public Shared Function GetPickBinsSQL(
                                ByVal dteOrderDate As Date,
                                ByVal lstPackageIDToBeExcluded As List(Of Long),
                                ByVal lProductID As Long,
                                ByVal decSOHQty As Decimal,
                                ByVal lWarehouseID As Long,
                                ByVal typConnection As IConnectionVars,
                                Optional ByVal lSerialBatchID As Long = 0,
                                Optional ByVal bRequirePackage As Boolean = False,
                                Optional ByVal lPrincipalID As Long = -1,
                                Optional ByVal lGradeID As Long = -1,
                                Optional ByVal bGradedStockOnly As Boolean = False,
                                Optional ByVal bDefaultBinOnly As Boolean = False,
                                Optional ByVal iMinShelfLifePerc As Integer = 0,
                                Optional ByVal bCalcShelfLifePerc As Boolean = False,
                                Optional ByVal bRequireSlipSheet As Boolean = False,
                                Optional ByVal lExcludeBinLocationID As Long = 0
                                ) As String

        Dim strResult As String = ""
        Try
            Dim StrSQL As String = ""
            Dim strPackageIDToBeExcluded As String = ""

            ' The query is wrapped as the derived table Bins, so that the final ORDER BY sorts on
            ' columns from it, including the BinLocationCode alias computed inside.
            StrSQL &= " SELECT * FROM ("

            StrSQL &= "SELECT PickBins.* "

            'Language Table
            StrSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode")
            StrSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationDesc")

            'Check if need to get slipsheet
            If bRequireSlipSheet Then
                StrSQL &= " , WMS_Package.IncludeSlipsheet "
                StrSQL &= " , P_IncludeSlipsheet.Code AS IncludeSlipsheetCode "
            End If

            ' The arguments go to dbo.GetPickBins in this order: product, principal (-1 is passed
            ' as-is), warehouse, order date, quantity, a literal 0, minimum shelf-life percentage,
            ' and the yes/no shelf-life flag. This order must match the function's parameters.
            StrSQL &= " FROM dbo.GetPickBins(" & lProductID

            If lPrincipalID <> -1 Then
                StrSQL &= ", " & lPrincipalID
            Else
                StrSQL &= ", " & -1
            End If

            StrSQL &= ", " & lWarehouseID

            StrSQL &= "," & typConnection.dbcConnector.Date2SQL(dteOrderDate)
            StrSQL &= ", " & decSOHQty
            StrSQL &= ", 0 "

            StrSQL &= "," & iMinShelfLifePerc
            StrSQL &= ", " & clsCommonFunctions.BooleanToYesNo(bCalcShelfLifePerc, typConnection)

            StrSQL &= ") as PickBins "

            StrSQL &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = PickBins.BinLocationID "
            StrSQL &= " LEFT JOIN WMS_BinLocation_ML ON (WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID "
            StrSQL &= " AND WMS_BinLocation_ML.LanguageID = " & sysInfo.CurrentLanguageID & ")"

            ' Used with the filter added after the WHERE. Because that filter is an equality on
            ' the joined column, bins without a matching WMS_ProdWH record, or with a different
            ' default bin, are dropped.
            If bDefaultBinOnly Then
                StrSQL &= " LEFT JOIN WMS_ProdWH ON WMS_ProdWH.ProductID = PickBins.ProductID "
                StrSQL &= "   AND WMS_ProdWH.PrincipalID = PickBins.PrincipalID "
                StrSQL &= "   AND WMS_ProdWH.WarehouseID = PickBins.WarehouseID "
            End If

            If bRequireSlipSheet Then
                StrSQL &= " LEFT JOIN WMS_Package ON WMS_Package.ID = PickBins.PackageID "
                StrSQL &= " LEFT JOIN Param AS P_IncludeSlipsheet ON P_IncludeSlipsheet.Param = 'YESNO' AND P_IncludeSlipsheet.NumField1 = WMS_Package.IncludeSlipsheet "
            End If

            ' Exactly one first condition is always written, so every later clause can start with
            ' AND. A serial batch overrides grades. Otherwise, for example, lGradeID -1 with
            ' bGradedStockOnly False gives GradeID = 0 (ungraded stock only), while with True it
            ' gives any grade above 0.
            StrSQL &= " WHERE "
            If lSerialBatchID > 0 Then
                StrSQL &= " ProdWHBatchID = " & lSerialBatchID
            Else        'Handle Grades
                If bGradedStockOnly Then
                    If lGradeID > 0 Then
                        StrSQL &= " GradeID = " & lGradeID
                    Else
                        StrSQL &= " GradeID > 0 "
                    End If
                Else
                    If lGradeID > 0 Then
                        StrSQL &= " GradeID = " & lGradeID
                    Else
                        StrSQL &= " GradeID = 0 "
                    End If
                End If
            End If

            If bRequirePackage Then
                StrSQL &= " AND PackageID > 0 "
            End If

            ' The count check guards against an empty list, which would otherwise give an invalid
            ' NOT IN () and make Substring(1) throw on an empty string. Example: packages 5 and 9
            ' build ",5,9", which is trimmed to "5,9".
            If lstPackageIDToBeExcluded.Count > 0 Then

                For Each lPackageID In lstPackageIDToBeExcluded
                    strPackageIDToBeExcluded &= "," & lPackageID
                Next
                strPackageIDToBeExcluded = strPackageIDToBeExcluded.Substring(1)

                StrSQL &= " AND PackageID NOT IN( " & strPackageIDToBeExcluded & ")"
            End If

            ' Barred bin rows are never returned, whatever the other options.
            StrSQL &= " AND BarredFlag = 0 "

            If bDefaultBinOnly Then
                StrSQL &= " AND PickBins.BinLocationID = WMS_ProdWH.BinLocationID "
            End If

            If lExcludeBinLocationID > 0 Then
                StrSQL &= " AND PickBins.BinLocationID <> " & lExcludeBinLocationID.ToString
            End If

            ' A bin is kept if it has no use-by date, if the product has no shelf life in days, or
            ' if the remaining shelf-life percentage meets the minimum.
            If iMinShelfLifePerc > 0 Then
                StrSQL &= " AND (PickBins.UseByDate IS NULL OR [ProductShelfLifeInDays] = 0 OR [ShelfLifeRemainingPerc] >= " & iMinShelfLifePerc & ")"
            End If

            ' Keeps only packages flagged to include a slip sheet, using the WMS_Package join
            ' added above.
            If bRequireSlipSheet Then
                StrSQL &= " AND WMS_Package.IncludeSlipsheet" & " = " & 1
            End If

            StrSQL &= " ) AS Bins ORDER BY "

            ' The best PickRating comes first, then AccessRating ascending, then bin code.
            ' GetPickBins relies on this order to take bins.
            StrSQL &= " PickRating DESC, AccessRating, BinLocationCode "

            strResult = StrSQL

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strResult
    End Function
    ''' <summary>
    ''' Returns SQL, without running it, for the order's batch detail rows for this product and
    ''' warehouse. Columns are aliased to the pick-bin names (ID, SOHQty, ReservedQty,
    ''' ProdWHBatchID, ShelfLifeRemainingPerc) so the rows have the same shape. SOHQty is the
    ''' quantity shipped on that detail row.
    ''' </summary>
    Public Shared Function GetSalesOrderCreditBins(
                                ByVal lSalesOrderID As Long,
                                ByVal lstPackageIDToBeExcluded As List(Of Long),
                                ByVal lProductID As Long,
                                ByVal lWarehouseID As Long,
                                ByVal typConnection As IConnectionVars
                                ) As String

        Dim StrSQL As String = ""
        Try

            Dim strPackageIDToBeExcluded As String = ""

            StrSQL = "SELECT "

            'Language Table
            StrSQL &= "  " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode")
            StrSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationDesc")
            'SalesOrderBatchDetail 

            StrSQL &= ", SalesOrderBatchDetail.ProdwHBatchBinID AS [ID] "
            StrSQL &= ", SalesOrderLine.[ProductID] "
            StrSQL &= ", WMS_ProdWHBatchBin.[BinLocationID] "
            StrSQL &= ", SalesOrderBatchDetail.[SerialBatch] AS [Serial_Batch] "
            StrSQL &= ", SalesOrderBatchDetail.[GradeID] "
            StrSQL &= ", SalesOrderBatchDetail.SOHQtyShipped AS [SOHQty] "
            StrSQL &= ", 0 AS [ReservedQty] "
            StrSQL &= ", SalesOrderBatchDetail.[UseByDate] "
            StrSQL &= ", SalesOrderBatchDetail.[MFGDate] "
            StrSQL &= ", WMS_ProdWHBatchBin.[LastReceiptDate]" & vbTab
            StrSQL &= ", SalesOrderBatchDetail.SerialBatchID AS [ProdWHBatchID] "
            StrSQL &= ", SalesOrderBatchDetail.[PackageID] "
            StrSQL &= ", WMS_Package.[PalletNo] "
            StrSQL &= ", 0 AS [ShelfLifeRemainingPerc] "
            StrSQL &= " FROM SalesOrderBatchDetail "

            StrSQL &= " INNER JOIN SalesOrderLine ON SalesOrderLine.ID = SalesOrderBatchDetail.SalesOrderLineID "
            StrSQL &= " LEFT JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = SalesOrderBatchDetail.ProdWHBatchBinID "
            StrSQL &= " LEFT JOIN WMS_Package ON WMS_Package.ID = SalesOrderBatchDetail.PackageID "
            StrSQL &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_ProdWHBatchBin.BinLocationID "
            StrSQL &= " LEFT JOIN WMS_BinLocation_ML ON (WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID "
            StrSQL &= " AND WMS_BinLocation_ML.LanguageID = " & sysInfo.CurrentLanguageID & ")"

            StrSQL &= " WHERE SalesOrderLine.SalesOrderID = " & lSalesOrderID
            StrSQL &= " AND SalesOrderLine.WarehouseID = " & lWarehouseID
            StrSQL &= " AND SalesOrderLine.ProductID = " & lProductID

            ' Keeps only detail rows without a package, or whose package is marked despatched. A
            ' detail row whose package record is missing counts as not despatched.
            StrSQL &= " AND (SalesOrderBatchDetail.PackageID = 0 OR ISNULL(WMS_Package.IsDespatched,0) = 1) "   'Credit/Return or Package is despatched

            If lstPackageIDToBeExcluded.Count > 0 Then
                For Each lPackageID In lstPackageIDToBeExcluded
                    strPackageIDToBeExcluded &= "," & lPackageID
                Next
                strPackageIDToBeExcluded = strPackageIDToBeExcluded.Substring(1)
                StrSQL &= " AND SalesOrderBatchDetail.PackageID NOT IN( " & strPackageIDToBeExcluded & ")"
            End If

            ' Sorted by detail row ID. These rows have no PickRating or AccessRating to rank them
            ' by.
            StrSQL &= " ORDER BY SalesOrderBatchDetail.ID "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return StrSQL
    End Function

    ''' <summary>
    ''' Returns the total stock on hand in accessible bins for the product, warehouse and principal.
    ''' </summary>
    ''' <param name="lProductID"></param>
    ''' <param name="lWarehouseID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetTotalPickableSOH(ByVal lProductID As Long,
                                               ByVal lWarehouseID As Long,
                                               ByVal typConnection As IConnectionVars,
                                               ByVal lPrincipalID As Long,
                                               Optional ByVal bGradedStockOnly As Boolean = False,
                                               Optional ByVal lGradeID As Long = -1) As Decimal
        ' Stays 0 when there are no matching rows, when the query fails, or when an exception
        ' occurs.
        Dim decSOH As Decimal
        Try

            Dim StrSQL As String = ""
            Dim rstResult As DataSet

            StrSQL = "SELECT SUM(SOHQty) AS SOHQty" & vbNewLine
            StrSQL &= " FROM WMS_ProdWHBatchBin " & vbNewLine
            StrSQL &= " INNER JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
            ' Because of the LEFT JOIN and ISNULL, bins with no access rating count as accessible,
            ' as do bins whose rating has FlagField1 0.
            StrSQL &= " LEFT JOIN Param AS P_Access ON P_Access.ID = WMS_BinLocation.AccessRatingID " & vbNewLine
            StrSQL &= " WHERE ISNULL(P_Access.FlagField1, 0) = 0 "
            StrSQL &= " AND WMS_ProdWHBatchBin.WarehouseID = " & lWarehouseID
            StrSQL &= " AND WMS_ProdWHBatchBin.ProductID = " & " " & lProductID
            StrSQL &= " AND WMS_ProdWHBatchBin.PrincipalID = " & lPrincipalID

            ' Same outcomes as GetPickBinsSQL's grade handling, with no serial batch case. A
            ' positive grade selects that grade; otherwise bGradedStockOnly chooses graded (above
            ' 0) or ungraded (0) stock.
            If lGradeID > 0 Then
                StrSQL &= " AND GradeID = " & lGradeID
            Else
                If bGradedStockOnly Then
                    StrSQL &= " AND GradeID > 0 "
                Else
                    StrSQL &= " AND GradeID = 0 "
                End If
            End If
            rstResult = typConnection.dbcConnector.GetDataSet(StrSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(rstResult)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error_True
                Case LANTAVIA.Enums.TrueFalseErrorType.No_Error
                    ' SUM over no rows returns one row holding NULL, which is why the DBNull check
                    ' is needed before reading the total.
                    If Not IsDBNull(rstResult.Tables(0).Rows(0)("SOHQty")) Then decSOH = rstResult.Tables(0).Rows(0)("SOHQty")
                Case LANTAVIA.Enums.TrueFalseErrorType.Undefined
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return decSOH
    End Function
End Class
