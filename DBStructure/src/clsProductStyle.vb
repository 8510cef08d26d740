' Stores product styles: one ProductStyle header row owns a set of products, one for each size and
' colour line. A style is edited as a cls_Product. PopulateStyleFromProduct takes the header from
' it, and GetProductFromStyle clones that product for each line, building the code and description
' from the format strings with PopulateMessageVariables. The insert and update methods write the
' header, the products, the alternate UOMs, the child groups and the saved format strings inside
' one transaction. The GetSQL methods only build statement text for the connector to run. Reads go
' through GetSQL_ProductStyle and Populate_ProductStyle, which rely on the same column names.
Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Text
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports LANTAVIAGrid.clsLANTAVIAGridSharedMethods
Imports CommonLibrary
Imports LANTAVIA_DX_Controls.clsDX_ControlMethods
Imports DevExpress.XtraGrid.Views.Grid

''' <summary>
''' All members are Shared except GetDetails, so an instance is needed only where an iGetDetails
''' lookup is required.
''' </summary>
Public Class clsProductStyle
    Implements iGetDetails
    ''' <summary>
    ''' Maps one row of the first table into a cls_ProductStyle; iRow picks the row, and 0 is the
    ''' first.
    ''' </summary>
    Public Shared Function Populate_ProductStyle(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_ProductStyle

        Dim typProductStyle As New cls_ProductStyle
        Try


            ' An empty dataset or a connector error leaves the new, unfilled object as the result,
            ' so callers get a blank style rather than Nothing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.TrueValue
                    Exit Try
                Case TrueFalseErrorType.ErrorValue
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Exit Try
            End Select
            With dtsDataset.Tables(0).Rows(iRow)
                typProductStyle.ID = CLng(.Item("ID"))
                typProductStyle.Code = .Item("Code").ToString
                typProductStyle.Description = .Item("Description").ToString
                typProductStyle.Active = CType(.Item("Active"), YesNoType)
                ' Only the two date columns are tested for DBNull. A null in ID, CreatedByID or
                ' LastUserID makes CLng throw, and the Catch then returns whatever fields were
                ' already set.
                If Not (IsDBNull(.Item("DateCreated"))) Then
                    typProductStyle.DateCreated = CDate(.Item("DateCreated"))
                End If
                typProductStyle.CreatedByID = CLng(.Item("CreatedByID"))
                If Not (IsDBNull(.Item("LastUpdated"))) Then
                    typProductStyle.LastUpdated = CDate(.Item("LastUpdated"))
                End If
                typProductStyle.LastUserID = CLng(.Item("LastUserID"))
            End With
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return typProductStyle
    End Function
    ''' <summary>
    ''' Saves an edited style and syncs every product generated from its lines. When bWithinTxn is
    ''' True the caller owns the transaction, and this method neither begins, commits nor rolls
    ''' back.
    ''' </summary>
    Public Shared Function UpdateProductStyle(ByVal typProduct As cls_Product, ByVal typConnection As IConnectionVars, ByVal bWithinTxn As Boolean) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim strSQL As String = ""
            ' The header is taken from the product itself, so the product's Code and
            ' LongDescription become the style's Code and Description.
            Dim typStyle As cls_ProductStyle = PopulateStyleFromProduct(typProduct, typConnection)
            If Not bWithinTxn Then Call typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Update_ProductStyle(typStyle, typConnection)
            bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)
            For Each typLine As cls_ProductStyleLine In typProduct.ProductStyleLines
                ' Each step stores its result in bReturnValue, and checking it at the top of the
                ' loop stops all line work once the header UPDATE or an earlier line has failed.
                If Not bReturnValue Then Exit For
                Dim typProd As cls_Product
                ' A ProductID of 0 marks a line added since the last save; its new product ID is
                ' written back onto the line so a later save takes the update branch.
                If typLine.ProductID = 0 Then ' new line
                    typProd = GetProductFromStyle(typProduct, typStyle, typLine, typConnection)
                    bReturnValue = clsProduct.InsertProduct(typProd, typConnection, True, Nothing, False, False)
                    If Not bReturnValue Then Exit For
                    typLine.ProductID = typProd.ID
                Else ' existing line
                    ' Existing lines are rebuilt from the current template product, then pointed
                    ' back at their stored ID. The line's own Active flag overrides the one copied
                    ' from the template.
                    typProd = GetProductFromStyle(typProduct, typStyle, typLine, typConnection)
                    typProd.ID = typLine.ProductID
                    typProd.Active = typLine.Active
                    typProd.ProductStyleID = typProduct.ProductStyleID
                    strSQL = clsProduct.GetSQL_Update_Product(typProd, "", typConnection)
                    bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)
                    ' Deactivating a line also deactivates that product's WMS_ProdWH rows.
                    ' Reactivating a line does not turn them back on here.
                    If bReturnValue And typLine.Active = YesNoType.No Then
                        strSQL = "UPDATE WMS_ProdWH SET Active = " & CType(YesNoType.No, Integer) & " WHERE ProductID = " & typLine.ProductID
                        bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)
                    End If

                    If bReturnValue Then ' Update alternate UOMs and barcodes..
                        ' Only UOMs that have a barcode entry on this line are written. The
                        ' parent's UOM objects are reused and changed for each line in turn, so
                        ' their ProductID and GTINBarcode end up holding the last line's values.
                        For Each typAltUOM As cls_ProdAltUOM In typProduct.AlternateUnitOfMeasures
                            If typLine.Barcodes.ContainsKey(typAltUOM.UOMID) Then
                                typAltUOM.ProductID = typLine.ProductID
                                typAltUOM.GTINBarcode = typLine.Barcodes(typAltUOM.UOMID)
                                ' Builds a single batch that looks up the ProdAltUOM row by
                                ' ProductID and UOMID and updates it through @ProductAltUOMID when
                                ' found, otherwise inserts it. The updater is told which variable
                                ' holds the row ID.
                                strSQL = " DECLARE @ProdAltUOMID AS Bigint " & vbNewLine
                                strSQL &= " SET @ProdAltUOMID = (SELECT ID FROM ProdAltUOM WHERE ProductID = " & typLine.ProductID & " AND UOMID = " & typAltUOM.UOMID & ") "
                                strSQL &= "IF @ProdAltUOMID IS NOT NULL" & vbNewLine
                                strSQL &= " BEGIN " & vbNewLine
                                strSQL &= clsProdAltUOM.GetSQL_Update_ProdAltUOM(typAltUOM, typConnection, "@ProdAltUOMID") & vbNewLine
                                strSQL &= " END  " & vbNewLine
                                strSQL &= " ELSE " & vbNewLine
                                strSQL &= " BEGIN " & vbNewLine
                                strSQL &= clsProdAltUOM.GetSQL_Insert_ProdAltUOM(typAltUOM, "", typConnection) & vbNewLine
                                strSQL &= " END " & vbNewLine
                                bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)
                                ' This Exit For leaves only the UOM loop; the False result then
                                ' skips UpdateOtherChildGroups, and the check below leaves the
                                ' line loop.
                                If Not bReturnValue Then
                                    Exit For
                                End If
                            End If

                        Next

                    End If
                    If bReturnValue Then
                        bReturnValue = UpdateOtherChildGroups(typProduct, typProd, typConnection)
                    End If
                    If Not bReturnValue Then
                        Exit For
                    End If
                End If
            Next
            ' The style's code and description format templates are saved in two Param rows under
            ' PRODUCT_STYLE_FORMAT (codes CODE_FORMAT and DESCRIPTION_FORMAT). The Description <>
            ' filter means a row is touched, along with its LastUpdated and user, only when the
            ' template really changed.
            strSQL = "UPDATE Param SET Description = " & typConnection.dbcConnector.Str2SQL(typProduct._ProductStyleCodeFormat)
            strSQL &= ", LastUpdated = GetDate(), USerID = " & typConnection.chlHandler.UserID
            strSQL &= " FROM Param WHERE Param = " & typConnection.dbcConnector.Str2SQL("PRODUCT_STYLE_FORMAT")
            strSQL &= " AND Code = " & typConnection.dbcConnector.Str2SQL("CODE_FORMAT")
            strSQL &= " AND Description <> " & typConnection.dbcConnector.Str2SQL(typProduct._ProductStyleCodeFormat) & vbNewLine
            strSQL &= "UPDATE Param SET Description = " & typConnection.dbcConnector.Str2SQL(typProduct._ProductStyleDescriptionFormat)
            strSQL &= ", LastUpdated = GetDate(), USerID = " & typConnection.chlHandler.UserID
            strSQL &= " FROM Param WHERE Param = " & typConnection.dbcConnector.Str2SQL("PRODUCT_STYLE_FORMAT")
            strSQL &= " AND Code = " & typConnection.dbcConnector.Str2SQL("DESCRIPTION_FORMAT")
            strSQL &= " AND Description <> " & typConnection.dbcConnector.Str2SQL(typProduct._ProductStyleDescriptionFormat)
            ' The batch is built in all cases but runs only when everything before it succeeded.
            If bReturnValue Then bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)
            If Not bWithinTxn Then
                ' A failed commit falls into the rollback branch below, just like a failed
                ' statement.
                If bReturnValue Then bReturnValue = typConnection.dbcConnector.CommitTransaction()
                If Not bReturnValue Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                End If
            End If
        Catch excError As Exception
            ' On an exception, rollback happens only when this method opened the transaction;
            ' otherwise the caller must undo it.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
            bReturnValue = False
        End Try
        Return bReturnValue
    End Function
    ''' <summary>
    ''' Copies the parent's description file, reporting groups and kit components onto one existing
    ''' child product. It returns False as soon as any save fails, and also after an exception.
    ''' </summary>
    Private Shared Function UpdateOtherChildGroups(ByVal typParentProd As cls_Product, ByVal typChildProduct As cls_Product, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            ' Update Product Description
            typChildProduct.ProductDescription = clsProductDescription.GetProductDescription(typChildProduct.ID, typConnection)
            typChildProduct.ProductDescription.FileContents = typParentProd.ProductDescription.FileContents
            typChildProduct.ProductDescription.ProductID = typChildProduct.ID
            If Not clsProductDescription.SaveProductDescription(typChildProduct.ProductDescription, typConnection) Then
                Return False
            End If
            ' The parent's group objects are retargeted to the child's ID before saving for the
            ' child. Each later child overwrites ProductID again.
            For Each typGroup As cls_ProdReportGroup In typParentProd.ReportingGroups
                typGroup.ProductID = typChildProduct.ID
            Next
            If Not clsProdReportGroup.SaveProductGroups(typChildProduct, typConnection) Then Return False

            ' Kit rows are only processed when the parent is flagged as a kit and has at least one
            ' component.
            If typParentProd.IsKitProduct = YesNoType.Yes AndAlso typParentProd.KitProducts.Length > 0 Then
                For Each typKitProd As cls_ProdKitProd In typParentProd.KitProducts
                    typKitProd.ProductID = typChildProduct.ID
                    ' The three cases are: a component with a kit product and an existing row is
                    ' updated; one with a kit product and no row is inserted; a row with no kit
                    ' product left is updated with ProductID 0, which unlinks it from the child.
                    If typKitProd.KitProductID > 0 Then
                        If typKitProd.ID > 0 Then
                            strSQL &= clsProdKitProd.GetSQL_Update_ProdKitProd(typKitProd, typConnection)
                        Else
                            strSQL &= clsProdKitProd.GetSQL_Insert_ProdKitProd(typKitProd, typConnection)
                        End If
                    ElseIf typKitProd.ID > 0 Then
                        ' Because this zeroes ProductID on the parent's shared object, the next
                        ' child's pass sets it again at the top of the loop.
                        typKitProd.ProductID = 0
                        strSQL &= clsProdKitProd.GetSQL_Update_ProdKitProd(typKitProd, typConnection)
                    End If
                Next
                ' All kit statements run as one batch, and nothing runs when no row qualified.
                If strSQL <> "" AndAlso Not typConnection.dbcConnector.ExecTransaction(strSQL) Then Return False
            End If
            Return True
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Builds an unsaved product for one style line by cloning the template product. On an
    ''' exception the partly filled clone, or a blank product, is returned.
    ''' </summary>
    Private Shared Function GetProductFromStyle(ByVal typProduct As cls_Product, ByVal typProductStyle As cls_ProductStyle, ByVal typLine As cls_ProductStyleLine, ByVal typConnection As IConnectionVars) As cls_Product
        Dim typReturnProduct As New cls_Product
        Try
            typReturnProduct = CType(typProduct.Clone, cls_Product)
            ' ID 0 marks the clone as new; UpdateProductStyle sets the real ID afterwards for
            ' existing lines.
            typReturnProduct.ID = 0
            ' Example: a code format "<<STYLE_CODE>>-<<COLOUR_CODE>>-<<SIZE_CODE>>", style code
            ' TS01, colour code RED and size code M give the product code "TS01-RED-M".
            typReturnProduct.Code = PopulateMessageVariables(typProduct._ProductStyleCodeFormat, typProductStyle, typLine.SizeID, typLine.ColourID, typConnection)
            typReturnProduct.LongDescription = PopulateMessageVariables(typProduct._ProductStyleDescriptionFormat, typProductStyle, typLine.SizeID, typLine.ColourID, typConnection)
            typReturnProduct.ProductSizeID = typLine.SizeID
            typReturnProduct.ProductColourID = typLine.ColourID
            typReturnProduct.ProductStyleID = typProductStyle.ID
            For Each typAltUOM As cls_ProdAltUOM In typReturnProduct.AlternateUnitOfMeasures
                ' UOM IDs and ProductIDs are cleared so an insert creates new UOM rows for the new
                ' product instead of pointing at the template's rows. A line barcode replaces the
                ' cloned barcode only for UOMs it lists.
                typAltUOM.ID = 0
                typAltUOM.ProductID = 0
                If typLine.Barcodes.ContainsKey(typAltUOM.UOMID) Then
                    typAltUOM.GTINBarcode = typLine.Barcodes(typAltUOM.UOMID)
                End If
            Next
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return typReturnProduct
    End Function
    ''' <summary>
    ''' Inserts a style header, then one product for each line, within one transaction unless the
    ''' caller supplies one. On success typStyleProduct.ID holds the new style ID and each line
    ''' holds its new ProductID.
    ''' </summary>
    Public Shared Function InsertProductStyle(ByVal typStyleProduct As cls_Product, ByVal typConnection As IConnectionVars, ByVal bWithinTxn As Boolean) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim strSQL As String = ""
            Dim strUpdateProdCode As String = ""
            Dim typProductStyle As New cls_ProductStyle
            typProductStyle = PopulateStyleFromProduct(typStyleProduct, typConnection)
            Dim typAutoCode As New clsDefaultValueVar(typConnection, "PRODUCT")
            Dim bAutoGenerateStyleCode As Boolean = Val(typAutoCode.GetValue("AUTO_GENERATE_PRODUCT_CODE", EnumReturnValue.Value)) = clsYesNoVar.Yes(typConnection)
            If typProductStyle.Code = "" And bAutoGenerateStyleCode Then ' Generate Product Style Code for insert
                Dim typParam As cls_Param = clsParamVar.GetClass(typConnection, "AUTO_NUMBER", ReturnTypes.CODE, "PRODUCT", False)
                ' NumField2 of the AUTO_NUMBER PRODUCT parameter is used as the lower bound for
                ' both number searches below.
                Dim lOriginalCode As Long = CLng(ManageParameters.clsParam.GetParam(typParam.ID, typParam.Param, CType(typConnection.chlHandler, Handler)).NumField2)
                ' Builds a T-SQL prefix that computes the next product number and the next style
                ' number, then keeps the larger one in @ProductStyleCode. Both variables are
                ' Nvarchar, so the CASE compares text character by character: for example, "99"
                ' ranks above "100".
                strUpdateProdCode = "DECLARE @ProductCode AS Nvarchar(20)"
                strUpdateProdCode &= " SET @ProductCode = ("
                strUpdateProdCode &= clsCommonFunctions.GenerateNumber(typConnection, "PRODUCT", "", "", False, "AND [Code] >= " & typConnection.dbcConnector.Str2SQL(CStr(lOriginalCode)), 0, False) ' Uses lOriginalCode on the where to avoid trying to change '5' to '0' and back
                strUpdateProdCode &= " ) "
                strUpdateProdCode &= vbNewLine
                strUpdateProdCode &= "DECLARE @ProductStyleCode AS Nvarchar(20)"
                strUpdateProdCode &= " SET @ProductStyleCode = ("
                strUpdateProdCode &= clsCommonFunctions.GenerateNumber(typConnection, "PRODUCT_STYLE", "", "", False, "AND [Code] >= " & typConnection.dbcConnector.Str2SQL(CStr(lOriginalCode)), 0, False) ' Uses lOriginalCode on the where to avoid trying to change '5' to '0' and back
                strUpdateProdCode &= " ) "
                strUpdateProdCode &= vbNewLine
                strUpdateProdCode &= "SELECT @ProductStyleCode = CASE WHEN @ProductCode > @ProductStyleCode THEN @ProductCode ELSE @ProductStyleCode END"
                strUpdateProdCode &= vbNewLine
            End If
            If Not bWithinTxn Then Call typConnection.dbcConnector.BeginTransaction()
            ' With a non-empty prefix the generated INSERT uses @ProductStyleCode, so the prefix
            ' and the INSERT must run in the same batch.
            strSQL = GetSQL_Insert_ProductStyle(typProductStyle, typConnection, strUpdateProdCode)
            bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bReturnValue Then
                ' The new ID is read from the connector's Identity right after the INSERT. With
                ' auto-generation on, the code is read back from the stored row so the product
                ' code formats below use the generated code.
                typProductStyle.ID = typConnection.dbcConnector.Identity
                typStyleProduct.ID = typProductStyle.ID
                If bAutoGenerateStyleCode Then typProductStyle.Code = GetProductStyle(typProductStyle.ID, typConnection).Code
            End If
            For Each typLine As cls_ProductStyleLine In typStyleProduct.ProductStyleLines
                If Not bReturnValue Then Exit For
                ' Each line's product is built from the saved style, so <<STYLE_CODE>> resolves to
                ' the final code.
                Dim typProd As cls_Product = GetProductFromStyle(typStyleProduct, typProductStyle, typLine, typConnection)
                bReturnValue = clsProduct.InsertProduct(typProd, typConnection, True, Nothing, False, False)
                If Not bReturnValue Then Exit For
                typLine.ProductID = typProd.ID
            Next
            If Not bWithinTxn Then
                If bReturnValue Then bReturnValue = typConnection.dbcConnector.CommitTransaction()
                If Not bReturnValue Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    ' The connector's error is cleared after reporting, so a later call does not
                    ' report it again.
                    typConnection.dbcConnector.ClearErrorException()

                End If
            End If
        Catch excError As Exception
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
            bReturnValue = False
        End Try
        Return bReturnValue
    End Function
    ''' <summary>
    ''' Copies the header fields from the product into a new style. A LastUserID or CreatedByID of 0
    ''' falls back to the current handler's user.
    ''' </summary>
    Private Shared Function PopulateStyleFromProduct(ByVal typProduct As cls_Product, ByVal typConnection As IConnectionVars) As cls_ProductStyle
        Dim typStyle As New cls_ProductStyle
        Try
            With typStyle
                .ID = typProduct.ProductStyleID
                .Code = typProduct.Code
                .Description = typProduct.LongDescription
                .LastUpdated = typProduct.LastUpdated
                .LastUserID = typProduct.UpdatedByID
                If .LastUserID = 0 Then .LastUserID = typConnection.chlHandler.UserID
                .DateCreated = typProduct.DateCreated
                .CreatedByID = typProduct.CreatedByID
                If .CreatedByID = 0 Then .CreatedByID = typConnection.chlHandler.UserID
                .Active = typProduct.Active
            End With
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return typStyle
    End Function
    ''' <summary>
    ''' Fills the template tokens in sFormat: style code and description from the style, and colour
    ''' and size code and description looked up by ID in the PRODUCT_COLOUR and PRODUCT_SIZE
    ''' parameter lists. sFormat is ByRef but is only read, since the StringBuilder works on a copy.
    ''' </summary>
    Public Shared Function PopulateMessageVariables(ByRef sFormat As String, ByVal typProductStyle As cls_ProductStyle, ByVal lSizeID As Long, ByVal lColourID As Long, ByVal typConnection As IConnectionVars) As String
        Dim strReturnValue As String
        Try
            Dim sbSQL As New Text.StringBuilder(sFormat)
            sbSQL.Replace("<<STYLE_CODE>>", typProductStyle.Code)
            sbSQL.Replace("<<STYLE_DESCRIPTION>>", typProductStyle.Description)
            sbSQL.Replace("<<COLOUR_CODE>>", clsParamVar.GetValue(typConnection, "PRODUCT_COLOUR", ReturnTypes.ID, lColourID, ReturnTypes.CODE, False, False))
            sbSQL.Replace("<<COLOUR_DESCRIPTION>>", clsParamVar.GetValue(typConnection, "PRODUCT_COLOUR", ReturnTypes.ID, lColourID, ReturnTypes.DESCRIPTION, False, False))
            sbSQL.Replace("<<SIZE_CODE>>", clsParamVar.GetValue(typConnection, "PRODUCT_SIZE", ReturnTypes.ID, lSizeID, ReturnTypes.CODE, False, False))
            sbSQL.Replace("<<SIZE_DESCRIPTION>>", clsParamVar.GetValue(typConnection, "PRODUCT_SIZE", ReturnTypes.ID, lSizeID, ReturnTypes.DESCRIPTION, False, False))
            strReturnValue = sbSQL.ToString
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
            ' On an exception the returned text is CStr(False), that is "False".
            strReturnValue = CStr(False)
        End Try
        Return strReturnValue
    End Function
    Public Shared Function GetSQL_Insert_ProductStyle(ByVal typProductStyle As cls_ProductStyle, ByVal typConnection As IConnectionVars, ByVal sProductCodeSQL As String) As String
        Dim strSQL As String = ""
        Try
            With typProductStyle
                If sProductCodeSQL <> "" Then
                    strSQL &= sProductCodeSQL & vbNewLine
                End If
                strSQL &= " INSERT INTO [ProductStyle] "
                strSQL &= " ( "
                strSQL &= "  [Code] "
                strSQL &= ", [Description] "
                strSQL &= ", [Active] "
                strSQL &= ", [DateCreated] "
                strSQL &= ", [CreatedByID] "
                strSQL &= ", [LastUpdated] "
                strSQL &= ", [LastUserID] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                If sProductCodeSQL <> "" Then
                    strSQL &= "  @ProductStyleCode "
                Else
                    strSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                End If
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL &= ", " & CType(.Active, Integer)
                ' DateCreated and LastUpdated come from the server clock, so the object's own date
                ' values are never written.
                strSQL &= ", GetDate() "
                strSQL &= ", " & .CreatedByID
                strSQL &= ", getdate() "
                strSQL &= ", " & .LastUserID
                strSQL &= " ) "
            End With
        Catch excError As Exception
            ' When building fails, the returned text is an EXEC LogCriticalError call naming this
            ' method, so running the result logs the failure instead of running a half-built
            ' statement.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Updates the header by ID. DateCreated and CreatedByID are left out, so they keep their
    ''' inserted values.
    ''' </summary>
    Public Shared Function GetSQL_Update_ProductStyle(ByVal typProductStyle As cls_ProductStyle, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typProductStyle
                strSQL = " UPDATE [ProductStyle] "
                strSQL &= " SET "
                strSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                strSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL &= ", [Active] = " & CType(.Active, Integer)
                strSQL &= ", [LastUpdated] = getdate() "
                strSQL &= ", [LastUserID] = " & .LastUserID
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With
        Catch excError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Builds the DELETE for one header row by ID; rows in other tables that refer to it are not
    ''' touched by this statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ProductStyle(ByVal typProductStyle As cls_ProductStyle, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [ProductStyle] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typProductStyle.ID
        Catch excError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' sCondition is appended after FROM as it stands, so it must bring its own leading space and
    ''' WHERE or ORDER BY. The column names must match what Populate_ProductStyle reads.
    ''' </summary>
    Public Shared Function GetSQL_ProductStyle(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [Code] "
            strSQL &= ", [Description] "
            strSQL &= ", [Active] "
            strSQL &= ", [DateCreated] "
            strSQL &= ", [CreatedByID] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [LastUserID] "
            strSQL &= " FROM [ProductStyle] "
            strSQL &= sCondition
        Catch excError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Overload resolution on Long versus String picks this one for ID lookups; it forwards a WHERE
    ''' clause to the String overload.
    ''' </summary>
    Public Shared Function GetProductStyle(ByVal lProductStyleID As Long, ByVal typConnection As IConnectionVars) As cls_ProductStyle
        Dim typReturnProductStyle As New cls_ProductStyle
        Try
            typReturnProductStyle = GetProductStyle(" WHERE [ID] = " & lProductStyleID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return typReturnProductStyle
    End Function

    Public Shared Function GetProductStyle(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_ProductStyle
        Dim typReturnProductStyle As New cls_ProductStyle
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_ProductStyle(typConnection, sSearchClause)
            ' Only the first row is mapped; no match gives a blank style whose ID is the type's
            ' default.
            typReturnProductStyle = Populate_ProductStyle(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return typReturnProductStyle
    End Function
    ''' <summary>
    ''' Duplicate-code check. lExceptID excludes the record being edited so it does not count as its
    ''' own duplicate, and the default 0 excludes no row with a non-zero ID.
    ''' </summary>
    Public Shared Function IsExist_ProductStyle(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_ProductStyle(typConnection, " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' A query error and an empty result both return False, so callers cannot tell "no
                ' duplicate" from "could not check".
                Case TrueFalseErrorType.ErrorValue
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                Case TrueFalseErrorType.TrueValue
                    Return False
                Case TrueFalseErrorType.FalseValue
                    Return True
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return bReturnValue
    End Function
    ''' <summary>
    ''' Rebuilds the editable form of a style: loads a product stored under this style, then
    ''' overlays the header's code, description, active flag and audit fields, the same fields
    ''' PopulateStyleFromProduct later reads back. Returns Nothing after an exception.
    ''' </summary>
    Public Shared Function GetProductStyleProductDetails(ByVal lProductStyleID As Long, ByVal typConnection As IConnectionVars) As cls_Product
        Try
            Dim typProd As cls_Product = clsProduct.GetProduct(typConnection, "WHERE ProductStyleID = " & lProductStyleID, True, True)
            Dim typStyle As cls_ProductStyle = clsProductStyle.GetProductStyle(lProductStyleID, typConnection)
            With typStyle
                typProd.Code = .Code
                typProd.LongDescription = .Description
                typProd.Active = .Active
                typProd.LastUpdated = .LastUpdated
                typProd.CreatedByID = .CreatedByID
                typProd.UpdatedByID = .LastUserID
            End With
            Return typProd
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The lookup runs against the ProductStyle table, matching its Code and Description columns;
    ''' sSearch1 and sSearch2 are not passed on.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "ProductStyle", "Code", "Description", False, "", chlHandler, "")
        Catch excError As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return False
    End Function
    Public Shared Function GetProductStyleSalesUOM(ByVal lProductStyleID As Long, ByVal typConnection As IConnectionVars) As Long
        Try
            Dim strSQL As String = ""
            ' TOP 1 without ORDER BY takes the sales UOM of whichever product of the style the
            ' server returns first.
            strSQL = "SELECT TOP 1 Product.Sales_UOMID FROM Product WHERE ProductStyleID = " & lProductStyleID
            Dim dtsProductUOM As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsProductUOM)
                Case TrueFalseErrorType.TrueValue
                    ' An empty result or a query error falls through to return 0, as does an
                    ' exception, for example from CLng on a null Sales_UOMID.
                    Exit Try
                Case TrueFalseErrorType.ErrorValue
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Exit Try
            End Select
            Return CLng(dtsProductUOM.Tables(0).Rows(0)("Sales_UOMID"))
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return 0
    End Function
End Class
