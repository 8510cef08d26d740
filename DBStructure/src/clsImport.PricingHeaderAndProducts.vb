' Looks up import templates for a pricing code, fills pricing header table slots, and turns
' imported rows into saved products. GetTemplateForPricingCode picks the template link with the
' newest LastUpdated. InsertPricingHeaderValues copies each pricing table's type into its numbered
' header slot and puts one ID into the slot whose table type matches. Products go through two
' steps in order: WriteProductDataToClass builds one cls_Product per error-free row and stores the
' list in ImportedClass. WriteProductDataToDB then reads ImportedClass and saves it in a single
' transaction. Every method uses the shared _typConnection for data access and error reporting,
' and the product steps share the progress counter.
Option Compare Binary
Option Explicit On
Imports System.Reflection
Imports DBConnector.clsDataConnector
Imports DevExpress.XtraReports.UI
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports System.Security.Cryptography

Partial Public Class clsImport
    Implements IDisposable

#Region "Template Select"

    ''' <summary>
    ''' Get highest number template associated with selected pricing code.
    ''' </summary>
    ''' <param name="lPricingCodeID">ID of selected pricing code</param>
    Public Function GetTemplateForPricingCode(lPricingCodeID As Long) As Long
        ' The result stays 0 when the ID is below 1, no dataset comes back, no link rows exist or
        ' an error occurs, so 0 means "no template".
        Dim lTemplateID As Long = 0
        Try
            ' Exit Function returns the function's own default value, which is 0 for Long, the
            ' same value lTemplateID starts with.
            If lPricingCodeID < 1 Then Exit Function
            ' Reads the IMPORT_TEMPLATE_LINK_PRICING parameter rows for this pricing code,
            ' selected through ReturnTypes.NumField5; the template ID is read from Numfield1 of
            ' the chosen row.
            Dim dsResults As DataSet = clsParamVar.GetDataset(_typConnection, "IMPORT_TEMPLATE_LINK_PRICING", ReturnTypes.NumField5,
                                                              lPricingCodeID, False)
            If dsResults Is Nothing Then Exit Function
            ' On error the connector's stored exception is reported and then cleared, so a later
            ' emptiness check does not report it again.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsResults)
                Case EnumReturnValue.Error
                    _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                                          _typConnection.dbcConnector.GetErrorException,
                                                          MsgBoxStyle.Critical)
                    _typConnection.dbcConnector.ClearErrorException()
                Case EnumReturnValue.Success
                    ' Sorting newest first makes row 0 the most recently updated link, not the
                    ' highest template number; for example, if links to templates 12 and 7 exist
                    ' and template 7's row was updated later, 7 is returned.
                    dsResults.Tables(0).DefaultView.Sort = "LastUpdated DESC"
                    ' Val reads only leading numeric text, so a blank or non-numeric Numfield1
                    ' gives 0.
                    lTemplateID = Val(dsResults.Tables(0).DefaultView(0)("Numfield1").ToString())
                ' No link rows leaves the result at 0 without any message.
                Case EnumReturnValue.NoRecordsFound
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lTemplateID
    End Function

