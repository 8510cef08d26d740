' Checks that every product in one principal's stock snapshot has the setup data that storage
' charging needs, then works out pallet counts on the detail lines and rolls them up into summary
' rows. Each Validate function queries the snapshot's products that lack a value, lists them
' through ShowErrorMessage and returns False; it returns True only when the query finds none.
' PopulateBinUsageDetailPalletQty resolves the pallet unit into the shared _lPalletUOMID and
' writes CalcPallets and DespatchPallets onto the detail rows, which SummariseBinUsageDetails then
' sums, so it must run after that update. A charge date whose Year is 1 means no charge-date
' filter, and only then is the per-principal totals row inserted; _bAbort is checked between steps
' to stop early.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports CommonLibrary

Partial Public Class clsStockSnapshot
    ''' <summary>
    ''' Shared by every instance: 0 means the pallet unit has not been resolved yet, and once
    ''' PopulateBinUsageDetailPalletQty sets it the value is reused for the rest of the process.
    ''' </summary>
    Public Shared _lPalletUOMID As Long
    ''' <summary>
    ''' Flags products whose alternative-UOM record for their storage unit is missing or has a zero
    ''' Volume or ConversionQty; through the LEFT JOIN and ISNULL, a product with no ProdAltUOM row
    ''' at all also fails. A query error returns False without showing a message.
    ''' </summary>
    Private Function ValidateCubicEntered(ByVal lStockSnapshotID As Long, ByVal typPrincipal As cls_WMS_Principal _
     , ByVal typConnection As IConnectionVars) As Boolean
        Try

            Dim strSQL As String = ""

            strSQL = "SELECT Product.ID, Product.Code, Product.LongDescription " + vbNewLine
            strSQL &= " FROM WMS_StockSnapshotDetail " + vbNewLine
            strSQL &= " INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " + vbNewLine
            strSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID AND ProdAltUOM.UOMID = Product.Storage_UOMID " + vbNewLine
            strSQL &= " WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & lStockSnapshotID
            strSQL &= " AND WMS_StockSnapshotDetail.PrincipalID = " & typPrincipal.ID
            strSQL &= " AND (ISNULL(ProdAltUOM.Volume, 0) = 0 OR ISNULL(ProdAltUOM.ConversionQty, 0) = 0) "
            ' Grouping collapses several detail lines of the same product, for example in
            ' different bins, into a single listed entry.
            strSQL &= " GROUP BY Product.ID, Product.Code, Product.LongDescription " + vbNewLine

            Dim dstProducts As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstProducts)
                Case TrueFalseErrorType.No
                    Dim strProducts As String = ""
                    For Each drwCurrent As DataRow In dstProducts.Tables(0).Rows
                        strProducts &= "    " & drwCurrent("Code").ToString & " - " & drwCurrent("LongDescription") & ", " & vbNewLine
                    Next
                    ' Every entry ends with ", " plus vbNewLine (CR LF), which is four characters,
                    ' so only the last entry loses its separator: "    A1 - Widget, " followed by
                    ' CR LF becomes "    A1 - Widget".
                    strProducts = Left(strProducts, strProducts.Length - 4)
                    RaiseEvent ShowErrorMessage(Me, New ShowErrorMessageArgs("clsStockSnapshot_4", New String() {strProducts, typPrincipal.Customer.DebtorNo})) 'Following product(s) have missing m3 (volume) number in the Product UOM screen for principal no. [1].Please fill in the required information here Products>Product Maintenance>UOM
                    Return False
                ' An empty result falls through to Return True, meaning every product passed.
                Case TrueFalseErrorType.Yes
                Case TrueFalseErrorType.Error
                    Return False
            End Select
            Return True
        Catch ex As Exception
            ' After the handler reports the exception, control reaches the final Return False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Like ValidateCubicEntered but checks only ConversionQty. When the
    ''' CHARGE_PALLET_SPACES_BY_DIMENSIONS preference is Yes, products stored in one particular unit
    ''' are checked against the pallet unit instead of their own storage unit.
    ''' </summary>
    Private Function ValidateStorageConversionEntered(ByVal lStockSnapshotID As Long, ByVal typPrincipal As cls_WMS_Principal _
             , ByVal typConnection As IConnectionVars, ByVal typStoragePrefs As clsDefaultValueVar) As Boolean
        Try

            Dim strSQL As String = ""

            strSQL = "SELECT Product.ID, Product.Code, Product.LongDescription " + vbNewLine
            strSQL &= " FROM WMS_StockSnapshotDetail " + vbNewLine
            strSQL &= " INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " + vbNewLine
            Dim lTypeID As Long
            Dim lDefaultStorageUOM As Long
            If typStoragePrefs.GetValue_DefaultValue("CHARGE_PALLET_SPACES_BY_DIMENSIONS") = clsYesNoVar.Yes(typConnection) Then
                ' Nested lookup: the inner GetID finds the UOM_TYPE entry for 10, and the outer
                ' GetID finds the UNIT_OF_MEASURE entry linked to it; the next line does the same
                ' with 1 for the pallet unit.
                lTypeID = clsParamVar.GetID(typConnection, "UNIT_OF_MEASURE", clsParamVar.GetID(typConnection, "UOM_TYPE", 10, ReturnTypes.NumField1, False), ReturnTypes.NumField1, False)
                lDefaultStorageUOM = clsParamVar.GetID(typConnection, "UNIT_OF_MEASURE", clsParamVar.GetID(typConnection, "UOM_TYPE", 1, ReturnTypes.NumField1, False), ReturnTypes.NumField1, False) '1 PALLET
                ' If Product.Storage_UOMID equals lTypeID, the join uses lDefaultStorageUOM, so
                ' that product must have a pallet conversion; any other storage unit is checked as
                ' it stands.
                strSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID AND ProdAltUOM.UOMID = " & _
                                            "CASE WHEN Product.Storage_UOMID = " & lTypeID & " THEN " & lDefaultStorageUOM & " ELSE Product.Storage_UOMID END" & vbNewLine
            Else
                ' Without the preference, every product is checked against its own storage unit,
                ' and volume is not required here.
                strSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID And ProdAltUOM.UOMID = Product.Storage_UOMID " + vbNewLine
            End If
            strSQL &= " WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & lStockSnapshotID
            strSQL &= " And WMS_StockSnapshotDetail.PrincipalID = " & typPrincipal.ID
            strSQL &= " And ISNULL(ProdAltUOM.ConversionQty, 0) = 0 "
            strSQL &= " GROUP BY Product.ID, Product.Code, Product.LongDescription " + vbNewLine

            Dim dstProducts As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstProducts)
                Case TrueFalseErrorType.No
                    Dim strProducts As String = ""
                    For Each drwCurrent As DataRow In dstProducts.Tables(0).Rows
                        strProducts &= "    " & drwCurrent("Code").ToString & " - " & drwCurrent("LongDescription") & ", " & vbNewLine
                    Next
                    ' Removes the trailing ", " plus CR LF from the final entry, as in
                    ' ValidateCubicEntered.
                    strProducts = Left(strProducts, strProducts.Length - 4)
                    RaiseEvent ShowErrorMessage(Me, New ShowErrorMessageArgs("clsStockSnapshot_5", New String() {strProducts, typPrincipal.Customer.DebtorNo})) 'Following product(s) have missing conversion default to pallets number in the Product UOM screen for principal no. [1].Please fill in the required information here Products>Product Maintenance>UOM
                    Return False
                Case TrueFalseErrorType.Yes
                Case TrueFalseErrorType.Error
                    Return False
            End Select
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Fails on products whose PalletTypeID is 0. Unlike the other two checks, the list is capped
    ''' at ten names.
    ''' </summary>
    Private Function ValidatePalletTypesEntered(ByVal lStockSnapshotID As Long, ByVal typPrincipal As cls_WMS_Principal _
            , ByVal typConnection As IConnectionVars, ByVal typStoragePrefs As clsDefaultValueVar) As Boolean
        Try

            Dim strSQL As String = ""

            ' Fetches 11 rows; the loop below lists at most 10 and appends "..." when an
            ' eleventh came back.
            strSQL = "SELECT TOP 11 Product.ID, Product.Code, Product.LongDescription " + vbNewLine
            strSQL &= " FROM WMS_StockSnapshotDetail " + vbNewLine
            strSQL &= " INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " + vbNewLine
            strSQL &= " WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & lStockSnapshotID
            strSQL &= " AND WMS_StockSnapshotDetail.PrincipalID = " & typPrincipal.ID
            strSQL &= " AND Product.PalletTypeID = 0" + vbNewLine
            strSQL &= " GROUP BY Product.ID, Product.Code, Product.LongDescription " + vbNewLine

            Dim dstProducts As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstProducts)
                Case TrueFalseErrorType.No
                    Dim strProducts As String = ""
                    Dim iRecs As Integer = 0
                    For Each drwCurrent As DataRow In dstProducts.Tables(0).Rows
                        iRecs += 1
                        ' Entries here end with vbNewLine only, with no comma separator.
                        strProducts &= "    " & drwCurrent("Code").ToString & " - " & drwCurrent("LongDescription") & vbNewLine
                        ' With exactly ten rows, Count > 10 is false, so all ten are listed with
                        ' no "..."; with eleven, the tenth pass appends "..." and leaves the loop.
                        If iRecs >= 10 AndAlso dstProducts.Tables(0).Rows.Count > 10 Then
                            strProducts &= "..." & vbNewLine
                            Exit For
                        End If
                    Next
                    ' Drops the final CR LF, which ends either the last product or the "..."
                    ' marker.
                    strProducts = Left(strProducts, strProducts.Length - 2)
                    RaiseEvent ShowErrorMessage(Me, New ShowErrorMessageArgs("clsStockSnapshot_9", New String() {strProducts, typPrincipal.Customer.DebtorNo})) 'Following product(s) have missing pallet type in the Product Soft Fields screen for principal no. [1].Please fill in the required information here Products>Product Soft Fields
                    Return False
                Case TrueFalseErrorType.Yes
                Case TrueFalseErrorType.Error
                    Return False
            End Select
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Lists products that lack a pallet conversion and marks the result False, but still updates
    ''' the pallet columns for the products that do have one. The result is True only when nothing
    ''' was missing and the update succeeded.
    ''' </summary>
    Private Function PopulateBinUsageDetailPalletQty(ByVal lStockSnapshotID As Long, ByVal typPrincipal As cls_WMS_Principal _
     , ByVal typConnection As IConnectionVars, ByVal dteChargeDate As DateTime) As Boolean
        Dim bResult As Boolean = True
        Try
            Dim strSQL As String = ""
            ' The lookup runs only while the shared value is still 0, so normally just on the
            ' first call in the process.
            If _lPalletUOMID = 0 Then
                Dim lTypeID As Long = clsParamVar.GetID(typConnection, "UOM_TYPE", 1, ReturnTypes.NumField1, False) '1 PALLET
                ' Finds the UNIT_OF_MEASURE entry linked to the pallet UOM_TYPE found on the
                ' previous line.
                _lPalletUOMID = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", SearchParam_Types.ID, lTypeID, SearchParam_SortByTypes.ID)
                ' If the unit cannot be resolved, the field stays 0, so the next call tries again,
                ' and this call returns before any update is made.
                If _lPalletUOMID = 0 Then
                    RaiseEvent ShowErrorMessage(Me, New ShowErrorMessageArgs("clsStockSnapshot_2", New String() {typPrincipal.Customer.DebtorNo})) ' Unable to load retrieve unit name 'PALLET' from parameters for Principal no. [1]
                    Return False
                End If
            End If

            strSQL = "SELECT Product.ID, Product.Code, Product.LongDescription " + vbNewLine
            strSQL &= " FROM WMS_StockSnapshotDetail " + vbNewLine
            strSQL &= " INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " + vbNewLine
            strSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID And ProdAltUOM.UOMID = " & _lPalletUOMID & vbNewLine
            strSQL &= " WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & lStockSnapshotID
            strSQL &= " And WMS_StockSnapshotDetail.PrincipalID = " & typPrincipal.ID
            strSQL &= " And ISNULL(ProdAltUOM.ConversionQty, 0) = 0 "
            strSQL &= " GROUP BY Product.ID, Product.Code, Product.LongDescription " + vbNewLine

            Dim dstProducts As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstProducts)
                Case TrueFalseErrorType.No
                    Dim strProducts As String = ""
                    Dim iCount As Integer
                    For iCount = 0 To dstProducts.Tables(0).Rows.Count - 1
                        With dstProducts.Tables(0).Rows(iCount)
                            strProducts &= "    " & .Item("Code").ToString & " - " & .Item("LongDescription") & ", " & vbNewLine
                        End With
                    Next
                    strProducts = Left(strProducts, strProducts.Length - 4)
                    RaiseEvent ShowErrorMessage(Me, New ShowErrorMessageArgs("clsStockSnapshot_6", New String() {strProducts, typPrincipal.Customer.DebtorNo})) ' Conversion records have not been defined for the following products,said products will not be calculated in the report
                    bResult = False
                Case TrueFalseErrorType.Yes
                Case TrueFalseErrorType.Error
                    ' On a query error the connector's exception is reported, but bResult stays
                    ' True and the update below still runs.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
            ' Checked before writing, so an abort leaves the detail rows unchanged.
            If _bAbort Then Return False
            strSQL = " UPDATE WMS_StockSnapshotDetail"
            ' A zero or NULL conversion gives 0 instead of dividing; otherwise the value is the
            ' quantity over units per pallet to two decimals, for example SOHQty 250 with
            ' ConversionQty 40 gives 6.25.
            strSQL &= vbTab & "SET CalcPallets = CASE WHEN ISNULL(ProdAltUOM.ConversionQty, 0) = 0 THEN "
            strSQL &= vbTab & vbTab & "0 "
            strSQL &= vbTab & "ELSE "
            strSQL &= vbTab & vbTab & "ROUND(WMS_StockSnapshotDetail.SOHQty / ConversionQty,2) "
            strSQL &= vbTab & "END "
            strSQL &= "  , DespatchPallets = CASE WHEN ISNULL(ProdAltUOM.ConversionQty, 0) = 0  THEN "
            strSQL &= vbTab & vbTab & "0 "
            strSQL &= vbTab & "ELSE "
            strSQL &= vbTab & vbTab & "ROUND(WMS_StockSnapshotDetail.DespatchSOHQty / ConversionQty,2) "
            strSQL &= vbTab & "END "
            strSQL &= " FROM "
            strSQL &= vbTab & "WMS_StockSnapshotDetail"
            strSQL &= vbTab & "INNER JOIN ProdAltUOM ON ProdAltUOM.ProductID = WMS_StockSnapshotDetail.ProductID "
            strSQL &= "  And ProdAltUOM.UOMID =" & _lPalletUOMID
            strSQL &= " WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & lStockSnapshotID
            strSQL &= " And WMS_StockSnapshotDetail.PrincipalID = " & typPrincipal.ID
            ' A Year of 1 is the DateTime default, meaning no charge date was given, so lines on
            ' every charge date of the snapshot are updated.
            If dteChargeDate.Year > 1 Then
                strSQL += " AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
            End If
            ' The update runs even when some products lack a pallet conversion. Their lines are
            ' not recalculated, and the method still returns False.
            Dim bUpdated As Boolean = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' Keeps any False from the missing-conversion check even when the update succeeds.
            bResult = bResult AndAlso bUpdated
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Inserts one summary row per bin location for the principal, counting only lines past their
    ''' free storage period. It then adds a row of DG and non-DG pallet totals when no charge date
    ''' was given. It reads the CalcPallets and DespatchPallets values written by
    ''' PopulateBinUsageDetailPalletQty.
    ''' </summary>
    Private Function SummariseBinUsageDetails(ByVal lStockSnapshotID As Long, ByVal typPrincipal As cls_WMS_Principal, ByVal dteEffectiveDate As DateTime _
     , ByVal typConnection As IConnectionVars, ByVal dteChargeDate As Date) As Boolean
        Dim bResult As Boolean
        Try

            Dim strSQL As String = ""

            strSQL = "INSERT INTO WMS_StockSnapshotSummary (StockSnapshotID, BinLocationID, SOHQuantity, Pallets,"
            strSQL &= " ChargePallets, DespPallets, DespChargePallets, DGStorageFlag, PrincipalID, ChargeDate)"
            strSQL &= " SELECT "
            strSQL &= vbTab & lStockSnapshotID & " AS StockSnapshotID"
            strSQL &= vbTab & ", BinLocationID"
            strSQL &= vbTab & ", SUM(SOHQty)"
            strSQL &= vbTab & ", SUM(CalcPallets)"
            ' Rounds the pallet sum up to a whole pallet: 3.25 is greater than ROUND(3.25,0) = 3,
            ' so the result is ROUND(4.25,0) = 4; 3.6 is not greater than 4, so it stays 4; 3.00
            ' stays 3.
            strSQL &= vbTab & ", CASE WHEN ROUND(SUM(CalcPallets),2) > ROUND(SUM(CalcPallets),0) THEN"
            strSQL &= vbTab & vbTab & "ROUND(SUM(CalcPallets) + 1,0)"
            strSQL &= vbTab & "ELSE"
            strSQL &= vbTab & vbTab & "ROUND(SUM(CalcPallets),0)"
            strSQL &= vbTab & "END AS ChargePallets"
            strSQL &= "   , SUM(DespatchPallets)"
            strSQL &= vbTab & ", CASE WHEN ROUND(SUM(DespatchPallets),2) > ROUND(SUM(DespatchPallets),0) THEN"
            strSQL &= vbTab & vbTab & "ROUND(SUM(DespatchPallets) + 1,0)"
            strSQL &= vbTab & "ELSE"
            strSQL &= vbTab & vbTab & "ROUND(SUM(DespatchPallets),0)"
            strSQL &= vbTab & "END AS DespatchPallets"
            ' A bin is marked DG when the DGFlag values of its lines sum above 0, so a single
            ' flagged line flags the whole bin.
            strSQL &= vbTab & ", CASE WHEN SUM(DGFlag) > 0 THEN "
            strSQL &= vbTab & vbTab & "1"
            strSQL &= vbTab & "ELSE"
            strSQL &= vbTab & vbTab & "0"
            strSQL &= vbTab & "END AS DGFlag"
            strSQL &= "   , WMS_StockSnapshotDetail.PrincipalID "
            strSQL &= "   , " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
            strSQL &= vbTab & "FROM WMS_StockSnapshotDetail"
            strSQL &= "       INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " + vbNewLine
            strSQL &= vbTab & "WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & lStockSnapshotID
            ' A line is charged when it has no receipt date, its product has no free days, or
            ' receipt plus FreeStorageDays is before the effective date. With receipt on day 1 and
            ' 7 free days the sum is day 8, so the line is excluded on day 8 and included from day
            ' 9.
            strSQL &= "       And (WMS_StockSnapshotDetail.ReceiptDate Is NULL Or Product.FreeStorageDays = 0 "
            strSQL &= "       Or DATEADD(dd, Product.FreeStorageDays, WMS_StockSnapshotDetail.ReceiptDate) < " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate.Date) & ")" + vbNewLine
            strSQL &= "   And WMS_StockSnapshotDetail.PrincipalID = " & typPrincipal.ID
            If dteChargeDate.Year > 1 Then
                strSQL += "   AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
            End If
            ' Grouping by bin gives one summary row per bin location for this principal.
            strSQL &= vbTab & "GROUP BY BinLocationID, WMS_StockSnapshotDetail.PrincipalID "
            bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' The abort check comes after the first insert, so the summary rows may already be
            ' written when False is returned.
            If _bAbort Then Return False

            ' The totals row is written only when no charge date was given.
            If dteChargeDate.Year = 1 Then

                ' The DG and non-DG subtotals come from the summary rows just inserted. The FULL
                ' JOIN keeps the totals when only one kind exists, and ISNULL turns the missing
                ' side into 0. If neither kind exists, the join yields no row and nothing is
                ' inserted.
                strSQL = "INSERT INTO WMS_StockSnapshotPrincipal(StockSnapshotID, PrincipalID, TotalDGPalletsCalc, TotalDGPalletsActual, TotalNonDGPalletsCalc, TotalNonDGPalletsActual, GeneratedDate) " + vbNewLine
                strSQL &= "SELECT " & lStockSnapshotID & " AS StockSnapshotID, " & typPrincipal.ID & " AS PrincipalID" + vbNewLine
                strSQL &= " , ISNULL(DGLines.ChargePallets, 0) AS TotalDGPalletsCalc, ISNULL(DGLines.Pallets, 0) AS TotalDGPalletsActual" + vbNewLine
                strSQL &= " , ISNULL(NonDGLines.ChargePallets, 0) AS TotalNonDGPalletsCalc, ISNULL(NonDGLines.Pallets, 0) AS TotalNonDGPalletsActual, GetDate() AS GeneratedDate " + vbNewLine
                strSQL &= " FROM "
                strSQL &= "(SELECT SUM(ChargePallets) AS ChargePallets, SUM(Pallets) AS Pallets, StockSnapshotID " + vbNewLine
                strSQL &= " FROM " + vbNewLine
                strSQL &= " WMS_StockSnapshotSummary " + vbNewLine
                strSQL &= " WHERE StockSnapshotID = " & lStockSnapshotID & vbNewLine
                strSQL &= " And PrincipalID = " & typPrincipal.ID & vbNewLine
                strSQL &= " And DGStorageFlag = 1 " + vbNewLine
                strSQL &= " GROUP BY StockSnapshotID " + vbNewLine
                strSQL &= " ) AS DGLines " + vbNewLine
                strSQL &= " FULL JOIN " + vbNewLine
                strSQL &= " (" + vbNewLine
                strSQL &= " SELECT SUM(ChargePallets) AS ChargePallets, SUM(Pallets) AS Pallets, StockSnapshotID " + vbNewLine
                strSQL &= " FROM " + vbNewLine
                strSQL &= " WMS_StockSnapshotSummary " + vbNewLine
                strSQL &= " WHERE StockSnapshotID = " & lStockSnapshotID & vbNewLine
                strSQL &= " And PrincipalID = " & typPrincipal.ID & vbNewLine
                strSQL &= " And DGStorageFlag = 0 " + vbNewLine
                strSQL &= " GROUP BY StockSnapshotID " + vbNewLine
                strSQL &= " ) AS NonDGLines ON NonDGLines.StockSnapshotID = DGLines.StockSnapshotID  " + vbNewLine

                ' The totals insert runs only if the summary insert succeeded.
                If bResult = True Then
                    bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If
            End If
        Catch ex As Exception
            ' bResult keeps whatever it last held, which is False if the exception came before the
            ' first insert returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Inserts one summary row per bin class with the quantity on hand and the number of distinct
    ''' bins used, applying the same free-storage and charge-date filters as
    ''' SummariseBinUsageDetails. The pallet columns are not filled here.
    ''' </summary>
    Private Function SummariseBinClassUsageDetails(ByVal lStockSnapshotID As Long, ByVal typPrincipal As cls_WMS_Principal, ByVal dteEffectiveDate As DateTime _
     , ByVal typConnection As IConnectionVars, ByVal dteChargeDate As Date) As Boolean
        Dim bResult As Boolean
        Try

            Dim strSQL As String = ""

            strSQL = "INSERT INTO WMS_StockSnapshotSummary (StockSnapshotID, SOHQuantity, "
            strSQL &= " PrincipalID, BinClassID, BinCount, ChargeDate)"
            strSQL &= " SELECT "
            strSQL &= vbTab & lStockSnapshotID & " AS StockSnapshotID"
            strSQL &= vbTab & ", SUM(SOHQty)"
            ' COUNT(DISTINCT) counts bins, not lines: three lines spread over two bins of one
            ' class give a BinCount of 2.
            strSQL &= "   , WMS_StockSnapshotDetail.PrincipalID, WMS_BinLocation.BinClassID, COUNT(DISTINCT WMS_StockSnapshotDetail.BinLocationID) "
            strSQL &= "   , " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
            strSQL &= vbTab & "FROM WMS_StockSnapshotDetail"
            strSQL &= "       INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " + vbNewLine
            ' Because of the LEFT JOIN, lines whose bin location has no WMS_BinLocation row are
            ' kept and grouped under a NULL BinClassID.
            strSQL &= "        LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = WMS_StockSnapshotDetail.BinLocationID" + vbNewLine
            strSQL &= vbTab & "WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & lStockSnapshotID
            strSQL &= "       And (WMS_StockSnapshotDetail.ReceiptDate Is NULL Or Product.FreeStorageDays = 0 "
            strSQL &= "       Or DATEADD(dd, Product.FreeStorageDays, WMS_StockSnapshotDetail.ReceiptDate) < " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate.Date) & ")" + vbNewLine
            strSQL &= "   And WMS_StockSnapshotDetail.PrincipalID = " & typPrincipal.ID
            If dteChargeDate.Year > 1 Then
                strSQL += " AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & vbNewLine
            End If
            strSQL &= vbTab & "GROUP BY WMS_BinLocation.BinClassID, WMS_StockSnapshotDetail.PrincipalID "
            bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' As in SummariseBinUsageDetails, an abort after the insert leaves the bin-class rows
            ' in place and returns False.
            If _bAbort Then Return False

            ' Only when no charge date was given, the principal's DG and non-DG totals are summed
            ' from WMS_StockSnapshotSummary rows and inserted as one row.
            If dteChargeDate.Year = 1 Then

                strSQL = "INSERT INTO WMS_StockSnapshotPrincipal(StockSnapshotID, PrincipalID, TotalDGPalletsCalc, TotalDGPalletsActual, TotalNonDGPalletsCalc, TotalNonDGPalletsActual, GeneratedDate) " + vbNewLine
                strSQL &= "SELECT " & lStockSnapshotID & " AS StockSnapshotID, " & typPrincipal.ID & " AS PrincipalID" + vbNewLine
                strSQL &= " , ISNULL(DGLines.ChargePallets, 0) AS TotalDGPalletsCalc, ISNULL(DGLines.Pallets, 0) AS TotalDGPalletsActual" + vbNewLine
                strSQL &= " , ISNULL(NonDGLines.ChargePallets, 0) AS TotalNonDGPalletsCalc, ISNULL(NonDGLines.Pallets, 0) AS TotalNonDGPalletsActual, GetDate() AS GeneratedDate " + vbNewLine
                strSQL &= " FROM "
                strSQL &= "(SELECT SUM(ChargePallets) AS ChargePallets, SUM(Pallets) AS Pallets, StockSnapshotID " + vbNewLine
                strSQL &= " FROM " + vbNewLine
                strSQL &= " WMS_StockSnapshotSummary " + vbNewLine
                strSQL &= " WHERE StockSnapshotID = " & lStockSnapshotID & vbNewLine
                strSQL &= " And PrincipalID = " & typPrincipal.ID & vbNewLine
                strSQL &= " And DGStorageFlag = 1 " + vbNewLine
                strSQL &= " GROUP BY StockSnapshotID " + vbNewLine
                strSQL &= " ) AS DGLines " + vbNewLine
                strSQL &= " FULL JOIN " + vbNewLine
                strSQL &= " (" + vbNewLine
                strSQL &= " SELECT SUM(ChargePallets) AS ChargePallets, SUM(Pallets) AS Pallets, StockSnapshotID " + vbNewLine
                strSQL &= " FROM " + vbNewLine
                strSQL &= " WMS_StockSnapshotSummary " + vbNewLine
                strSQL &= " WHERE StockSnapshotID = " & lStockSnapshotID & vbNewLine
                strSQL &= " And PrincipalID = " & typPrincipal.ID & vbNewLine
                strSQL &= " And DGStorageFlag = 0 " + vbNewLine
                If dteChargeDate.Year > 1 Then
                    strSQL += " AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & vbNewLine
                End If
                strSQL &= " GROUP BY StockSnapshotID " + vbNewLine
                strSQL &= " ) AS NonDGLines ON NonDGLines.StockSnapshotID = DGLines.StockSnapshotID  " + vbNewLine

                ' As above, the totals row is written only after a successful summary insert.
                If bResult = True Then
                    bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If
            End If
        Catch ex As Exception
            ' On an exception the result keeps its last value, False if the throw came before the
            ' first insert completed.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
End Class
