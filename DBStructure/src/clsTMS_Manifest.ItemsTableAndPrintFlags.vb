' Folds a consignment's item rows into one summary line for a grid, recomputes consignment totals
' from item rows, and supplies small database helpers for a manifest. AddConsignmentToItemsTable
' walks a contiguous run of item rows in a view and copies each one into the dataset's Table0. It
' then marks the source row through its Deleted flag and gathers sums, maxima, the latest scan and
' de-duplicated comma lists onto the summary line, with IsInCommaList guarding those lists.
' UpdateConsignmentTotals repeats the summing for parent rows that already exist, re-filtering an
' item view for each consignment. The remaining shared methods build SQL strings and run them
' through the connection's connector, covering the highest line order position, bulk pick slip
' links on sales orders, and the print and driver flags on TMS_Manifest; the row and database
' methods report exceptions to the connection's error handler rather than rethrowing.
Imports System.Collections.Generic
Imports CommonLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports DBConnector
Imports Multilingual
Imports ClientSpecificInterface
Imports LANTAVIA.Enums
Partial Public Class clsTMS_Manifest
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Builds one summary line from the item rows that start at iStartingRow and share drvLine's
    ''' ConsignmentID, and also its StatusID when grouping by status. The loop stops at the first
    ''' row that differs, so dtvConsLines must be ordered with each group contiguous. For
    ''' ManifestNumber, CurrentFleet, ScanDate/ItemArea, StatusID, ContainerNo and FleetNo, the
    ''' column test is made on dtvConsLines's table but drvLine is written, so both tables need
    ''' those columns.
    ''' </summary>
    Private Shared Sub AddConsignmentToItemsTable(ByVal drvLine As DataRowView, ByRef dtvConsLines As DataView, _
                                                    ByVal sGridName As String, ByVal iStartingRow As Integer, _
                                                    ByVal typConnection As IConnectionVars, _
                                                    Optional ByVal bFromPackage As Boolean = False)

        Dim drvRow As DataRow
        Dim lConsignmentID As Long
        Dim decCubic As Decimal
        Dim decWeight As Decimal
        Dim decItems As Decimal
        Dim decPallets As Decimal
        Dim decPalletSpace As Decimal
        Dim lStatus As Long
        Dim sStatus As String
        Dim drvRowView As DataRowView
        Dim bGroupByWhseStatus As Boolean

        Try
            lConsignmentID = drvLine("ConsignmentID")
            sStatus = ""
            ' With bFromPackage set, status grouping stays off and lStatus starts at 0, so the
            ' status is derived from the item rows alone.
            If bFromPackage Then
                'REMOVED AS IT IS NO LONGER USEFUL
            Else
                ' When the GROUP_BY_CONSIGN_STATUS default is yes, the run is limited to rows
                ' whose StatusID matches drvLine's, giving a separate summary line per status.
                If _typManifestDefaults.GetValue_DefaultValue("GROUP_BY_CONSIGN_STATUS") = clsYesNoVar.Yes(typConnection) Then
                    bGroupByWhseStatus = True
                    lStatus = drvLine("StatusID")
                End If
            End If
            'Aggregate ITEMS to be added to requested line.  
            For iCount As Integer = iStartingRow To dtvConsLines.Count - 1
                drvRowView = dtvConsLines.Item(iCount)
                If drvRowView.Item("ConsignmentID") <> lConsignmentID OrElse (bGroupByWhseStatus AndAlso drvRowView.Item("StatusID") <> lStatus) Then
                    Exit For
                End If
                'Add this row to the list of rows
                dtvConsLines.Table.DataSet.Tables("Table0").ImportRow(drvRowView.Row)
                ' ImportRow appends the copy at the end of Table0, so the last row is the one just
                ' added, and the edits below change only that copy.
                drvRow = dtvConsLines.Table.DataSet.Tables("Table0").Rows(dtvConsLines.Table.DataSet.Tables("Table0").Rows.Count - 1)
                If drvLine.DataView.Table.Columns.Contains("GridName") Then drvRow("GridName") = sGridName
                'All rows that come in via InsertNodes should not be split row type, they are NOT SPLIT ROWS
                drvRow("SplitFlag") = YesNoType.No
                ' The first item row with a non-blank RowBackColour gives its colour to a blank
                ' summary line; a colour already on the line is kept.
                If drvLine.DataView.Table.Columns.Contains("RowBackColour") Then
                    If drvRow("RowBackColour").ToString.Trim <> "" AndAlso drvLine("RowBackColour").ToString.Trim = "" Then
                        drvLine("RowBackColour") = drvRow("RowBackColour")
                    End If
                End If

                ' The source row is flagged only after it has been copied, so the copy in Table0
                ' keeps the row's earlier Deleted value.
                drvRowView("Deleted") = YesNoType.Yes
                'If the dataView table is being used by the detail connect list then all aggregate values in this line must 
                'be recalculated.
                If dtvConsLines.Table.Columns.Contains("Items") Then
                    ' The four sums are taken only when the view has an Items column, and after
                    ' the loop they overwrite drvLine's values rather than adding to them;
                    ' PalletSpaces is summed separately because it can exist without the others.
                    decCubic += gcmlFunction.GetValue(drvRowView("Cubic").ToString, 6)
                    decItems += gcmlFunction.GetValue(drvRowView("Items").ToString, 6)
                    decPallets += gcmlFunction.GetValue(drvRowView("Pallets").ToString, 6)
                    decWeight += gcmlFunction.GetValue(drvRowView("Weight").ToString, 6)
                End If
                If dtvConsLines.Table.Columns.Contains("PalletSpaces") Then decPalletSpace += gcmlFunction.GetValue(drvRowView("PalletSpaces").ToString, 6)

                'Build Manifest Order List
                If dtvConsLines.Table.Columns.Contains("ManifestNumber") Then
                    ' Each value is appended once, joined by ", ", and blank values are skipped
                    ' because IsInCommaList treats them as present. Example: line "M1" with rows
                    ' "M2" then "M1" gives "M1, M2". CurrentFleet, ContainerNo and FleetNo below
                    ' are merged the same way.
                    If Not IsInCommaList(drvLine("ManifestNumber").ToString, drvRowView("ManifestNumber").ToString) Then
                        If drvLine("ManifestNumber").ToString <> "" Then drvLine("ManifestNumber") = drvLine("ManifestNumber").ToString & ", "
                        drvLine("ManifestNumber") &= drvRowView("ManifestNumber").ToString
                    End If
                End If
                'Build Current Fleet List
                If dtvConsLines.Table.Columns.Contains("CurrentFleet") Then
                    If Not IsInCommaList(drvLine("CurrentFleet").ToString, drvRowView("CurrentFleet").ToString) Then
                        If drvLine("CurrentFleet").ToString <> "" Then drvLine("CurrentFleet") = drvLine("CurrentFleet").ToString & ", "
                        drvLine("CurrentFleet") &= drvRowView("CurrentFleet").ToString
                    End If
                End If
                'Find latest Scan Date + Area name
                If dtvConsLines.Table.Columns.Contains("ScanDate") AndAlso dtvConsLines.Table.Columns.Contains("ItemArea") Then
                    ' ScanDate and ItemArea move together, so the line shows the area of the most
                    ' recent scan. Rows without a scan date never replace one, and a line with no
                    ' date takes the first dated row.
                    If Not IsDBNull(drvRowView("ScanDate")) Then
                        If IsDBNull(drvLine("ScanDate")) OrElse drvLine("ScanDate") < drvRowView("ScanDate") Then
                            drvLine("ScanDate") = drvRowView("ScanDate")
                            drvLine("ItemArea") = drvRowView("ItemArea")
                        End If
                    End If
                End If

                'Work out status: StatusID
                If dtvConsLines.Table.Columns.Contains("StatusID") Then
                    ' Without grouping, lStatus starts at 0, so the first row sets it and sStatus
                    ' is taken from the line's own LineStatus or StatusDesc text. Any later row
                    ' with another StatusID sets -1 and blanks sStatus, and -1 then persists.
                    ' Example: StatusIDs 5, 5, 7 end as -1 with an empty description. With
                    ' grouping, every row matches, so this branch only reloads the same values
                    ' while sStatus is blank.
                    If lStatus = 0 Or (bGroupByWhseStatus And sStatus = "") Then
                        lStatus = drvRowView("StatusID")
                        If drvLine.DataView.Table.Columns.Contains("LineStatus") Then
                            sStatus = drvLine("LineStatus")
                        ElseIf drvLine.DataView.Table.Columns.Contains("StatusDesc") Then
                            sStatus = drvLine("StatusDesc")
                        End If
                    Else
                        If Not bGroupByWhseStatus AndAlso lStatus <> drvRowView("StatusID") Then
                            lStatus = -1
                            sStatus = ""
                        End If
                    End If
                End If

                'Find biggest Width/Length/Height
                If drvLine.DataView.Table.Columns.Contains("Width") Then
                    If Not IsDBNull(drvRowView("Width")) Then
                        If IsDBNull(drvLine("Width")) OrElse drvRowView("Width") > drvLine("Width") Then
                            drvLine("Width") = drvRowView("Width")
                        End If
                    End If
                End If
                If drvLine.DataView.Table.Columns.Contains("Length") Then
                    If Not IsDBNull(drvRowView("Length")) Then
                        If IsDBNull(drvLine("Length")) OrElse drvRowView("Length") > drvLine("Length") Then
                            drvLine("Length") = drvRowView("Length")
                        End If
                    End If
                End If
                If drvLine.DataView.Table.Columns.Contains("Height") Then
                    If Not IsDBNull(drvRowView("Height")) Then
                        If IsDBNull(drvLine("Height")) OrElse drvRowView("Height") > drvLine("Height") Then
                            drvLine("Height") = drvRowView("Height")
                        End If
                    End If
                End If

                'Build list of container numbers
                If dtvConsLines.Table.Columns.Contains("ContainerNo") Then
                    If Not IsInCommaList(drvLine("ContainerNo").ToString, drvRowView("ContainerNo").ToString) Then
                        If drvLine("ContainerNo").ToString <> "" Then drvLine("ContainerNo") = drvLine("ContainerNo").ToString & ", "
                        drvLine("ContainerNo") &= drvRowView("ContainerNo").ToString
                    End If
                End If
                'Build list of Fleet numbers
                If dtvConsLines.Table.Columns.Contains("FleetNo") Then
                    If Not IsInCommaList(drvLine("FleetNo").ToString, drvRowView("FleetNo").ToString) Then
                        If drvLine("FleetNo").ToString <> "" Then drvLine("FleetNo") = drvLine("FleetNo").ToString & ", "
                        drvLine("FleetNo") &= drvRowView("FleetNo").ToString
                    End If
                End If

            Next iCount

            'Update Aggregate Fields on line and make sure that line is Visible
            drvLine("Deleted") = YesNoType.No
            ' This also runs when no row matched, so an empty run writes zero totals to drvLine.
            If drvLine.DataView.Table.Columns.Contains("Items") Then
                drvLine("Items") = decItems
                drvLine("Pallets") = decPallets
                drvLine("Weight") = decWeight
                drvLine("Cubic") = decCubic
            End If
            If drvLine.DataView.Table.Columns.Contains("PalletSpaces") Then drvLine("PalletSpaces") = decPalletSpace
            ' sStatus is empty when the rows had mixed statuses, so the description is cleared in
            ' that case.
            If drvLine.DataView.Table.Columns.Contains("LineStatus") Then
                drvLine("LineStatus") = sStatus
            ElseIf drvLine.DataView.Table.Columns.Contains("StatusDesc") Then
                drvLine("StatusDesc") = sStatus
            End If
            ' StatusID receives -1 for mixed statuses, otherwise the shared status.
            If dtvConsLines.Table.Columns.Contains("StatusID") Then drvLine("StatusID") = lStatus

            ' Lines with a non-zero TransportPackageID keep their existing ratio. The text is
            ' available items plus pallets over TotalItems plus TotalPallets; because & binds
            ' looser than +, the right side is added first. Example: 3 items and 1 pallet against
            ' totals 5 and 2 give "4/7".
            If drvLine.DataView.Table.Columns.Contains("ItemsAvailVsTotal") AndAlso (Not drvLine.Row.Table.Columns.Contains("TransportPackageID") OrElse Val(drvLine("TransportPackageID").ToString) = 0) Then
                drvLine("ItemsAvailVsTotal") = CDbl(decItems + decPallets) & "/" & CDbl(drvLine("TotalItems")) + CDbl(drvLine("TotalPallets"))
            End If

        Catch ex As Exception
            ' Failures are reported, not rethrown, and any fields already written to drvLine or
            ' Table0 stay as they are.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub

    ' True when sValue is empty or equals one whole entry of the ", " separated list.
    Private Shared Function IsInCommaList(ByVal sList As String, ByVal sValue As String) As Boolean
        If sValue = "" Then Return True
        ' Splitting uses the exact two-character separator ", ", so text written as "A,B" counts
        ' as one entry, and the match is case-sensitive.
        Return Array.IndexOf(sList.Split(New String() {", "}, StringSplitOptions.None), sValue) >= 0
    End Function

    ''' <summary>
    ''' Recomputes Cubic, Items, Pallets and Weight on each parent consignment row from the item
    ''' rows in dtvItems with the same ConsignmentID. dtvItems.RowFilter is replaced for each
    ''' consignment and still holds the last one's filter on return, so a caller relying on an
    ''' earlier filter must set it again.
    ''' </summary>
    Public Shared Sub UpdateConsignmentTotals(ByVal lstParentRows As List(Of DataRow), ByVal dtvItems As DataView, ByVal typConnection As IConnectionVars)
        Dim lConsignmentID As Long
        Dim dtrRow As DataRow
        Dim decCubic As Decimal
        Dim decWeight As Decimal
        Dim decItems As Decimal
        Dim decPallets As Decimal
        Dim drvRowView As DataRowView

        Try
            'Step through the filtered list parent lines (consignments)
            'Update details within ITEM rows (using supplied subfilter).
            For Each dtrRow In lstParentRows
                ' Fields of a row in the Deleted state cannot be read, so such rows are skipped;
                ' rows with a ConsignmentID of 0 or less are left unchanged as well.
                If dtrRow.RowState <> DataRowState.Deleted Then
                    lConsignmentID = dtrRow("ConsignmentID")
                    If lConsignmentID > 0 Then
                        dtvItems.RowFilter = "ConsignmentID = " & lConsignmentID
                        ' Sums restart for each parent, so one consignment's items never carry
                        ' into the next.
                        decCubic = 0
                        decItems = 0
                        decPallets = 0
                        decWeight = 0
                        For Each drvRowView In dtvItems
                            decCubic += gcmlFunction.GetValue(drvRowView("Cubic").ToString, 6)
                            decItems += gcmlFunction.GetValue(drvRowView("Items").ToString, 6)
                            decPallets += gcmlFunction.GetValue(drvRowView("Pallets").ToString, 6)
                            decWeight += gcmlFunction.GetValue(drvRowView("Weight").ToString, 6)
                        Next
                        'Add results to the PARENT row.
                        dtrRow("Cubic") = decCubic
                        dtrRow("Items") = decItems
                        dtrRow("Pallets") = decPallets
                        dtrRow("Weight") = decWeight
                        ' The ratio is written only when both total columns exist, and there is no
                        ' TransportPackageID check here. Example: 10 items and 2 pallets against
                        ' totals 12 and 3 give "12/15".
                        If dtrRow.Table.Columns.Contains("TotalItems") AndAlso dtrRow.Table.Columns.Contains("TotalPallets") Then
                            dtrRow("ItemsAvailVsTotal") = CDbl(decItems + decPallets) & "/" & CDbl(dtrRow("TotalItems")) + CDbl(dtrRow("TotalPallets"))
                        End If
                    End If
                End If
            Next dtrRow

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub

    Public Shared Function GetManifestPalletDetail(ByVal typConnection As IConnectionVars) As List(Of cls_ManifestPalletDetail)

        Dim lstPallets As New List(Of cls_ManifestPalletDetail)
        Return lstPallets

    End Function

    ''' <summary>
    ''' Returns the highest OrderPosition among the manifest's lines, or 0 when it has none or the
    ''' query fails.
    ''' </summary>
    Public Shared Function GetManifestMaxOrderNo(ByVal lManifestID As Long, ByVal typConnection As IConnectionVars) As Integer
        Dim sSQLStatement As String
        Dim dtsData As DataSet
        Dim iOrderPosition As Integer = 0

        Try
            sSQLStatement = ""

            sSQLStatement = "SELECT TOP 1 OrderPosition FROM TMS_ManifestLine WHERE ManifestID = " & lManifestID
            sSQLStatement &= " ORDER BY OrderPosition DESC "

            dtsData = typConnection.dbcConnector.GetDataSet(sSQLStatement)

            ' Only a non-empty result is read; an Invalid result is reported through the handler,
            ' and any other result leaves 0.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Invalid
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                Case TrueFalseErrorType.False

                    iOrderPosition = dtsData.Tables(0).Rows.Item(0).Item("OrderPosition")

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return iOrderPosition

    End Function

    ''' <summary>
    ''' Unlinks the consignment's sales order from its bulk pick slip and marks that slip as needing
    ''' printing, in one batch. Returns the connector's result, or False after an exception.
    ''' </summary>
    Public Shared Function ClearBulkSlipFromConsignment(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim sSql As String

        Try
            sSql = ""

            ' This update finds the slip through SalesOrder.BulkPickSlipID, so it must run before
            ' the second statement zeroes that column; otherwise no slip would be matched.
            sSql &= "UPDATE SalesOrderBulkSlip SET PrintNeededFlag = " & YesNoType.Yes
            sSql &= " FROM TMS_Consignment "
            sSql &= " INNER JOIN SalesOrder ON TMS_Consignment.CustomerOrderID = SalesOrder.ID "
            sSql &= " INNER JOIN SalesOrderBulkSlip ON SalesOrder.BulkPickSlipID = SalesOrderBulkSlip.ID"
            sSql &= " WHERE TMS_Consignment.ID = " & lConsignmentID & vbNewLine & vbNewLine

            sSql &= "UPDATE SalesOrder SET BulkPickSlipID = 0 "
            sSql &= " FROM SalesOrder "
            sSql &= " INNER JOIN TMS_Consignment ON TMS_Consignment.CustomerOrderID = SalesOrder.ID "
            sSql &= " WHERE TMS_Consignment.ID = " & lConsignmentID

            Return typConnection.dbcConnector.ExecSQL(sSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Links the consignment's sales order to the newest bulk slip (highest ID) recorded for
    ''' lManifestID. This happens only when the order's OperationalStatusID equals the value read
    ''' for the SALES_ORDER_PHYSICAL_STATUS parameter.
    ''' </summary>
    Shared Function SetSaleOrderBulkSlipIDFromManifest(ByVal lConsignmentID As Long, ByVal lManifestID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim sSql As String

        Try
            sSql = ""
            sSql = "UPDATE SalesOrder SET BulkPickSlipID = PickSlip.ID "
            sSql &= " FROM SalesOrder "
            sSql &= " INNER JOIN TMS_Consignment ON TMS_Consignment.CustomerOrderID = SalesOrder.ID "
            ' The subquery yields at most one row, and ON 1 = 1 attaches it to every candidate
            ' order. With the IS NOT NULL test below, a manifest with no slip updates nothing and
            ' leaves any existing link untouched.
            sSql &= " LEFT JOIN (SELECT TOP 1 ID FROM SalesOrderBulkSlip WHERE ManifestID = " & lManifestID & " ORDER BY ID DESC) AS PickSlip ON 1 = 1 "
            sSql &= " WHERE TMS_Consignment.ID = " & lConsignmentID
            sSql &= " AND SalesOrder.OperationalStatusID = " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 3, ReturnTypes.NumField1, False)
            sSql &= " AND PickSlip.ID IS NOT NULL "

            Return typConnection.dbcConnector.ExecTransaction(sSql)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Stores the inverse of iValue: 1 writes 0 to IsDriverToldStartTime, and any other value,
    ''' including 0, writes 1.
    ''' </summary>
    Public Shared Sub UpdateDriverTold(ByVal lManifestID As Long, ByVal iValue As Integer, ByVal typConnection As IConnectionVars)

        Try
            Dim sSQLStatement As String = ""

            sSQLStatement = " UPDATE TMS_Manifest "
            sSQLStatement &= " SET IsDriverToldStartTime = " & IIf(iValue = 1, 0, 1)
            sSQLStatement &= " WHERE ID = " & lManifestID

            ' A False from ExecSQL is reported with the connector's stored exception; nothing is
            ' returned, so the caller cannot tell success from failure.
            If typConnection.dbcConnector.ExecSQL(sSQLStatement) = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub


    ''' <summary>
    ''' Yes sets PrintedFlag and adds 1 to PrintCount, so 2 becomes 3. No writes No's value to
    ''' PrintedFlag and resets PrintCount to 0, so the count runs from the last reset.
    ''' </summary>
    Public Shared Sub UpdatePrintedFlag(ByVal lManifestID As Long, ByVal ynPrinted As LANTAVIA.Enums.YesNoType, ByVal typConnection As IConnectionVars)

        Try
            Dim sSQLStatement As String = ""

            sSQLStatement = " UPDATE TMS_Manifest "
            sSQLStatement &= " SET PrintedFlag = " & CInt(ynPrinted)
            If ynPrinted = YesNoType.Yes Then
                sSQLStatement &= " , PrintCount = PrintCount + 1 "
            Else
                sSQLStatement &= " , PrintCount = 0 "
            End If
            sSQLStatement &= " WHERE ID = " & lManifestID

            If typConnection.dbcConnector.ExecSQL(sSQLStatement) = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>Will update picklistprintcount to 0 or add 1 depend on value passed.</summary>
    ''' <param name="lManifestID">ID of manifest record to be updated.</param>
    ''' <param name="ynPrinted">Yes will add 1, No will set to 0</param>
    ''' <param name="typConnection">Connection variables.</param>
    Public Shared Sub UpdatePickListPrintCount(ByVal lManifestID As Long, ByVal ynPrinted As LANTAVIA.Enums.YesNoType, ByVal typConnection As IConnectionVars)

        Try
            Dim sSQLStatement As String = ""

            sSQLStatement = " UPDATE TMS_Manifest "
            sSQLStatement &= " SET "
            ' Only PickListPrintCount changes here; PrintedFlag and PrintCount are left to
            ' UpdatePrintedFlag.
            If ynPrinted = YesNoType.Yes Then
                sSQLStatement &= " PickListPrintCount = PickListPrintCount + 1 "
            Else
                sSQLStatement &= " PickListPrintCount = 0 "
            End If
            sSQLStatement &= " WHERE ID = " & lManifestID

            ' As in the other update helpers, a failure goes to the handler and is not returned to
            ' the caller.
            If typConnection.dbcConnector.ExecSQL(sSQLStatement) = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub


End Class