#End Region

    ''' <summary>
    ''' Updates pricing header class variable with new range ID
    ''' </summary>
    ''' <param name="typPricingHeader">Pricing header class</param>
    ''' <param name="typPC">Code variables object</param>
    ''' <param name="TableTypeEnum">Specific table type enum</param>
    ''' <param name="lValue">ID to add to header record class</param>
    Private Function InsertPricingHeaderValues(typPricingHeader As cls_PricingHeader, typPC As INewPricingCodeVariables,
                                               ByVal TableTypeEnum As enumPricingTableType, lValue As Long) As Boolean
        ' Stays False unless some table in the code's list has the requested type and a line
        ' number from 1 to 12.
        InsertPricingHeaderValues = False
        Try
            ' Every table in the code's list writes its type ID into the header slot for its line
            ' number, matching or not, so the header's type slots mirror the code's table layout.
            For Each typPT As cls_PricingTable In typPC.CodeTablesList
                ' Line numbers outside 1 to 12 fall through both Select blocks and change nothing.
                Select Case typPT.PricingTableLineNumber
                    Case 1 : typPricingHeader.PricingTableTypeID_1 = typPT.TableTypeID
                    Case 2 : typPricingHeader.PricingTableTypeID_2 = typPT.TableTypeID
                    Case 3 : typPricingHeader.PricingTableTypeID_3 = typPT.TableTypeID
                    Case 4 : typPricingHeader.PricingTableTypeID_4 = typPT.TableTypeID
                    Case 5 : typPricingHeader.PricingTableTypeID_5 = typPT.TableTypeID
                    Case 6 : typPricingHeader.PricingTableTypeID_6 = typPT.TableTypeID
                    Case 7 : typPricingHeader.PricingTableTypeID_7 = typPT.TableTypeID
                    Case 8 : typPricingHeader.PricingTableTypeID_8 = typPT.TableTypeID
                    Case 9 : typPricingHeader.PricingTableTypeID_9 = typPT.TableTypeID
                    Case 10 : typPricingHeader.PricingTableTypeID_10 = typPT.TableTypeID
                    Case 11 : typPricingHeader.PricingTableTypeID_11 = typPT.TableTypeID
                    Case 12 : typPricingHeader.PricingTableTypeID_12 = typPT.TableTypeID
                End Select
                If typPT.TableTypeEnum = TableTypeEnum Then
                    Select Case typPT.PricingTableLineNumber
                        Case 1
                            typPricingHeader.PricingTableID_1 = lValue
                            InsertPricingHeaderValues = True
                        Case 2
                            typPricingHeader.PricingTableID_2 = lValue
                            InsertPricingHeaderValues = True
                        Case 3
                            typPricingHeader.PricingTableID_3 = lValue
                            InsertPricingHeaderValues = True
                        Case 4
                            typPricingHeader.PricingTableID_4 = lValue
                            InsertPricingHeaderValues = True
                        Case 5
                            typPricingHeader.PricingTableID_5 = lValue
                            InsertPricingHeaderValues = True
                        Case 6
                            typPricingHeader.PricingTableID_6 = lValue
                            InsertPricingHeaderValues = True
                        Case 7
                            typPricingHeader.PricingTableID_7 = lValue
                            InsertPricingHeaderValues = True
                        Case 8
                            typPricingHeader.PricingTableID_8 = lValue
                            InsertPricingHeaderValues = True
                        Case 9
                            typPricingHeader.PricingTableID_9 = lValue
                            InsertPricingHeaderValues = True
                        Case 10
                            typPricingHeader.PricingTableID_10 = lValue
                            InsertPricingHeaderValues = True
                        Case 11
                            typPricingHeader.PricingTableID_11 = lValue
                            InsertPricingHeaderValues = True
                        Case 12
                            typPricingHeader.PricingTableID_12 = lValue
                            InsertPricingHeaderValues = True
                    End Select
                End If
            Next

        Catch ex As Exception
            ' After an exception the function returns whatever result was set before it, which can
            ' already be True.
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#Region "Product"


#Region "Tags"

    ''' <summary>
    ''' The getter returns the list object held in _lstDefaultWarehouses, so changes made through it
    ''' affect the stored list.
    ''' </summary>
    Public Property lstDefaultWarehouses As List(Of Long)
        Get
            Return _lstDefaultWarehouses
        End Get
        Set(ByVal Value As List(Of Long))
            _lstDefaultWarehouses = Value
        End Set
    End Property

    ''' <summary>
    ''' Function writes the data into the class , before writing data to a the DB. As a result the use of the math functions
    ''' can use data from other fields. It also makes it easier to add functionality to the import from here on in.
    ''' </summary>
    Private Function WriteProductDataToClass(bSuppressWarningMessage As Boolean) As Boolean
        ' Returns False when the template check fails or an exception occurs; it returns True only
        ' after every row has been handled.
        WriteProductDataToClass = False
        Try
            ' These default readers are used only when an imported row leaves the traceability or
            ' the tax rate at 0.
            Dim typDefaultProduct_ As New clsDefaultValueVar(_typConnection, "PRODUCT")
            Dim typDefaultManualInvoice As New clsDefaultValueVar(_typConnection, "MANUAL_INVOICE")

            Dim typImportedClassList As New List(Of cls_Product)
            ' The view uses GetSortOrderString for its sort and includes current rows only, so
            ' deleted rows are never imported.
            Dim dvImportedData As New DataView(_dtImportedData, "", GetSortOrderString, DataViewRowState.CurrentRows)
            ' The server date is read once, so every stock unit added in this run gets the same
            ' list price date.
            Dim dtServerDate As Date = clsCommonFunctions.GetServerDate(_typConnection)

            ' Progress is reset before the template check, so a failed check still leaves the
            ' counter reset to the row count.
            ProgressReset(dvImportedData.Count)

            ' A failed template check exits with False before ImportedClass is touched.
            If Not CheckTemplateWithMessage(bSuppressWarningMessage, False, True) Then Exit Function

            For Each dvRowView As DataRowView In dvImportedData
                ' Rows that carry an error description are left out of the product list, and they
                ' do not advance the progress count.
                If dvRowView(_sErrDescColumnName).ToString <> "" Then Continue For

                Dim typProduct As New cls_Product
                With typProduct
                    ' ID is filled from the ProductCode column. WriteProductDataToDB updates
                    ' products whose ID is above 0 and inserts all others.
                    SetValueToDatabaseField(.ID, dvRowView.Row, enumImportTemplateColumnType.ProductCode, True)
                    SetValueToDatabaseField(.PrincipalID, dvRowView.Row, enumImportTemplateColumnType.PrincipalCode, True)
                    If _eThisImportDestination = enumImportGenDestinationType.PRODUCT_IMPORT_FILE Then
                        ' This runs after the PrincipalCode mapping, so for product import files
                        ' it overrides whatever that column supplied.
                        .PrincipalID = -1 ' Value not used in product import, but field cannot be empty so set to -1.
                    End If

                    SetValueToDatabaseField(.ProductGroupID, dvRowView.Row, enumImportTemplateColumnType.ProductGroupCode, True)
                    SetValueToDatabaseField(.ProductTypeID, dvRowView.Row, enumImportTemplateColumnType.ProductTypeCode, True)
                    SetValueToDatabaseField(.ProductStyleID, dvRowView.Row, enumImportTemplateColumnType.ProductStyleCode, True)
                    SetValueToDatabaseField(.TraceabilityID, dvRowView.Row, enumImportTemplateColumnType.ProdTraceability, True)
                    SetValueToDatabaseField(.SOH_UOMID, dvRowView.Row, enumImportTemplateColumnType.UnitOfMeasureCode, True)
                    SetValueToDatabaseField(.Purchase_UOMID, dvRowView.Row, enumImportTemplateColumnType.ProductUOMPurchase, True)
                    SetValueToDatabaseField(.Storage_UOMID, dvRowView.Row, enumImportTemplateColumnType.ProductUOMStorage, True)
                    SetValueToDatabaseField(.Sales_UOMID, dvRowView.Row, enumImportTemplateColumnType.ProductUOMSales, True)
                    SetValueToDatabaseField(.Shipping_UOMID, dvRowView.Row, enumImportTemplateColumnType.ProductUOMShipping, True)
                    SetValueToDatabaseField(.TaxRateID, dvRowView.Row, enumImportTemplateColumnType.ProdTaxCode, True)
                    SetValueToDatabaseField(.PackSize, dvRowView.Row, enumImportTemplateColumnType.ProdPackSize, True)
                    SetValueToDatabaseField(.CostPrice, dvRowView.Row, enumImportTemplateColumnType.ProdCostPrice, True)
                    SetValueToDatabaseField(.FreeStorageDays, dvRowView.Row, enumImportTemplateColumnType.ProdStorageFreeDays, True)
                    SetValueToDatabaseField(.StorageProdGroupID, dvRowView.Row, enumImportTemplateColumnType.ProductStorageProdGroup, True)

                    'Scan Types
                    SetValueToDatabaseField(.InwardScanTypeID, dvRowView.Row, enumImportTemplateColumnType.ProdScanType_In, True)
                    SetValueToDatabaseField(.MovementScanTypeID, dvRowView.Row, enumImportTemplateColumnType.ProdScanType_Mvt, True)
                    SetValueToDatabaseField(.StocktakeScanTypeID, dvRowView.Row, enumImportTemplateColumnType.ProdScanType_Count, True)
                    SetValueToDatabaseField(.OutwardScanTypeID, dvRowView.Row, enumImportTemplateColumnType.ProdScanType_Out, True)
                    SetValueToDatabaseField(.SerialBatchLength, dvRowView.Row, enumImportTemplateColumnType.SerialBatchLength, True)

                    SetValueToDatabaseField(.FIFOAlertDays, dvRowView.Row, enumImportTemplateColumnType.ProdFIFOAlertDays, True)
                    SetValueToDatabaseField(.NonInventoryItem, dvRowView.Row, enumImportTemplateColumnType.ProdNonInventory, True)
                    SetValueToDatabaseField(.NonSaleableItem, dvRowView.Row, enumImportTemplateColumnType.ProdNonSale, True)
                    SetValueToDatabaseField(.MakeItem, dvRowView.Row, enumImportTemplateColumnType.ProdMakeItem, True)
                    SetValueToDatabaseField(.BuyItem, dvRowView.Row, enumImportTemplateColumnType.ProdBuyItem, True)
                    SetValueToDatabaseField(.AlwaysPackaged, dvRowView.Row, enumImportTemplateColumnType.ProdAlwaysPackaged, True)
                    SetValueToDatabaseField(.NoMixedPackages, dvRowView.Row, enumImportTemplateColumnType.ProdPreventMixed, True)
                    SetValueToDatabaseField(.Wastage, dvRowView.Row, enumImportTemplateColumnType.ProdWastage, True)
                    SetValueToDatabaseField(.ShelfLifeIntervalID, dvRowView.Row, enumImportTemplateColumnType.ProdShelfLifeUnit, True)
                    SetValueToDatabaseField(.ShelfLifeInterval, dvRowView.Row, enumImportTemplateColumnType.ProdShelfLifeNumber, True)
                    SetValueToDatabaseField(.DGClassID, dvRowView.Row, enumImportTemplateColumnType.ProdDG_Class, True)
                    SetValueToDatabaseField(.DGSubClassID, dvRowView.Row, enumImportTemplateColumnType.ProdDG_SubClass, True)
                    SetValueToDatabaseField(.DGUNIDNumber, dvRowView.Row, enumImportTemplateColumnType.ProdDG_UNID, True)
                    SetValueToDatabaseField(.DGShippingDesc, dvRowView.Row, enumImportTemplateColumnType.ProdDG_Shipping, True)
                    SetValueToDatabaseField(.DGPackGroupID, dvRowView.Row, enumImportTemplateColumnType.ProdDG_PackGroup, True)
                    SetValueToDatabaseField(.DGEPGNumber, dvRowView.Row, enumImportTemplateColumnType.ProdDG_EPG, True)
                    SetValueToDatabaseField(.DGPackTypeUOMID, dvRowView.Row, enumImportTemplateColumnType.ProdDG_PackUOM, True)
                    SetValueToDatabaseField(.FlashPoint, dvRowView.Row, enumImportTemplateColumnType.ProdDG_FlashPoint, True)
                    SetValueToDatabaseField(.Hazchem, dvRowView.Row, enumImportTemplateColumnType.ProdDG_Hazchem, True)
                    SetValueToDatabaseField(.IMDGCodePageNo, dvRowView.Row, enumImportTemplateColumnType.ProdDG_IMDG, True)
                    SetValueToDatabaseField(.ProtectionID, dvRowView.Row, enumImportTemplateColumnType.ProdDG_ProtCode, True)
                    SetValueToDatabaseField(.PoisonSchedule, dvRowView.Row, enumImportTemplateColumnType.ProdDG_Poison, True)
                    SetValueToDatabaseField(.ContainerType, dvRowView.Row, enumImportTemplateColumnType.ProdDG_Container, True)
                    ' Code reads the same ProductCode column that filled ID.
                    SetValueToDatabaseField(.Code, dvRowView.Row, enumImportTemplateColumnType.ProductCode, True)
                    SetValueToDatabaseField(.ShortDescription, dvRowView.Row, enumImportTemplateColumnType.ProductShortDesc, True)
                    SetValueToDatabaseField(.LongDescription, dvRowView.Row, enumImportTemplateColumnType.ProductLongDesc, True)
                    SetValueToDatabaseField(.Notes, dvRowView.Row, enumImportTemplateColumnType.ProdNotes, True)

                    ' Called after SOH_UOMID and CostPrice are mapped, because it reads both.
                    ProcessAllProductUnitsOfMeasure(typProduct, dvRowView, dtServerDate)

                    ' A 0 traceability falls back to DEFAULT_TRACE. If that default is missing or
                    ' not numeric, Val gives 0 and the field stays 0.
                    If .TraceabilityID = 0 Then
                        .TraceabilityID = Val(typDefaultProduct_.GetValue("DEFAULT_TRACE", EnumReturnValue.NoRecordsFound))
                        If .TraceabilityID > 0 Then clsCommonFunctions.DebugWriteline("Default Traceability Used")
                    End If
                    ' A 0 tax rate falls back to the DEFAULT_TAX value of the MANUAL_INVOICE
                    ' defaults, in the same way as traceability.
                    If .TaxRateID = 0 Then
                        .TaxRateID = Val(typDefaultManualInvoice.GetValue("DEFAULT_TAX", EnumReturnValue.NoRecordsFound))
                        If .TaxRateID > 0 Then clsCommonFunctions.DebugWriteline("Default Tax Rate Used")
                    End If

                    ' Get serial/batch length from traceability's product type if not already provided
                    If .TraceabilityID > 0 And .ProductTypeID > 0 And .SerialBatchLength = 0 Then
                        Dim prmTrace As cls_Param = _typConnection.prmParameters.GetParamClass("PROD_TRACEABILITY", .TraceabilityID)
                        ' Any one of FlagField1, FlagField4 or FlagField5 equal to 1 is enough to
                        ' take the product type's NumField7.
                        If prmTrace.FlagField1 = 1 Or prmTrace.FlagField4 = 1 Or prmTrace.FlagField5 = 1 Then
                            Dim prmProdType As cls_Param = _typConnection.prmParameters.GetParamClass("PRODUCT_TYPE", .ProductTypeID)
                            .SerialBatchLength = prmProdType.NumField7
                        End If
                    End If

                End With
                typImportedClassList.Add(typProduct)
                ProgressIncrement()

            Next
            ' ImportedClass is replaced only after the whole view is processed;
            ' WriteProductDataToDB reads this list.
            ImportedClass = typImportedClassList
            Return True
        Catch ex As Exception
            ' After an exception the result stays False and ImportedClass keeps its previous
            ' contents.
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The product's stock unit as an alternate unit of measure (conversion 1) carrying the
    ''' imported unit cost price (ProdUOMCostPrice, else the product's cost price) and unit
    ''' description (ProdUOMDescription), its list price dated dtServerDate. A product without a
    ''' stock unit, or whose list already holds that unit, is left as it is.
    ''' </summary>
    Private Sub ProcessAllProductUnitsOfMeasure(ByVal typProduct As cls_Product, ByVal dvRowView As DataRowView, ByVal dtServerDate As Date)
        Try
            ' A product with no stock unit (0 or below) gets no alternate unit added.
            If typProduct.SOH_UOMID <= 0 Then Exit Sub
            Dim lstUOMs As New List(Of cls_ProdAltUOM)
            ' The existing units are copied into a list so one can be appended; a new array is
            ' assigned back at the end.
            If typProduct.AlternateUnitOfMeasures IsNot Nothing Then lstUOMs.AddRange(typProduct.AlternateUnitOfMeasures)
            ' If the stock unit is already in the list it is not added a second time.
            If lstUOMs.Any(Function(x) x.UOMID = typProduct.SOH_UOMID) Then Exit Sub

            ' SetValueToDatabaseField writes into these Object holders. When it returns False for
            ' ProdUOMCostPrice, the product's own cost price is used instead.
            Dim oCostPrice As Object = 0.0
            Dim oDescription As Object = ""
            If Not SetValueToDatabaseField(oCostPrice, dvRowView.Row, enumImportTemplateColumnType.ProdUOMCostPrice, False) Then oCostPrice = CDbl(typProduct.CostPrice)
            ' The return value is ignored here, so the description stays "" when the column
            ' supplies nothing.
            SetValueToDatabaseField(oDescription, dvRowView.Row, enumImportTemplateColumnType.ProdUOMDescription, False)

            ' Conversion quantity is 1 because this entry is the stock unit itself; it is marked
            ' saleable.
            lstUOMs.Add(New cls_ProdAltUOM With {
                .ProductID = typProduct.ID,
                .PrincipalID = typProduct.PrincipalID,
                .UOMID = typProduct.SOH_UOMID,
                .ConversionQty = 1,
                .CostPrice = CDbl(oCostPrice),
                .Description = CStr(oDescription),
                .ListPriceDate = dtServerDate,
                .Saleable = YesNoType.Yes})
            typProduct.AlternateUnitOfMeasures = lstUOMs.ToArray
        Catch ex As Exception
            ' An exception here is reported and the product keeps its earlier unit list.
            ' WriteProductDataToClass then carries on with the same product.
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the products WriteProductDataToClass built (ImportedClass): a product whose code was
    ''' matched (ID > 0) is updated, a new one inserted, all in one transaction. An empty list or a
    ''' cancelled confirmation saves nothing and returns False.
    ''' </summary>
    Private Function WriteProductDataToDB(ByVal bSuppressConfirmationMessage As Boolean) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' TryCast gives Nothing when ImportedClass holds something other than a product list,
            ' and that case is handled like an empty list.
            Dim lstProducts As List(Of cls_Product) = TryCast(Me.ImportedClass, List(Of cls_Product))
            If lstProducts Is Nothing OrElse lstProducts.Count = 0 Then Return False
            If Not bSuppressConfirmationMessage Then
                ' Only Cancel stops the save; OK continues. A suppressed confirmation saves
                ' without asking.
                If _typConnection.chlHandler.Msg_Handler(lstProducts.Count & " products will be saved.", MsgBoxStyle.Question Or MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Return False
            End If
            ' If the transaction cannot be started, the function returns False without any
            ' message.
            If Not _typConnection.dbcConnector.BeginTransaction() Then Return False
            ProgressReset(lstProducts.Count)
            bReturn = True
            For Each typProduct As cls_Product In lstProducts
                Dim sSQL As String
                ' The ID set by WriteProductDataToClass decides between update and insert.
                If typProduct.ID > 0 Then
                    sSQL = clsProduct.GetSQL_Update_Product(typProduct, "", _typConnection)
                Else
                    sSQL = clsProduct.GetSQL_Insert_Product(typProduct, "NULL", False, _typConnection, "")
                End If
                ' An empty SQL string counts as a failure; AndAlso then skips executing it.
                bReturn = sSQL <> "" AndAlso _typConnection.dbcConnector.ExecTransaction(sSQL)
                ' The first failed product stops the loop. The products that already ran are
                ' undone by the rollback below, so nothing is partly saved.
                If Not bReturn Then Exit For
                ProgressIncrement()
            Next
            ' The commit happens only if every statement succeeded. A failed commit also goes to
            ' the rollback and error report.
            If bReturn Then bReturn = _typConnection.dbcConnector.CommitTransaction()
            If Not bReturn Then
                _typConnection.dbcConnector.RollbackTransaction()
                ' Reports the exception that the connector stored for the failed statement or
                ' commit.
                _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' Any exception, including one raised while building SQL, rolls back the open
            ' transaction and returns False.
            _typConnection.dbcConnector.RollbackTransaction()
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bReturn = False
        End Try
        Return bReturn
    End Function

#End Region

#End Region

End Class
