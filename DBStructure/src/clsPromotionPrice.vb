' Loads, saves and looks up promotion price records in the PromotionPrice table. Reads go through
' GetPromotionPrice, which asks GetSQL_PromotionPrice for the query text, runs it on
' typConnection.dbcConnector and passes the DataSet to Populate_PromotionPrice to fill a single
' cls_PromotionPrice. Insert and update open a transaction and execute the header SQL. They then
' call four save methods on other classes in a fixed order, and commit only if every step returned
' True; otherwise they roll back. Failures are reported through chlHandler.Err_Handler instead of
' being thrown, so callers get a blank object, an empty SQL string or False. GetDetails serves the
' text-box lookup interface, resolving an ID, code or description to a single record.
Imports CentralHandlerLibrary.Handler
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports System.Reflection
Imports System.Windows.Forms
''' <summary>
''' Every member except GetDetails is Shared and takes the connection as a parameter, so the class
''' holds no state of its own. An instance is needed only so it can be handed to AdvancedTextBox as
''' its iGetDetails provider.
''' </summary>
Public Class clsPromotionPrice : Implements AdvancedTextBox.iGetDetails
    ''' <summary>
    ''' Returns the record in row lRow of the first table, or a new blank cls_PromotionPrice when
    ''' the set is empty, unreadable or the row cannot be read. Because every failure path ends at
    ''' the final Return, callers cannot tell "not found" from "error" by the result alone and must
    ''' test the returned ID.
    ''' </summary>
    Public Shared Function Populate_PromotionPrice(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As cls_PromotionPrice
        Try

            ' This first test only separates the error state from the others; the emptiness check
            ' follows inside.
            If Not typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error Then


                ' For an empty set, Exit Try skips the row read and lands on the final Return,
                ' which hands back a blank object.
                If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) Then Exit Try
                ' lRow picks the row; the default 0 takes the first. A row index past the end
                ' throws, which is caught below, and the blank object is returned.
                Return Populate_PromotionPrice(dtsDataset.Tables(0).Rows(lRow), typConnection)
            Else
                ' Nothing was thrown here, so the error is taken from the exception the connector
                ' kept from its last failed operation.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        ' Reached on the empty, error and exception paths. DoesPromotionCodeExist tests ID > 0 on
        ' a result that comes through this method to tell a found record from this blank one.
        Return (New cls_PromotionPrice)
    End Function
    ''' <summary>
    ''' Copies each column of the row into a new cls_PromotionPrice by column name, so the row must
    ''' carry every column named here, as the SELECT in GetSQL_PromotionPrice provides. The object
    ''' is created before the Try. If a column is missing or a value cannot be converted, the
    ''' exception is reported and the object is still returned, with the fields before the failing
    ''' one set and the rest left at their defaults.
    ''' </summary>
    Public Shared Function Populate_PromotionPrice(ByVal rowPromoPrice As DataRow, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_PromotionPrice
        Dim typPromotionPrice As New cls_PromotionPrice()
        Try
            With rowPromoPrice
                ' Values are assigned straight from the row without a cast, relying on VB's
                ' implicit conversion to the property types.
                typPromotionPrice.ID = .Item("ID")
                ' ToString turns a DBNull into an empty string, so Code and Description need no
                ' null check.
                typPromotionPrice.Code = .Item("Code").ToString
                ' Only the four date columns are guarded. When one is NULL, the assignment is
                ' skipped and the property keeps the default of a new cls_PromotionPrice.
                If Not IsDBNull(.Item("EffectiveDate")) Then
                    typPromotionPrice.EffectiveDate = .Item("EffectiveDate")
                End If
                If Not IsDBNull(.Item("EndDate")) Then
                    typPromotionPrice.EndDate = .Item("EndDate")
                End If
                typPromotionPrice.Description = .Item("Description").ToString
                typPromotionPrice.EnteredByID = .Item("EnteredByID")
                If Not IsDBNull(.Item("EnteredDate")) Then
                    typPromotionPrice.EnteredDate = .Item("EnteredDate")
                End If
                If Not IsDBNull(.Item("LastUpdated")) Then
                    typPromotionPrice.LastUpdated = .Item("LastUpdated")
                End If
                typPromotionPrice.LastUpdatedByID = .Item("LastUpdatedByID")
                typPromotionPrice.Active = .Item("Active")
                typPromotionPrice.CustomerGroupID = .Item("CustomerGroupID")
                typPromotionPrice.CustomerID = .Item("CustomerID")
                typPromotionPrice.CreditorID = .Item("CreditorID")
                typPromotionPrice.CreditorGroupID = .Item("CreditorGroupID")
                typPromotionPrice.PriceType = .Item("PriceType")
                typPromotionPrice.ProductID = .Item("ProductID")
                typPromotionPrice.ProductGroupID = .Item("ProductGroupID")
                typPromotionPrice.ProductStyleID = .Item("ProductStyleID")
                typPromotionPrice.Qty = .Item("Qty")
                typPromotionPrice.UOMID = .Item("UOMID")
                typPromotionPrice.LimitRepeatFlag = .Item("LimitRepeatFlag")
                typPromotionPrice.MaxRepeats = .Item("MaxRepeats")
                typPromotionPrice.WarehouseID = .Item("WarehouseID")
                typPromotionPrice.PromotionTypeID = .Item("PromotionTypeID")
                typPromotionPrice.FreeQty = .Item("FreeQty")
                typPromotionPrice.Discount = .Item("Discount")
                typPromotionPrice.IsPercentageDiscount = .Item("IsPercentageDiscount")
                typPromotionPrice.SupplyAltProdGroupID = .Item("SupplyAltProdGroupID")
                typPromotionPrice.SupplyAltProductID = .Item("SupplyAltProductID")
                typPromotionPrice.SupplyAltProductStyleID = .Item("SupplyAltProductStyleID")
                typPromotionPrice.SupplyAltUOMID = .Item("SupplyAltUOMID")
                typPromotionPrice.SupplyAltPrice = .Item("SupplyAltPrice")
                typPromotionPrice.SupplyAltDiscount = .Item("SupplyAltDiscount")
                typPromotionPrice.SupplyAltDiscountPercFlag = .Item("SupplyAltDiscountPercFlag")
                typPromotionPrice.SupplyAltQty = .Item("SupplyAltQty")
                typPromotionPrice.SupplierInitiatedFlag = .Item("SupplierInitiatedFlag")
                typPromotionPrice.SupplierID = .Item("SupplierID")
                typPromotionPrice.SupplierCreditClaimID = .Item("SupplierCreditClaimID")
                typPromotionPrice.MultipleProductsFlag = .Item("MultipleProductsFlag")
                typPromotionPrice.MultipleCustomersFlag = .Item("MultipleCustomersFlag")
                typPromotionPrice.MultipleAltProductsFlag = .Item("MultipleAltProductsFlag")
                typPromotionPrice.AllProductsFlag = .Item("AllProductsFlag")

            End With
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return (typPromotionPrice)
    End Function
    ''' <summary>
    ''' Writes an edited promotion and all its child lists as one unit. The steps run in this order:
    ''' UPDATE the header, save customer exclusions, products, customers and alternative products,
    ''' then commit. The result variable is passed along the chain, and each step runs only if every
    ''' earlier one returned True. The first False stops the rest and leads to a rollback.
    ''' </summary>
    Public Shared Function UpdatePromotionPrice(ByVal typPromotionPrice As cls_PromotionPrice, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        UpdatePromotionPrice = False
        Try
            Dim sSQL As String = ""

            ' If the transaction cannot be started, the result stays False. Every step below is
            ' then skipped and the failure block runs.
            If typConnection.dbcConnector.BeginTransaction() Then
                sSQL = GetSQL_Update_PromotionPrice(typPromotionPrice, typConnection)
                UpdatePromotionPrice = typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            If UpdatePromotionPrice Then
                ' The child saves receive the same typConnection while the transaction opened
                ' above is still pending. The commit further down happens only after all four have
                ' reported success.
                UpdatePromotionPrice = clsPromotionPriceCustExclusion.SavePromotionPriceCustExclusions(typPromotionPrice, typConnection)
            End If

            If UpdatePromotionPrice Then
                UpdatePromotionPrice = clsPromotionPriceProduct.SavePromotionProducts(typPromotionPrice, typConnection)
            End If

            If UpdatePromotionPrice Then
                UpdatePromotionPrice = clsPromotionPriceCustomer.SavePromotionPriceCustomers(typPromotionPrice, typConnection)
            End If

            If UpdatePromotionPrice Then
                UpdatePromotionPrice = clsPromotionPriceAltProduct.SavePromotionPriceAltProducts(typPromotionPrice, typConnection)
            End If

            If UpdatePromotionPrice Then
                ' The commit's own result is kept, so a failed commit also counts as failure and
                ' triggers the rollback below.
                UpdatePromotionPrice = typConnection.dbcConnector.CommitTransaction()
            End If

            ' A False from any step, including the commit, reaches here. The connector's stored
            ' exception is reported because no .NET exception was raised.
            If Not UpdatePromotionPrice Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            ' An exception thrown part-way through also rolls back, so a half-saved header without
            ' its child rows is not left committed.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return UpdatePromotionPrice
    End Function
    ''' <summary>
    ''' Mirrors UpdatePromotionPrice, except that the header is inserted and the new key is copied
    ''' back onto the object before any child list is saved.
    ''' </summary>
    Public Shared Function InsertPromotionPrice(ByVal typPromotionPrice As cls_PromotionPrice, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        InsertPromotionPrice = False
        Try
            Dim sSQL As String = ""

            If typConnection.dbcConnector.BeginTransaction() Then
                sSQL = GetSQL_Insert_PromotionPrice(typPromotionPrice, typConnection)
                ' The INSERT leaves out ID, so the database assigns it; the line below reads that
                ' value back.
                InsertPromotionPrice = typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            If InsertPromotionPrice Then
                ' Identity is read directly after the INSERT and before the child saves, which
                ' need the new ID to link their rows. Running any other statement first could
                ' change the value Identity reports. If a later step fails, the object keeps this
                ' ID even though the rollback removes the row.
                typPromotionPrice.ID = typConnection.dbcConnector.Identity
            End If

            If InsertPromotionPrice Then
                InsertPromotionPrice = clsPromotionPriceCustExclusion.SavePromotionPriceCustExclusions(typPromotionPrice, typConnection)
            End If

            If InsertPromotionPrice Then
                InsertPromotionPrice = clsPromotionPriceProduct.SavePromotionProducts(typPromotionPrice, typConnection)
            End If

            If InsertPromotionPrice Then
                InsertPromotionPrice = clsPromotionPriceCustomer.SavePromotionPriceCustomers(typPromotionPrice, typConnection)
            End If

            If InsertPromotionPrice Then
                InsertPromotionPrice = clsPromotionPriceAltProduct.SavePromotionPriceAltProducts(typPromotionPrice, typConnection)
            End If

            If InsertPromotionPrice Then
                InsertPromotionPrice = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not InsertPromotionPrice Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return InsertPromotionPrice
    End Function
    ''' <summary>
    ''' Builds the INSERT text by concatenation. The 41 names in the column list and the 41 entries
    ''' in the VALUES list pair up by position, so a column added, removed or moved in one list must
    ''' change in the other at the same place. Code and Description go through Str2SQL and the two
    ''' dates through Date2SQL. Every other field is appended as VB converts it to text, for example
    ''' Qty = 12 appends ", 12".
    ''' </summary>
    Public Shared Function GetSQL_Insert_PromotionPrice(ByVal typPromotionPrice As cls_PromotionPrice, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Insert_PromotionPrice = ""
        Try
            With typPromotionPrice
                GetSQL_Insert_PromotionPrice = " INSERT INTO [PromotionPrice] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & " ( "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & "  [Code] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [EffectiveDate] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [EndDate] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [Description] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [EnteredByID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [EnteredDate] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [LastUpdated] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [LastUpdatedByID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [Active] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [CustomerGroupID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [CustomerID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [CreditorID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [CreditorGroupID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [PriceType] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [ProductID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [ProductGroupID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [ProductStyleID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [Qty] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [UOMID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [LimitRepeatFlag] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [MaxRepeats] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [WarehouseID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [PromotionTypeID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [FreeQty] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [Discount] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [IsPercentageDiscount] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [SupplyAltProdGroupID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [SupplyAltProductID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [SupplyAltProductStyleID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [SupplyAltUOMID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [SupplyAltPrice] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [SupplyAltDiscount] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [SupplyAltDiscountPercFlag] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [SupplyAltQty] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [SupplierInitiatedFlag] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [SupplierID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [SupplierCreditClaimID] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [MultipleProductsFlag] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [MultipleCustomersFlag] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [MultipleAltProductsFlag] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", [AllProductsFlag] "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & " ) "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & " VALUES "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & " ( "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & "  " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & typConnection.dbcConnector.Date2SQL(.EffectiveDate)
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & typConnection.dbcConnector.Date2SQL(.EndDate)
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' EnteredByID and LastUpdatedByID both come from the logged-in UserID, and
                ' EnteredDate and LastUpdated both come from the server's getdate(). The object's
                ' own values for these four fields are ignored on insert.
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", getdate() "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", getdate() "
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .Active
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .CustomerGroupID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .CustomerID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .CreditorID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .CreditorGroupID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .PriceType
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .ProductID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .ProductGroupID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .ProductStyleID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .Qty
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .UOMID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .LimitRepeatFlag
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .MaxRepeats
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .WarehouseID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .PromotionTypeID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .FreeQty
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .Discount
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .IsPercentageDiscount
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .SupplyAltProdGroupID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .SupplyAltProductID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .SupplyAltProductStyleID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .SupplyAltUOMID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .SupplyAltPrice
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .SupplyAltDiscount
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .SupplyAltDiscountPercFlag
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .SupplyAltQty
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .SupplierInitiatedFlag
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .SupplierID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .SupplierCreditClaimID
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .MultipleProductsFlag
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .MultipleCustomersFlag
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .MultipleAltProductsFlag
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & ", " & .AllProductsFlag
                ' If anything above throws, the handler reports it and the function returns
                ' whatever text was built so far, or "" if the failure came before the first
                ' assignment.
                GetSQL_Insert_PromotionPrice = GetSQL_Insert_PromotionPrice & " ) "
            End With
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds the UPDATE text for the row whose ID matches the object's. EnteredByID and
    ''' EnteredDate are left out, so the original creator and creation time survive edits, while
    ''' LastUpdated and LastUpdatedByID are stamped from the server clock and the current UserID.
    ''' For ID 57 the text ends with " WHERE  [ID]  = 57".
    ''' </summary>
    Public Shared Function GetSQL_Update_PromotionPrice(ByVal typPromotionPrice As cls_PromotionPrice, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Update_PromotionPrice = ""
        Try
            With typPromotionPrice
                GetSQL_Update_PromotionPrice = " UPDATE [PromotionPrice] "
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & " SET "
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [EffectiveDate] = " & typConnection.dbcConnector.Date2SQL(.EffectiveDate)
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [LastUpdated] = getdate() "
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [LastUpdatedByID] = " & typConnection.chlHandler.UserID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [Active] = " & .Active
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [CustomerGroupID] = " & .CustomerGroupID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [CustomerID] = " & .CustomerID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [CreditorID] = " & .CreditorID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [CreditorGroupID] = " & .CreditorGroupID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [PriceType] = " & .PriceType
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [ProductID] = " & .ProductID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [ProductGroupID] = " & .ProductGroupID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [ProductStyleID] = " & .ProductStyleID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [Qty] = " & .Qty
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [UOMID] = " & .UOMID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [LimitRepeatFlag] = " & .LimitRepeatFlag
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [MaxRepeats] = " & .MaxRepeats
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [WarehouseID] = " & .WarehouseID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [PromotionTypeID] = " & .PromotionTypeID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [FreeQty] = " & .FreeQty
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [Discount] = " & .Discount
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [IsPercentageDiscount] = " & .IsPercentageDiscount
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [SupplyAltProdGroupID] = " & .SupplyAltProdGroupID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [SupplyAltProductID] = " & .SupplyAltProductID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [SupplyAltProductStyleID] = " & .SupplyAltProductStyleID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [SupplyAltUOMID] = " & .SupplyAltUOMID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [SupplyAltPrice] = " & .SupplyAltPrice
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [SupplyAltDiscount] = " & .SupplyAltDiscount
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [SupplyAltDiscountPercFlag] = " & .SupplyAltDiscountPercFlag
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [SupplyAltQty] = " & .SupplyAltQty
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [SupplierInitiatedFlag] = " & .SupplierInitiatedFlag
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [SupplierID] = " & .SupplierID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [SupplierCreditClaimID] = " & .SupplierCreditClaimID
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [MultipleProductsFlag] = " & .MultipleProductsFlag
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [MultipleCustomersFlag] = " & .MultipleCustomersFlag
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [MultipleAltProductsFlag] = " & .MultipleAltProductsFlag
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & ", [AllProductsFlag] = " & .AllProductsFlag
                ' The WHERE clause uses only the ID, so the object must carry the key of an
                ' existing row. All other columns are overwritten from the object, so a partly
                ' filled object would overwrite stored values with its defaults.
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & " WHERE "
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & " [ID] "
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & " = "
                GetSQL_Update_PromotionPrice = GetSQL_Update_PromotionPrice & .ID
            End With
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns DELETE text for the header row only; the caller must execute it. Nothing here
    ''' touches the exclusion, product, customer or alternative-product rows that the save methods
    ''' write.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PromotionPrice(ByVal typPromotionPrice As cls_PromotionPrice, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Delete_PromotionPrice = ""
        Try
            GetSQL_Delete_PromotionPrice = " DELETE [PromotionPrice] "
            GetSQL_Delete_PromotionPrice = GetSQL_Delete_PromotionPrice & " WHERE "
            GetSQL_Delete_PromotionPrice = GetSQL_Delete_PromotionPrice & " [ID] = " & typPromotionPrice.ID
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds the promotion query. sCondition is pasted unchanged inside a derived table, so it
    ''' must be empty or a full clause that starts with WHERE and refers to PromotionPrice columns.
    ''' When a positive customer group, customer or delivery-run ID is supplied, LEFT JOINs to
    ''' PromotionPriceCustExclusion drop every promotion that has an exclusion row for any of those
    ''' IDs. lCustomerAltGroupID is not remapped like the others; its join is added only when it is
    ''' above 0.
    ''' </summary>
    Public Shared Function GetSQL_PromotionPrice(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal lCustomerGroupID As Long = 0, Optional ByVal lCustomerAltGroupID As Long = 0, Optional ByVal lCustomerID As Long = 0, Optional ByVal lProductID As Long = 0, Optional ByVal lProductGroupID As Long = 0, Optional lDeliveryRunID As Long = 0) As String
        GetSQL_PromotionPrice = ""
        Try
            If lCustomerGroupID = 0 Then lCustomerGroupID = -1  'Indicates Customer Group 0 has no exclusions
            If lDeliveryRunID = 0 Then lDeliveryRunID = -1  'Indicates Delivery Run 0 has no exclusions (it is not possible)
            If lCustomerID = 0 Then lCustomerID = -1  'Indicates Customer 0 has no exclusions

            ' The derived table applies sCondition to PromotionPrice alone before any join. Its
            ' alias, also PromotionPrice, lets the join clauses below use the same name. Because
            ' sCondition's WHERE sits inside the brackets, it cannot collide with the outer WHERE
            ' added for the exclusions.
            GetSQL_PromotionPrice = " SELECT * FROM ("
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & " SELECT "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & "  PromotionPrice.[ID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[Code] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[EffectiveDate] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[EndDate] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[Description] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[EnteredByID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[EnteredDate] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[LastUpdated] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[LastUpdatedByID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[Active] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[CustomerGroupID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[CustomerID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[CreditorID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[CreditorGroupID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[PriceType] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[ProductID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[ProductGroupID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[ProductStyleID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[Qty] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[UOMID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[LimitRepeatFlag] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[MaxRepeats] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[WarehouseID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[PromotionTypeID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[FreeQty] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[Discount] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[IsPercentageDiscount] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[SupplyAltProdGroupID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[SupplyAltProductID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[SupplyAltProductStyleID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[SupplyAltUOMID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[SupplyAltPrice] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[SupplyAltDiscount] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[SupplyAltDiscountPercFlag] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[SupplyAltQty] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[SupplierInitiatedFlag] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[SupplierID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[SupplierCreditClaimID] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[MultipleProductsFlag] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[MultipleCustomersFlag] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[MultipleAltProductsFlag] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ", PromotionPrice.[AllProductsFlag] "
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & " FROM [PromotionPrice] "
            ' sCondition is inserted raw, so any value inside it must already be formatted as SQL
            ' by the caller, as the callers in this class do with Str2SQL and Date2SQL.
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & sCondition
            ' SELECT * after the joins also returns the exclusion tables' columns.
            ' Populate_PromotionPrice reads columns by name, so it depends on the promotion
            ' columns keeping their plain names.
            GetSQL_PromotionPrice = GetSQL_PromotionPrice & ") AS PromotionPrice"
            ' After the remapping above, a 0 has become -1, so this test is true only when the
            ' caller passed at least one positive ID. A plain lookup with no IDs therefore gets no
            ' joins and no outer WHERE.
            If lCustomerGroupID > 0 Or lCustomerID > 0 Or lDeliveryRunID > 0 Then
                ' Join conditions sit in the ON clause rather than the WHERE, so a promotion with
                ' no matching exclusion still appears, with NULL columns from this alias.
                GetSQL_PromotionPrice = GetSQL_PromotionPrice & " LEFT JOIN PromotionPriceCustExclusion AS CustGroupExclude ON CustGroupExclude.PromotionPriceID = PromotionPrice.ID "
                GetSQL_PromotionPrice = GetSQL_PromotionPrice & " AND CustGroupExclude.CustomerGroupID = " & lCustomerGroupID
                If lCustomerAltGroupID > 0 Then  'Exclusion is distinct from Cust Group
                    GetSQL_PromotionPrice = GetSQL_PromotionPrice & " LEFT JOIN PromotionPriceCustExclusion AS CustAltGroupExclude ON CustAltGroupExclude.PromotionPriceID = PromotionPrice.ID "
                    GetSQL_PromotionPrice = GetSQL_PromotionPrice & " AND CustAltGroupExclude.CustomerGroupID = " & lCustomerAltGroupID
                End If
                ' Example: customer 15 with group 0 and run 0. The group and the run become -1,
                ' and the joins are added because 15 > 0. CustExclude matches exclusion rows for
                ' customer 15, while the group and run joins look for ID -1, which no exclusion
                ' row is meant to hold.
                GetSQL_PromotionPrice = GetSQL_PromotionPrice & " LEFT JOIN PromotionPriceCustExclusion AS CustExclude ON CustExclude.PromotionPriceID = PromotionPrice.ID AND CustExclude.CustomerID = " & lCustomerID
                GetSQL_PromotionPrice = GetSQL_PromotionPrice & " LEFT JOIN PromotionPriceCustExclusion AS DeliveryRunExclude ON DeliveryRunExclude.PromotionPriceID = PromotionPrice.ID AND DeliveryRunExclude.DeliveryRunID = " & lDeliveryRunID
                GetSQL_PromotionPrice = GetSQL_PromotionPrice & " WHERE " 'This WHERE will always have conditions
                ' An ID that is NULL in a joined alias means no exclusion row matched for that
                ' promotion. Requiring NULL in every alias turns the LEFT JOINs into "not excluded
                ' by any of these" filters.
                GetSQL_PromotionPrice = GetSQL_PromotionPrice & " CustGroupExclude.ID IS NULL "
                If lCustomerAltGroupID > 0 Then  'Exclusion is distinct from Cust Group
                    GetSQL_PromotionPrice = GetSQL_PromotionPrice & " AND "
                    GetSQL_PromotionPrice = GetSQL_PromotionPrice & " CustAltGroupExclude.ID IS NULL "
                End If
                GetSQL_PromotionPrice = GetSQL_PromotionPrice & " AND "
                GetSQL_PromotionPrice = GetSQL_PromotionPrice & " DeliveryRunExclude.ID IS NULL "
                GetSQL_PromotionPrice = GetSQL_PromotionPrice & " AND "
                GetSQL_PromotionPrice = GetSQL_PromotionPrice & " CustExclude.ID IS NULL "
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Shortcut that turns an ID into a WHERE clause for the string overload; for ID 42 it passes "
    ''' WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetPromotionPrice(ByVal lPromotionPriceID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_PromotionPrice
        GetPromotionPrice = New cls_PromotionPrice()
        Try
            GetPromotionPrice = GetPromotionPrice(" WHERE [ID] = " & lPromotionPriceID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Runs sSearchClause through GetSQL_PromotionPrice with no exclusion IDs, so no joins are
    ''' added. Populate_PromotionPrice then takes only the first row, and any further matches are
    ''' ignored. With no match, the result is a blank object.
    ''' </summary>
    Public Shared Function GetPromotionPrice(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_PromotionPrice
        GetPromotionPrice = New cls_PromotionPrice()
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_PromotionPrice(typConnection, sSearchClause)

            GetPromotionPrice = Populate_PromotionPrice(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Checks whether another active promotion has the same price type, customer, creditor,
    ''' product, UOM, quantity and warehouse combination with an overlapping date range. Returns
    ''' True when a clash is found and also when the check itself fails, so a caller that saves only
    ''' on False never saves on an unread result. The first clashing row is returned through
    ''' typClashingRecord.
    ''' </summary>
    Public Shared Function DoesRecordExist(ByVal typPromotionPrice As cls_PromotionPrice, ByRef typClashingRecord As cls_PromotionPrice, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sCondition As String = ""
            Dim sSQL As String = ""

            ' Reset first, so the caller never sees a record left over from an earlier call; it
            ' stays blank unless a clash is found.
            typClashingRecord = New cls_PromotionPrice

            With typPromotionPrice
                sCondition = "PriceType = " & .PriceType
                ' Only active promotions take part, so an inactive promotion with the same
                ' combination does not block a save.
                sCondition = sCondition & " AND Active = " & 1
                sCondition = sCondition & " AND CustomerID = " & .CustomerID
                sCondition = sCondition & " AND CustomerGroupID = " & .CustomerGroupID
                sCondition = sCondition & " AND CreditorID = " & .CreditorID
                sCondition = sCondition & " AND CreditorGroupID = " & .CreditorGroupID
                sCondition = sCondition & " AND ProductID = " & .ProductID
                sCondition = sCondition & " AND ProductGroupID = " & .ProductGroupID
                sCondition = sCondition & " AND ProductStyleID = " & .ProductStyleID
                sCondition = sCondition & " AND UOMID = " & .UOMID
                sCondition = sCondition & " AND Qty = " & .Qty
                sCondition = sCondition & " AND WarehouseID = " & .WarehouseID
                ' A saved record has an ID above 0 and is excluded from the search, so editing a
                ' promotion does not clash with its own stored row. A new record skips this
                ' filter.
                If .ID > 0 Then
                    sCondition = sCondition & " AND ID <> " & .ID
                End If
                ' Two ranges overlap when each starts on or before the other ends. New days 1–10
                ' against stored days 5–20: 5 <= 10 and 20 >= 1, so they clash. Against stored
                ' days 11–20: 11 <= 10 fails, so they do not.
                sCondition = sCondition & " AND EffectiveDate <= " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sCondition = sCondition & " AND EndDate >= " & typConnection.dbcConnector.Date2SQL(.EffectiveDate)
            End With

            ' GetSQL_PromotionPrice expects the whole clause, so the WHERE keyword is added here
            ' rather than in sCondition.
            sSQL = GetSQL_PromotionPrice(typConnection, "WHERE " & sCondition)

            Dim dtsPromoPrice As DataSet
            dtsPromoPrice = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPromoPrice)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' An error from the lookup is reported and treated as a clash.
                    Return True
                Case TrueFalseErrorType.[True]  'There are no other Promotion Prices for the combination
                    Return False
                Case TrueFalseErrorType.[False]  'There are other Promotion Prices for the combination
                    ' Only the first matching row is loaded into typClashingRecord, even if
                    ' several promotions clash.
                    typClashingRecord = Populate_PromotionPrice(dtsPromoPrice, typConnection)
                    Return True
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        ' Reached only when an exception was caught above; it also counts as a clash.
        Return True
    End Function
    ''' <summary>
    ''' Returns True if any other promotion already uses sCode. lExceptID is the ID of the record
    ''' being edited, so it does not match itself. A record is counted as found when the returned
    ''' object has an ID above 0, since GetPromotionPrice returns a blank object on no match. An
    ''' exception gives False.
    ''' </summary>
    Public Shared Function DoesPromotionCodeExist(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            If GetPromotionPrice(" WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND ID <> " & lExceptID, typConnection).ID > 0 Then
                Return True
            Else
                Return False
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Resolves a lookup typed into an AdvancedTextBox to one promotion. It searches by ID when
    ''' eSearch is PrimaryKey, otherwise by exact Code or Description, and when sSearch1 is not
    ''' empty also filters on PriceType. On a unique match it fills lID, sCode and sDescription
    ''' through ByRef and returns True. No match, more than one match, or an error returns False and
    ''' leaves the ByRef values untouched. The query runs through chlHandler.DatabaseObject because
    ''' this interface method receives the handler, not the connection.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim dtsData As DataSet
            Dim sSQL As String = ""

            sSQL = sSQL & " SELECT "
            ' TOP 2 is enough to tell one match from several without reading every duplicate; the
            ' ID search needs no limit because the ID is the row's key.
            If eSearch <> AdvancedTextBox.eSearchField.PrimaryKey Then sSQL = sSQL & " TOP 2 "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [Code] "
            sSQL = sSQL & ", [Description] "
            sSQL = sSQL & " FROM "
            sSQL = sSQL & "   [PromotionPrice] "
            If eSearch = AdvancedTextBox.eSearchField.PrimaryKey Then
                sSQL = sSQL & " WHERE [PromotionPrice].[ID] = " & lID
            Else
                sSQL = sSQL & " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL = sSQL & " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL = sSQL & " [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
                If sSearch1 <> "" Then
                    ' sSearch1 goes through Str2SQL, so PriceType is compared as formatted by that
                    ' call rather than appended bare as in the other SQL in this class.
                    sSQL = sSQL & " AND PriceType = " & chlHandler.DatabaseObject.Str2SQL(sSearch1)
                End If
            End If

            dtsData = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.[True] 'No data retrieved
                    Return False
                Case TrueFalseErrorType.[False] 'Data retrieved
                    ' A second row means the code or description is ambiguous. False is returned
                    ' so the text box does not settle on one of several records.
                    If dtsData.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    ' ToString gives an empty string for a NULL Code or Description, while the ID
                    ' is assigned directly from the row.
                    sCode = dtsData.Tables(0).Rows(0).Item("Code").ToString
                    sDescription = dtsData.Tables(0).Rows(0).Item("Description").ToString
                    lID = dtsData.Tables(0).Rows(0).Item("ID")
                    Return True
            End Select
        Catch excError As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
End Class
