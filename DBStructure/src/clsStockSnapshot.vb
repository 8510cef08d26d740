' Turns the detail rows of a stock snapshot for one principal into storage charge summary rows, by
' building SQL text and running each write through the connection's ExecTransaction.
' PopulateSummaryRecords is the entry point and picks a path by calculation method: it hands bin
' usage methods to the summarising routines, counts packages for the pallet rental rate, or
' converts detail quantities into storage units and inserts grouped summaries. Principal storage
' preferences can then add pallet space charging (ValidatePalletDimensions, then
' CalculatePalletSpacesStorage) and pallet rental (ValidatePalletTypesEntered, then
' CalculatePalletRental). Each step runs only when the previous one returned True.
Imports System.Reflection
Imports System.Windows.Forms
Imports CentralHandlerLibrary.clsCentralHandler
Imports DBConnector.clsDBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Partial Public Class clsStockSnapshot

    ''' <summary>
    ''' Raised by ValidatePalletDimensions with a message key and its arguments, so the caller
    ''' decides how to show the list of products that lack pallet dimensions.
    ''' </summary>
    Public Event ShowErrorMessage As ShowErrorMessageEventHandler
    ''' <summary>
    ''' Checked right after the summary inserts; when it is set, the calculation methods return
    ''' False even though the insert itself succeeded.
    ''' </summary>
    Private _bAbort As Boolean

#Region " SOH "


#Region " Calculation Methods "

    ''' <summary>
    ''' Returns True only when every step on the chosen path succeeds. Any exception is passed to
    ''' the connection's error handler and gives False. A dteChargeDate whose year is 1 (the default
    ''' Date) means no charge date was given: detail rows are then not filtered by charge date, and
    ''' a WMS_StockSnapshotPrincipal row is written at the end.
    ''' </summary>
    Private Function PopulateSummaryRecords(ByVal lStockSnapshotID As Long, ByVal eCalcMethod As eStorageCalcType, ByVal dteEffectiveDate As Date, ByVal typPrincipal As cls_WMS_Principal _
            , ByVal bRoundUpStorageQty As Boolean, ByVal typConnection As IConnectionVars, ByVal bChargingByProductGroup As Boolean, ByVal bChargingByPackageType As Boolean _
            , ByVal dteChargeDate As Date, ByVal typStoragePrefs As clsDefaultValueVar) As Boolean

        'Purpose:   Convert detailed records into summary storage charge records

        Dim sSQL As String = ""
        Dim bResult As Boolean

        Try

            ' The two bin usage methods return straight from their own routines. PalletRentalRate
            ' builds a single insert. Every other method goes through validation, unit conversion
            ' and summary insert.
            Select Case eCalcMethod

                Case eStorageCalcType.SumProductQty
                    bResult = SummariseBinUsageDetails(lStockSnapshotID, typPrincipal, dteEffectiveDate, typConnection, dteChargeDate)

                Case eStorageCalcType.SumBinClassUsage
                    bResult = SummariseBinClassUsageDetails(lStockSnapshotID, typPrincipal, dteEffectiveDate, typConnection, dteChargeDate)

                Case eStorageCalcType.PalletRentalRate
                    ' Counts one charge pallet per snapshot package row for this principal. The
                    ' flags decide which columns split the count; when both are off, product group
                    ' and pallet type are written as 0.
                    sSQL = "INSERT INTO WMS_StockSnapshotSummary (StockSnapshotID, PrincipalID, ChargePallets, ProductGroupID, PalletTypeID, ChargeDate)" & vbNewLine
                    sSQL &= "SELECT " & vbNewLine
                    sSQL &= vbTab & lStockSnapshotID & " AS StockSnapshotID" & vbNewLine
                    sSQL &= "   , " & typPrincipal.ID & " AS PrincipalID" & vbNewLine
                    sSQL &= "   , COUNT(WMS_StockSnapshotDetailPackage.PackageID) AS ChargePallets " & vbNewLine
                    If bChargingByProductGroup Then sSQL &= "   , Product.ProductGroupID " & vbNewLine Else sSQL &= "   , 0 AS ProductGroupID " & vbNewLine
                    If bChargingByPackageType Then sSQL &= "   , WMS_Package.PackageTypeID " & vbNewLine Else sSQL &= "    , 0 AS PalletTypeID " & vbNewLine
                    sSQL &= ", " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & " AS ChargeDate " & vbNewLine
                    sSQL &= vbTab & "FROM WMS_StockSnapshotDetailPackage " & vbNewLine
                    sSQL &= "   LEFT JOIN Product ON Product.ID = WMS_StockSnapshotDetailPackage.ProductID " & vbNewLine
                    sSQL &= "   LEFT JOIN WMS_Package ON WMS_Package.ID = WMS_StockSnapshotDetailPackage.PackageID " & vbNewLine
                    sSQL &= vbTab & "WHERE WMS_StockSnapshotDetailPackage.StockSnapshotID = " & lStockSnapshotID & vbNewLine
                    sSQL &= "       AND WMS_StockSnapshotDetailPackage.PrincipalID = " & typPrincipal.ID & vbNewLine
                    ' Year 1 is the default Date value, so the filter is added only when the
                    ' caller passed a real charge date.
                    If dteChargeDate.Year > 1 Then sSQL &= " AND WMS_StockSnapshotDetailPackage.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)

                    If bChargingByPackageType Or bChargingByProductGroup Then sSQL &= "  GROUP BY "
                    If bChargingByPackageType Then sSQL &= "  WMS_Package.PackageTypeID "
                    If bChargingByPackageType Then If bChargingByProductGroup Then sSQL &= ", "
                    If bChargingByProductGroup Then sSQL &= " Product.ProductGroupID"
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

                Case Else

                    ' Validation runs before any UPDATE, so a failure returns False while the
                    ' detail quantities are still unconverted.
                    If eCalcMethod = eStorageCalcType.SumCubic Then
                        bResult = ValidateCubicEntered(lStockSnapshotID, typPrincipal, typConnection)
                    Else
                        bResult = ValidateStorageConversionEntered(lStockSnapshotID, typPrincipal, typConnection, typStoragePrefs)
                    End If
                    If Not bResult Then Return False

                    ' 20120328 - Storage charge calculation should be done based on units, and not based on kgs measured items
                    sSQL = "UPDATE WMS_StockSnapshotDetail " & vbNewLine
                    ' Turns base quantities into storage units by dividing by the conversion
                    ' quantity of the product's storage UOM. For example, 240 units with a
                    ' ConversionQty of 48 become 5. When there is no matching ProdAltUOM row,
                    ' ISNULL divides by 1 and the quantity stays as it is.
                    sSQL &= "   SET SOHQty = ROUND(SOHQty / ISNULL(ProdAltUOM.ConversionQty, 1), 6) " & vbNewLine
                    sSQL &= " FROM WMS_StockSnapshotDetail " & vbNewLine
                    sSQL &= " INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " & vbNewLine
                    sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID And ProdAltUOM.UOMID = Product.Storage_UOMID " & vbNewLine
                    sSQL &= " WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & lStockSnapshotID & " And WMS_StockSnapshotDetail.PrincipalID = " & typPrincipal.ID

                    If dteChargeDate.Year > 1 Then sSQL &= " AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)

                    ' When pallet spaces are charged by dimensions, products stored in the Count
                    ' UOM are left out here. CalculatePalletSpacesStorage converts them later with
                    ' the pallet alternate UOM, and leaving them out here keeps them from being
                    ' divided twice.
                    If typStoragePrefs.GetValue_DefaultValue("CHARGE_PALLET_SPACES_BY_DIMENSIONS") = clsYesNoVar.Yes(typConnection) Then
                        sSQL &= " AND Product.Storage_UOMID <> " & clsParamVar.GetID(typConnection, "UNIT_OF_MEASURE", clsParamVar.GetID(typConnection, "UOM_TYPE", eUOMType.Count, ReturnTypes.NumField1, False), ReturnTypes.NumField1, False)
                    End If

                    ' 201211 - Changed from DBConnection to TransactionConnect
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

                    ' The summary insert reads the quantities that the UPDATE just converted, so
                    ' it must run after it and only if the UPDATE succeeded.
                    If bResult Then
                        sSQL = "INSERT INTO WMS_StockSnapshotSummary (StockSnapshotID, SOHQuantity, TotalCubic, DGStorageFlag, ProductGroupID, PrincipalID, UOMID, ChargeDate)" & vbNewLine
                        sSQL &= "SELECT " & vbNewLine
                        sSQL &= vbTab & lStockSnapshotID & " AS StockSnapshotID" & vbNewLine
                        ' Rounds each product's total up to a whole storage unit. For 2.3,
                        ' ROUND(2.3,2)=2.30 is greater than ROUND(2.3,0)=2, so ROUND(3.3,0)=3 is
                        ' used. For 2.7, 2.70 is not greater than 3, so ROUND(2.7,0)=3. For 2.004,
                        ' 2.00 is not greater than 2, so it stays 2.
                        If bRoundUpStorageQty Then
                            sSQL &= vbTab & ", SUM(CASE WHEN ROUND(SOHQty, 2) > ROUND(SOHQty, 0) THEN " & vbNewLine
                            sSQL &= "       ROUND(SOHQty + 1, 0) " & vbNewLine
                            sSQL &= "    ELSE " & vbNewLine
                            sSQL &= "       ROUND(SOHQty, 0) " & vbNewLine
                            sSQL &= "    END) AS SOHQuantity " & vbNewLine
                            sSQL &= vbTab & ", SUM(CASE WHEN ROUND(SOHQty, 2) > ROUND(SOHQty, 0) THEN " & vbNewLine
                            sSQL &= "       ROUND(SOHQty + 1, 0) " & vbNewLine
                            sSQL &= "    ELSE " & vbNewLine
                            sSQL &= "       ROUND(SOHQty, 0) " & vbNewLine
                            sSQL &= "    END * ProdAltUOM.Volume) AS TotalCubic " & vbNewLine
                        Else
                            ' Without rounding, the exact converted quantities are summed, and
                            ' cubic is quantity times the storage UOM volume.
                            sSQL &= vbTab & ", SUM(SOHQty) AS SOHQuantity " & vbNewLine
                            sSQL &= vbTab & ", SUM(SOHQty * ProdAltUOM.Volume) AS TotalCubic " & vbNewLine
                        End If
                        sSQL &= vbTab & ", WMS_StockSnapshotDetail.DGFlag" & vbNewLine
                        sSQL &= "   , WMS_StockSnapshotDetail.ProductGroupID " & vbNewLine
                        sSQL &= "   , WMS_StockSnapshotDetail.PrincipalID " & vbNewLine
                        sSQL &= "   , WMS_StockSnapshotDetail.Storage_UOMID " & vbNewLine
                        sSQL &= "   , " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & " AS ChargeDate " & vbNewLine
                        ' The inner query first totals SOHQty per product, so rounding and the
                        ' volume join act on one product total and not on each detail row.
                        sSQL &= vbTab & "FROM ( " & vbNewLine
                        sSQL &= "           SELECT WMS_StockSnapshotDetail.DGFlag " & vbNewLine
                        sSQL &= "           , WMS_StockSnapshotDetail.ProductID " & vbNewLine
                        sSQL &= "           , WMS_StockSnapshotDetail.PrincipalID " & vbNewLine
                        sSQL &= "           , SUM(WMS_StockSnapshotDetail.SOHQty) AS SOHQty " & vbNewLine
                        sSQL &= "           , WMS_StockSnapshotDetail.ProductGroupID " & vbNewLine
                        sSQL &= "           , Product.Storage_UOMID " & vbNewLine
                        sSQL &= "       FROM WMS_StockSnapshotDetail" & vbNewLine
                        sSQL &= "       INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " & vbNewLine
                        sSQL &= vbTab & "    WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & lStockSnapshotID & vbNewLine
                        sSQL &= "       AND WMS_StockSnapshotDetail.PrincipalID = " & typPrincipal.ID & vbNewLine

                        ' 20160223 - added to take into account exclusion of pallet spaces if principal charges by dimensions.
                        If typStoragePrefs.GetValue_DefaultValue("CHARGE_PALLET_SPACES_BY_DIMENSIONS") = clsYesNoVar.Yes(typConnection) Then
                            ' Uses the same Count UOM exclusion as the UPDATE, so those products
                            ' get their summary rows only from the pallet spaces path.
                            sSQL &= "       AND Product.Storage_UOMID <> " & clsParamVar.GetID(typConnection, "UNIT_OF_MEASURE", clsParamVar.GetID(typConnection, "UOM_TYPE", eUOMType.Count, ReturnTypes.NumField1, False), ReturnTypes.NumField1, False) & vbNewLine
                        End If

                        ' 20111125 - added to allow charging per date
                        If dteChargeDate.Year > 1 Then sSQL &= "       AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)

                        ' Free storage days: a row is charged when it has no receipt date, when
                        ' the product has no free days, or once the free period has ended by the
                        ' effective date. For example, stock received on day 1 with 10 free days
                        ' is charged for an effective date of day 11, but not day 10.
                        sSQL &= "       AND (WMS_StockSnapshotDetail.ReceiptDate IS NULL OR Product.FreeStorageDays = 0 "
                        sSQL &= "       OR DATEADD(dd, Product.FreeStorageDays, WMS_StockSnapshotDetail.ReceiptDate) <= " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate.Date) & ")" & vbNewLine
                        sSQL &= "       GROUP BY WMS_StockSnapshotDetail.ProductID, WMS_StockSnapshotDetail.DGFlag, WMS_StockSnapshotDetail.PrincipalID "
                        sSQL &= "       ,Product.Storage_UOMID, WMS_StockSnapshotDetail.ProductGroupID " & vbNewLine
                        sSQL &= "   ) AS WMS_StockSnapshotDetail " & vbNewLine
                        sSQL &= "LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = WMS_StockSnapshotDetail.ProductID AND ProdAltUOM.UOMID = WMS_StockSnapshotDetail.Storage_UOMID " & vbNewLine
                        ' The outer grouping rolls the product totals up into one summary row per
                        ' product group, dangerous goods flag, storage UOM and principal.
                        sSQL &= "GROUP BY WMS_StockSnapshotDetail.ProductGroupID, WMS_StockSnapshotDetail.DGFlag, WMS_StockSnapshotDetail.Storage_UOMID, WMS_StockSnapshotDetail.PrincipalID " & vbNewLine

                        bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

                        If _bAbort Then Return False
                    End If

                    ' The pallet spaces charge runs only after the normal summary succeeded, and
                    ' only when the dimension check finds nothing missing.
                    If bResult AndAlso typStoragePrefs.GetValue_DefaultValue("CHARGE_PALLET_SPACES_BY_DIMENSIONS") = clsYesNoVar.Yes(typConnection) Then
                        bResult = ValidatePalletDimensions(lStockSnapshotID, typPrincipal, typConnection, typStoragePrefs)
                        If bResult Then bResult = CalculatePalletSpacesStorage(lStockSnapshotID, dteChargeDate, dteEffectiveDate, typPrincipal, typConnection)
                    End If

                    ' Pallet rental runs after storage and pallet spaces. It reads the detail
                    ' quantities that the earlier UPDATEs have already converted.
                    If bResult AndAlso typStoragePrefs.GetValue_DefaultValue("CHARGE_PALLET_RENTAL") = clsYesNoVar.Yes(typConnection) Then
                        bResult = ValidatePalletTypesEntered(lStockSnapshotID, typPrincipal, typConnection, typStoragePrefs)
                        If bResult Then
                            bResult = CalculatePalletRental(lStockSnapshotID, dteEffectiveDate, typPrincipal, bRoundUpStorageQty, typConnection, dteChargeDate)
                        End If
                    End If

            End Select

            ' The principal generation record is written only for the conversion and pallet rental
            ' paths, and only when no charge date was given.
            If bResult Then
                Select Case eCalcMethod
                    Case eStorageCalcType.SumProductQty, eStorageCalcType.SumBinClassUsage
                        ' added these lines 21 Nov 2013
                    Case Else
                        If dteChargeDate.Year = 1 Then
                            sSQL = "INSERT INTO WMS_StockSnapshotPrincipal(StockSnapshotID, PrincipalID, GeneratedDate) "
                            sSQL &= " VALUES(" & lStockSnapshotID & ", " & typPrincipal.ID & ", GetDate() )"
                            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                        End If
                End Select
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Writes one WMS_StocksnapshotPalletRental row per pallet type of the product, using the same
    ''' free storage filter as the main summary. Quantities are totalled per product first, so the
    ''' optional round-up applies to each product's total, as in PopulateSummaryRecords. Returns the
    ''' ExecTransaction result, or False after the error handler on an exception.
    ''' </summary>
    Private Function CalculatePalletRental(ByVal lStockSnapshotID As Long, ByVal dteEffectiveDate As Date, ByVal typPrincipal As cls_WMS_Principal _
            , ByVal bRoundUpStorageQty As Boolean, ByVal typConnection As IConnectionVars, ByVal dteChargeDate As Date) As Boolean

        'Purpose:   Convert detailed records into summary storage charge records

        Dim stbSQL As New System.Text.StringBuilder

        Try

            stbSQL.AppendLine("INSERT INTO WMS_StocksnapshotPalletRental(StockSnapshotID, PrincipalID, PalletTypeID, SOHQuantity, ChargeDate) ")
            stbSQL.AppendLine("SELECT ")
            stbSQL.AppendLine(vbTab & lStockSnapshotID & " AS StockSnapshotID")
            stbSQL.AppendLine("   , WMS_StockSnapshotDetail.PrincipalID ")
            stbSQL.AppendLine("   , WMS_StockSnapshotDetail.PalletTypeID ")
            ' Same round-up rule as the main summary: 2.3 gives 3 and 2.004 gives 2.
            If bRoundUpStorageQty Then
                stbSQL.AppendLine(vbTab & ", SUM(CASE WHEN ROUND(SOHQty, 2) > ROUND(SOHQty, 0) THEN ")
                stbSQL.AppendLine("       ROUND(SOHQty + 1, 0) ")
                stbSQL.AppendLine("    ELSE ")
                stbSQL.AppendLine("       ROUND(SOHQty, 0) ")
                stbSQL.AppendLine("    END) AS SOHQuantity ")
            Else
                stbSQL.AppendLine(vbTab & ", SUM(SOHQty) AS SOHQuantity ")
            End If
            stbSQL.AppendLine("   , " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & " AS ChargeDate ")
            stbSQL.AppendLine(vbTab & "FROM ( ")
            stbSQL.AppendLine("           SELECT ")
            stbSQL.AppendLine("             WMS_StockSnapshotDetail.ProductID ")
            stbSQL.AppendLine("           , WMS_StockSnapshotDetail.PrincipalID ")
            stbSQL.AppendLine("           , SUM(WMS_StockSnapshotDetail.SOHQty) AS SOHQty ")
            stbSQL.AppendLine("           , Product.Storage_UOMID ")
            stbSQL.AppendLine("           , Product.PalletTypeID ")
            stbSQL.AppendLine("       FROM WMS_StockSnapshotDetail")
            stbSQL.AppendLine("       INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID ")
            stbSQL.AppendLine(vbTab & "      WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & lStockSnapshotID)
            stbSQL.AppendLine("       AND WMS_StockSnapshotDetail.PrincipalID = " & typPrincipal.ID)

            ' 20111125 - added to allow charging per date
            If dteChargeDate.Year > 1 Then stbSQL.AppendLine("       AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate))
            stbSQL.AppendLine("       AND (WMS_StockSnapshotDetail.ReceiptDate IS NULL OR Product.FreeStorageDays = 0 ")
            stbSQL.AppendLine("       OR DATEADD(dd, Product.FreeStorageDays, WMS_StockSnapshotDetail.ReceiptDate) <= " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate.Date) & ")")

            stbSQL.AppendLine("       GROUP BY WMS_StockSnapshotDetail.ProductID, WMS_StockSnapshotDetail.PrincipalID, Product.Storage_UOMID, Product.PalletTypeID ")
            stbSQL.AppendLine("   ) AS WMS_StockSnapshotDetail ")
            stbSQL.AppendLine("LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = WMS_StockSnapshotDetail.ProductID AND ProdAltUOM.UOMID = WMS_StockSnapshotDetail.Storage_UOMID ")
            ' Rows are grouped by pallet type and principal, so products that share a pallet type
            ' add up to a single rental row.
            stbSQL.AppendLine("GROUP BY WMS_StockSnapshotDetail.PalletTypeID, WMS_StockSnapshotDetail.PrincipalID ")

            Return typConnection.dbcConnector.ExecTransaction(stbSQL.ToString)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Finds products stored in the Count UOM whose pallet alternate UOM is missing, or whose
    ''' width, length or height is zero or null. Returns True only when there are none. When some
    ''' exist, it raises ShowErrorMessage with a list of them and returns False. A data error or an
    ''' exception also gives False.
    ''' </summary>
    Private Function ValidatePalletDimensions(ByVal lStockSnapshotID As Long, ByVal typPrincipal As cls_WMS_Principal _
            , ByVal typConnection As IConnectionVars, ByVal typStoragePrefs As clsDefaultValueVar) As Boolean

        'Purpose:   Check SOH was converted accoringly

        Dim sSQL As String = ""
        Dim dsData As DataSet
        Dim sErr As String = ""
        Dim lItemCount As Integer
        Dim lUOM_UnitsID As Long
        Dim lUOM_PalletsID As Long

        Try

            ' Both IDs are looked up through the UOM type parameter. The Count one picks which
            ' products to check; the Pallet one picks which alternate UOM row holds their
            ' dimensions.
            lUOM_UnitsID = clsParamVar.GetID(typConnection, "UNIT_OF_MEASURE", clsParamVar.GetID(typConnection, "UOM_TYPE", eUOMType.Count, LANTAVIA.Enums.ReturnTypes.NumField1, False), LANTAVIA.Enums.ReturnTypes.NumField1, False)
            lUOM_PalletsID = clsParamVar.GetID(typConnection, "UNIT_OF_MEASURE", clsParamVar.GetID(typConnection, "UOM_TYPE", eUOMType.Pallet, LANTAVIA.Enums.ReturnTypes.NumField1, False), LANTAVIA.Enums.ReturnTypes.NumField1, False)

            ' TOP 8 fetches one row more than the seven that are listed, so the loop can tell when
            ' more products are missing and add "...".
            sSQL = "SELECT TOP 8 Product.ID, Product.Code, Product.LongDescription " & vbNewLine
            sSQL &= " FROM WMS_StockSnapshotDetail " & vbNewLine
            sSQL &= " INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " & vbNewLine
            ' The WHERE clause keeps only products stored in the Count UOM, so this CASE always
            ' joins the pallet alternate UOM row. A product with no such row has null dimensions
            ' and is reported.
            sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID AND ProdAltUOM.UOMID = CASE WHEN Product.Storage_UOMID = " & lUOM_UnitsID & " THEN " & lUOM_PalletsID & " ELSE Product.Storage_UOMID END" & vbNewLine
            sSQL &= " WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & lStockSnapshotID
            sSQL &= " AND WMS_StockSnapshotDetail.PrincipalID = " & typPrincipal.ID
            sSQL &= " AND (ISNULL(ProdAltUOM.Width, 0) = 0 OR ISNULL(ProdAltUOM.Length, 0) = 0 OR ISNULL(ProdAltUOM.Height, 0) = 0)"
            sSQL &= " AND Product.Storage_UOMID = " & lUOM_UnitsID
            sSQL &= " GROUP BY Product.ID, Product.Code, Product.LongDescription " & vbNewLine
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty returning False means rows came back, which here means invalid
            ' products; True (empty) falls to Case Else and passes.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)

                Case TrueFalseErrorType.Error
                    Return False

                Case TrueFalseErrorType.False

                    For Each drwData As DataRow In dsData.Tables(0).Rows
                        If lItemCount >= 7 Then
                            sErr &= "    ...  " & vbNewLine
                            Exit For
                        Else
                            sErr &= "    " & drwData.Item("Code").ToString & " - " & drwData.Item("LongDescription") & ", " & vbNewLine
                            lItemCount += 1
                        End If
                    Next

                    ' Cuts the last four characters, which are either the trailing ", " plus the
                    ' two-character vbNewLine of the last product, or the two spaces plus
                    ' vbNewLine after "...".
                    sErr = Left(sErr, sErr.Length - 4)
                    RaiseEvent ShowErrorMessage(Me, New ShowErrorMessageArgs("clsStockSnapshot_8", New String() {sErr, typPrincipal.Customer.DebtorNo}))
                    Return False

                Case Else
                    Return True

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Charges products stored in the Count UOM by the pallet spaces they take. It converts their
    ''' detail quantities into pallets through the pallet alternate UOM, then inserts summary rows
    ''' whose quantity is whole pallets times spaces per pallet. It relies on
    ''' ValidatePalletDimensions having passed, so each such product has pallet dimensions.
    ''' </summary>
    Private Function CalculatePalletSpacesStorage(ByVal lStockSnapshotID As Long, ByVal dteChargeDate As Date, ByVal dteEffectiveDate As Date, ByVal typPrincipal As cls_WMS_Principal _
            , ByVal typConnection As IConnectionVars) As Boolean

        'Purpose:   Charge in EACH pallets instead of EACH units.
        '           This case is applied based on pallet dimensions per principal preferences

        Dim sSQL As String = ""
        Dim bResult As Boolean

        Try

            Dim lProdAltUOM_ID As Long
            Dim lProdStorageUOM_ID As Long
            Dim typParam As cls_Param

            lProdAltUOM_ID = clsParamVar.GetID(typConnection, "UNIT_OF_MEASURE", clsParamVar.GetID(typConnection, "UOM_TYPE", eUOMType.Pallet, LANTAVIA.Enums.ReturnTypes.NumField1, False), LANTAVIA.Enums.ReturnTypes.NumField1, False)
            lProdStorageUOM_ID = clsParamVar.GetID(typConnection, "UNIT_OF_MEASURE", clsParamVar.GetID(typConnection, "UOM_TYPE", eUOMType.Count, LANTAVIA.Enums.ReturnTypes.NumField1, False), LANTAVIA.Enums.ReturnTypes.NumField1, False)
            ' The PALLET_SPACE_DIMENSIONS parameter holds the size of one standard pallet space:
            ' NumField1 divides width, NumField2 length and NumField3 height.
            typParam = clsParamVar.GetClass(typConnection, "PALLET_SPACE_DIMENSIONS", LANTAVIA.Enums.ReturnTypes.NumField1, 1, False)

            ' 20120328 - Storage charge calculation should be done based on units, and not based on kgs measured items
            sSQL = "UPDATE WMS_StockSnapshotDetail " & vbNewLine
            ' Converts units into pallets, for example 100 units at 40 per pallet gives 2.5, and
            ' copies the pallet volume onto each detail row. Only Count UOM products are changed,
            ' which are the same rows PopulateSummaryRecords left unconverted.
            sSQL &= "   SET SOHQty = ROUND(SOHQty / ISNULL(ProdAltUOM.ConversionQty, 1), 6), Volume = ProdAltUOM.Volume " & vbNewLine
            sSQL &= " FROM WMS_StockSnapshotDetail " & vbNewLine
            sSQL &= " INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " & vbNewLine
            sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID AND ProdAltUOM.UOMID = " & lProdAltUOM_ID & vbNewLine
            sSQL &= " WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & lStockSnapshotID & " And WMS_StockSnapshotDetail.PrincipalID = " & typPrincipal.ID
            If dteChargeDate.Year > 1 Then sSQL &= " AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
            sSQL &= " AND Product.Storage_UOMID = " & lProdStorageUOM_ID

            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bResult Then
                sSQL = "INSERT INTO WMS_StockSnapshotSummary (StockSnapshotID, SOHQuantity, TotalCubic, DGStorageFlag, ProductGroupID, PrincipalID, UOMID, ChargeDate)" & vbNewLine
                sSQL &= "SELECT " & vbNewLine
                sSQL &= vbTab & lStockSnapshotID & " AS StockSnapshotID" & vbNewLine
                ' The quantity is already whole per product here, because the inner query takes
                ' the ceiling of each detail row before summing; the outer CEILING then leaves it
                ' unchanged. With 2 spaces per pallet, rows of 2.4 and 0.5 pallets give (3 + 1) ×
                ' 2 = 8 spaces.
                sSQL &= vbTab & ", SUM(CEILING(SOHQty) * PalletSpaces) AS SOHQuantity " & vbNewLine
                sSQL &= vbTab & ", SUM(SOHQty * Volume) AS TotalCubic " & vbNewLine

                sSQL &= vbTab & ", WMS_StockSnapshotDetail.DGFlag" & vbNewLine
                sSQL &= "   , WMS_StockSnapshotDetail.ProductGroupID " & vbNewLine
                sSQL &= "   , WMS_StockSnapshotDetail.PrincipalID " & vbNewLine
                sSQL &= "   , WMS_StockSnapshotDetail.Storage_UOMID " & vbNewLine
                sSQL &= "   , " & typConnection.dbcConnector.Date2SQL(dteChargeDate) & " AS ChargeDate " & vbNewLine
                sSQL &= vbTab & "FROM ( " & vbNewLine
                ' Spaces per pallet are worked out dimension by dimension and each is rounded up.
                ' For example, a 1.3 wide pallet against a 1.2 space needs 2, while height 1.0
                ' against 1.5 and length 1.0 against 1.2 need 1 each, giving 2 × 1 × 1 = 2 spaces.
                sSQL &= "           SELECT WMS_StockSnapshotDetail.DGFlag " & vbNewLine
                sSQL &= "           , WMS_StockSnapshotDetail.ProductID " & vbNewLine
                sSQL &= "           , WMS_StockSnapshotDetail.PrincipalID " & vbNewLine
                ' 20140729 - Ceiling is applied to SOH qty because this calculation is meant for pallets only
                sSQL &= "           , SUM(CEILING(WMS_StockSnapshotDetail.SOHQty)) AS SOHQty " & vbNewLine
                sSQL &= "           , WMS_StockSnapshotDetail.ProductGroupID " & vbNewLine
                sSQL &= "           , Product.Storage_UOMID " & vbNewLine

                ' 20111125 - added to calculate pallet spaces
                ' 20120328 - Storage charge calculation should be done based on units, and not based on kgs measured items
                sSQL &= "           , CEILING(ProdAltUOM.Width / " & typParam.NumField1 & ") * CEILING(ProdAltUOM.Height / " & typParam.NumField3 & ") * CEILING(ProdAltUOM.Length / " & typParam.NumField2 & ") AS PalletSpaces " & vbNewLine
                sSQL &= "               , ProdAltUOM.Volume " & vbNewLine

                sSQL &= "       FROM WMS_StockSnapshotDetail" & vbNewLine
                sSQL &= "       INNER JOIN Product ON Product.ID = WMS_StockSnapshotDetail.ProductID " & vbNewLine
                ' Joins the pallet alternate UOM by ID, not the product's storage UOM, so the
                ' dimensions and volume are those of a pallet.
                sSQL &= "       LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = WMS_StockSnapshotDetail.ProductID AND ProdAltUOM.UOMID = " & lProdAltUOM_ID & vbNewLine
                sSQL &= vbTab & "    WHERE WMS_StockSnapshotDetail.StockSnapshotID = " & lStockSnapshotID & vbNewLine
                sSQL &= "       AND WMS_StockSnapshotDetail.PrincipalID = " & typPrincipal.ID & vbNewLine
                sSQL &= "       AND Product.Storage_UOMID = " & lProdStorageUOM_ID
                If dteChargeDate.Year > 1 Then sSQL &= "       AND WMS_StockSnapshotDetail.ChargeDate = " & typConnection.dbcConnector.Date2SQL(dteChargeDate)
                sSQL &= "       AND (WMS_StockSnapshotDetail.ReceiptDate IS NULL OR Product.FreeStorageDays = 0 "
                sSQL &= "       OR DATEADD(dd, Product.FreeStorageDays, WMS_StockSnapshotDetail.ReceiptDate) <= " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate.Date) & ")" & vbNewLine
                sSQL &= "       GROUP BY WMS_StockSnapshotDetail.ProductID, WMS_StockSnapshotDetail.DGFlag, WMS_StockSnapshotDetail.PrincipalID "
                ' The dimensions and volume are grouped so each product keeps its own spaces per
                ' pallet before the outer query merges products by group, dangerous goods flag,
                ' UOM and principal.
                sSQL &= "       ,Product.Storage_UOMID, WMS_StockSnapshotDetail.ProductGroupID, ProdAltUOM.Width, ProdAltUOM.Height, ProdAltUOM.Length, ProdAltUOM.Volume " & vbNewLine
                sSQL &= "   ) AS WMS_StockSnapshotDetail " & vbNewLine
                sSQL &= "GROUP BY WMS_StockSnapshotDetail.ProductGroupID, WMS_StockSnapshotDetail.DGFlag, WMS_StockSnapshotDetail.Storage_UOMID, WMS_StockSnapshotDetail.PrincipalID " & vbNewLine
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

                ' Returns False when _bAbort is set, even though the insert succeeded, the same
                ' way PopulateSummaryRecords does.
                If _bAbort Then
                    CalculatePalletSpacesStorage = False
                    Exit Function
                End If

            End If

            Return bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

#End Region

End Class
