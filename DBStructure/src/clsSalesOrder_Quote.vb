' Reads, creates and changes sales quote headers in the SalesOrder_Quote table, building each SQL
' statement as literal text and running it through the connector carried by the IConnectionVars
' argument. Reads go from GetSQL_SalesOrder through GetDataSet into Populate_SalesOrder, then
' optionally load the address, customer or prospect, warehouse flags and fleet, with
' GetSalesOrderDetail adding lines and extra charges on top. Inserts and updates save the
' destination address, then fleet or odometer data, then the header, then lines and extra charges
' through helper classes, all in one transaction unless the caller passes bWithinTxn True and owns
' it. Shared fields cache status IDs and a default-value reader after first use, so every caller
' in the process shares them. Failures are reported to the connection's handler and come back as
' False, an empty string or a default object, not as exceptions.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Nearly every member is Shared and takes its connection as an argument; only GetDetails is an
''' instance member, supplied for iGetDetails, and it finds a quote by ID or by its combined order
''' number.
''' </summary>
Public Class clsSalesOrder_Quote
  Implements iGetDetails

#Region "Module Variables"

  ''' <summary>
  ''' Zero means not yet loaded. CancelSalesOrder fills all three together, and only while this
  ''' first one is still zero, so the other two are never loaded on their own.
  ''' </summary>
  Private Shared _lCancelledOpStatusID As Int64
  Private Shared _lCancelledFinStatusID As Int64
  Private Shared _lPricedFinStatusID As Int64

  Private Shared _hstTaxRates As Hashtable

  ''' <summary>
  ''' Created on first use by UpdateSalesOrder or PopulateFleet with the "SALES_ORDER" key and never
  ''' reset, so the instance built from the first caller's connection serves all later calls.
  ''' </summary>
  Private Shared _typDefault As clsDefaultValueVar

#End Region

#Region "UpdateFinancialStatusID"

  ''' <summary>
  ''' Sets the quote's financial status and links it to lSalesOrderID in one statement. With
  ''' bWithinTxn True the caller owns the transaction and nothing is begun, committed or rolled
  ''' back here. Returns False on a failed statement or commit, or an exception.
  ''' </summary>
  Public Shared Function UpdateFinancialStatusID(lFinancialStatusID As Int64, lSalesQuoteID As Int64, bWithinTxn As Boolean,
                                                 ByVal lSalesOrderID As Int64, typConnection As IConnectionVars) As Boolean

    Const THIS_METHOD As String = "UpdateFinancialStatusID"

    ' Starts False so that an exception before the statement runs leads to a False return.
    Dim bSuccess As Boolean = False

    Try

      Dim sSQLString As String = ""
      ' IDs are joined into the text as plain numbers. For example, lFinancialStatusID 5,
      ' lSalesOrderID 12 and lSalesQuoteID 7 give "UPDATE [SalesOrder_Quote] SET FinancialStatusID
      ' = 5, SalesOrderID = 12 WHERE [ID] = 7".
      sSQLString = "UPDATE [SalesOrder_Quote] SET FinancialStatusID = " & lFinancialStatusID
      sSQLString &= ", SalesOrderID = " & lSalesOrderID
      sSQLString &= " WHERE [ID] = " & lSalesQuoteID

      With typConnection.dbcConnector
        If bWithinTxn = False Then
          .BeginTransaction()
        End If

        bSuccess = .ExecTransaction(sSQLString)

        If bWithinTxn = False Then
          ' A commit is tried only after a successful statement. A failed commit also sets
          ' bSuccess to False, which leads straight into the rollback below.
          If bSuccess = True Then bSuccess = .CommitTransaction()
          If bSuccess = False Then
            .RollbackTransaction()
          End If
        End If

      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
    End Try

    Return bSuccess

  End Function

#End Region

#Region "GetSalesOrder"

  ''' <summary>
  ''' Turns the ID into a WHERE clause and hands it to the search-clause overload. On an exception
  ''' it returns the empty cls_SalesOrder created above.
  ''' </summary>
  Public Shared Function GetSalesOrder(lSalesOrderID As Int64, typConnection As IConnectionVars, Optional bHeaderOnly As Boolean = False) As cls_SalesOrder
    Const THIS_METHOD As String = "GetSalesOrder"
    Dim typSalesOrder As New cls_SalesOrder

    Try
      typSalesOrder = GetSalesOrder(" WHERE [ID] = " & lSalesOrderID, typConnection, bHeaderOnly)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
    End Try

    Return typSalesOrder
  End Function

  ''' <summary>
  ''' sSearchClause is appended word for word after FROM, so it must be empty or start with WHERE.
  ''' Only row 0 of the result is mapped, even when the clause matches several quotes.
  ''' </summary>
  Public Shared Function GetSalesOrder(sSearchClause As String, typConnection As IConnectionVars, Optional bHeaderOnly As Boolean = False) As cls_SalesOrder
    Const THIS_METHOD As String = "GetSalesOrder"
    Dim typSalesOrder As New cls_SalesOrder

    Try
      With typConnection.dbcConnector
        Dim sSQLString As String = ""
        Dim dtsSalesOrder As DataSet

        'Get SalesOrder
        sSQLString = GetSQL_SalesOrder(typConnection, sSearchClause)
        dtsSalesOrder = .GetDataSet(sSQLString)
        ' If nothing matched, Populate_SalesOrder returns a default object, and the lookups below
        ' then run with its zero IDs.
        typSalesOrder = clsSalesOrder_Quote.Populate_SalesOrder(dtsSalesOrder, typConnection, 0)

        ' When bHeaderOnly is False, this loads the destination address, then the customer if
        ' CustomerID is non-zero, otherwise the prospect, then warehouse flags and fleet. Lines
        ' and extra charges are not loaded here; GetSalesOrderDetail adds them.
        If bHeaderOnly = False Then

          'Address
          clsAddress.GetAddress(typConnection, typSalesOrder.DestinationAddressID, typSalesOrder.DestinationAddress)

          'Debtor
          If typSalesOrder.CustomerID <> 0 Then
            'Customer
            typSalesOrder.Customer = clsDebtor.GetDebtor(typSalesOrder.CustomerID, typConnection, False, False)
          Else
            'Prospect
            typSalesOrder.Prospect = clsProspect.GetProspect(typSalesOrder.ProspectID, typConnection, False)
          End If

          ' Runs for both customers and prospects, after the debtor branch, and resets the two
          ' warehouse flags from WMS_Warehouse.
          PopulateWarehouse(typSalesOrder, typConnection)

          PopulateFleet(typSalesOrder, typConnection)

        End If

      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
    End Try


    Return typSalesOrder

  End Function

#End Region

#Region "UpdateSalesOrder"

  ''' <summary>
  ''' Saves an existing quote and returns True only if every step and, when it owns the transaction,
  ''' the commit succeed. With bFinancialOnly True the address save is skipped, but
  ''' GetSQL_Update_SalesOrder still rewrites every header column from the object.
  ''' </summary>
  Public Shared Function UpdateSalesOrder(typSalesOrder As cls_SalesOrder, bFinancialOnly As Boolean,
                                          typConnection As IConnectionVars, Optional bDeleteLines As Boolean = False,
                                          Optional bWithinTxn As Boolean = False) As Boolean

    Dim bReturn As Boolean = False

    Const THIS_METHOD As String = "UpdateSalesOrder"

    Try

      Dim sSQLString As String = ""

      If _typDefault Is Nothing Then
        _typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")
      End If

      ' With bWithinTxn False this method begins, commits and rolls back its own transaction.
      ' Otherwise the caller must do so, and only the returned flag reports failure.
      If bWithinTxn = False Then
        typConnection.dbcConnector.BeginTransaction()
      End If

      If bFinancialOnly = False Then

        'get the Destination AddressID
        typSalesOrder.DestinationAddressID = clsAddress.SaveAddress(typSalesOrder.DestinationAddress, typConnection)
        ' SaveAddress returns the address ID. Any value of -1 or below counts as failure, while 0
        ' or higher lets the save go on.
        If typSalesOrder.DestinationAddressID > -1 Then
          bReturn = True
        End If

      End If

      ' The fleet step runs only if the order has fleet details and either the address saved or
      ' this is a financial-only call. NumField1 holds the fleet ID: zero inserts a new fleet, and
      ' non-zero records an odometer reading, but only when OdometerIndicated is above zero.
      If (bReturn = True Or bFinancialOnly = True) AndAlso typSalesOrder._HasFleetDetails Then

        If typSalesOrder.NumField1 = 0 Then
          bReturn = clsFleet.InsertFleet(typSalesOrder.Fleet, typConnection, True)
          ' Stored before the header SQL is built, so the header row written below carries the new
          ' fleet's ID.
          typSalesOrder.NumField1 = typSalesOrder.Fleet.ID
        Else
          If typSalesOrder.Fleet.OdometerIndicated > 0 Then
            Dim typOdometerReading As cls_TMS_OdometerReading
            typOdometerReading = clsFleet.PopulateOdometerReading(typSalesOrder.Fleet, typConnection)
            ' The reading is tied to the order's fleet explicitly before its insert SQL is built.
            typOdometerReading.FleetID = typSalesOrder.Fleet.ID
            sSQLString = clsOdometerReading.GetSQL_Insert_TMS_OdometerReading(typOdometerReading, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQLString)
            If bReturn Then
              ' The fleet's own odometer is updated only after the reading row was inserted, so
              ' the two stay in step inside the transaction.
              sSQLString = clsFleet.GetSQL_UpdateFleetOdo(typOdometerReading, typConnection)
              bReturn = typConnection.dbcConnector.ExecTransaction(sSQLString)
            End If
          End If
        End If

      End If

      ' Because of the Or, a financial-only call writes the header whatever the fleet step
      ' returned, and the header's result then replaces bReturn.
      If bReturn = True Or bFinancialOnly = True Then

        'Update the Header
        sSQLString = GetSQL_Update_SalesOrder(typSalesOrder, typConnection)
        bReturn = typConnection.dbcConnector.ExecTransaction(sSQLString)

      End If
      If bReturn = True Then
        ' Lines and then extra charges are saved from the whole order object, each only if
        ' everything before it succeeded.
        bReturn = clsSalesOrderLine_Quote.SaveSalesOrderLines(typSalesOrder, typConnection)
      End If

      If bReturn = True Then
        bReturn = clsSalesOrderExtraCharge_Quote.SaveSalesOrderExtraCharges(typSalesOrder, typConnection)
      End If

      ' Commits only when this method owns the transaction. A failed commit or any earlier failure
      ' rolls back, and any exception the connector kept is reported after the rollback.
      If bWithinTxn = False Then
        If bReturn = True Then
          bReturn = typConnection.dbcConnector.CommitTransaction()
        End If
        If bReturn = False Then
          typConnection.dbcConnector.RollbackTransaction()
          If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
            typConnection.chlHandler.Err_Handler(THIS_METHOD, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          End If
        End If
      End If


    Catch ex As Exception
      ' An exception rolls back only a transaction this method began; with bWithinTxn True, the
      ' rollback is left to the caller.
      If bWithinTxn = False Then
        typConnection.dbcConnector.RollbackTransaction()
      End If
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
      bReturn = False

    End Try

    Return bReturn

  End Function

#End Region

#Region "InsertSalesOrder"

  ''' <summary>
  ''' Inserts a new quote with its address, fleet data, lines and extra charges, and returns the
  ''' order number the database assigned. An empty string means failure. With bWithinTxn True the
  ''' number is returned before any commit, which the caller still has to do.
  ''' </summary>
  Public Shared Function InsertSalesOrder(typSalesOrder As cls_SalesOrder, typConnection As IConnectionVars,
                                          Optional bWithinTxn As Boolean = False) As String
    Const THIS_METHOD As String = "InsertSalesOrder"

    Dim sReturn As String = ""

    Try

      Dim bReturn As Boolean = False
      Dim sSQLString As String = ""

      'Default to zero (backorders for numbers are just like normal blank ITEM)
      typSalesOrder.BackOrderNo = "00"

      'BEGIN TXN
      If bWithinTxn = False Then
        typConnection.dbcConnector.BeginTransaction()
      End If

      'get the Destination AddressID
      typSalesOrder.DestinationAddressID = clsAddress.SaveAddress(typSalesOrder.DestinationAddress, typConnection)
      ' Same address rule as in UpdateSalesOrder: a returned ID of -1 or below stops the fleet
      ' step and the number prefix below.
      If typSalesOrder.DestinationAddressID > -1 Then
        bReturn = True
      End If

      ' Same fleet handling as UpdateSalesOrder, so NumField1 holds the fleet ID before the header
      ' SQL is built.
      If bReturn = True AndAlso typSalesOrder._HasFleetDetails Then

        If typSalesOrder.NumField1 = 0 Then
          bReturn = clsFleet.InsertFleet(typSalesOrder.Fleet, typConnection, True)
          typSalesOrder.NumField1 = typSalesOrder.Fleet.ID
        Else
          If typSalesOrder.Fleet.OdometerIndicated > 0 Then
            Dim typOdometerReading As cls_TMS_OdometerReading
            typOdometerReading = clsFleet.PopulateOdometerReading(typSalesOrder.Fleet, typConnection)
            typOdometerReading.FleetID = typSalesOrder.Fleet.ID
            sSQLString = clsOdometerReading.GetSQL_Insert_TMS_OdometerReading(typOdometerReading, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQLString)
            If bReturn Then
              sSQLString = clsFleet.GetSQL_UpdateFleetOdo(typOdometerReading, typConnection)
              bReturn = typConnection.dbcConnector.ExecTransaction(sSQLString)
            End If
          End If
        End If

      End If

      'get an OrderNo from the database
      Dim dtsResult As DataSet
      Dim sRefCode As String

      ' The warehouse may supply a prefix for the order number, which is passed on to the number
      ' generator.
      sRefCode = clsWarehouse.GetOrderNumberPrefix_IfUsed(typSalesOrder.WarehouseID, typConnection)

      sSQLString = ""

      'generate a temporary ordernumber
      If bReturn = True Then
        ' The batch starts by declaring @OrderNo and filling it from the generator's SQL
        ' expression. The INSERT that follows uses @OrderNo as its first value, so both must run
        ' in the same batch.
        sSQLString &= "DECLARE @OrderNo as nvarchar(20)" & vbNewLine
        sSQLString &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber(typConnection,
                                                                             "SALES_ORDER_QUOTE", sRefCode, "", False, "", 0, False) & ")" & vbNewLine
      End If

      'Insert the Header
      sSQLString &= GetSQL_Insert_SalesOrder(typSalesOrder, typConnection)
      ' The header is inserted even if earlier steps failed. Its result replaces bReturn, and
      ' Identity then supplies the new row ID.
      bReturn = typConnection.dbcConnector.ExecTransaction(sSQLString)
      typSalesOrder.ID = typConnection.dbcConnector.Identity


      'get the actual number to return
      sSQLString = "SELECT OrderNo FROM SalesOrder_Quote WHERE ID = " & typSalesOrder.ID
      dtsResult = typConnection.dbcConnector.GetDataSet(sSQLString)
      ' Only a non-empty result sets OrderNo. On an empty result or an error, OrderNo keeps its
      ' earlier value.
      If typConnection.dbcConnector.DatasetIsEmpty(dtsResult) = TrueFalseErrorType.False Then
        typSalesOrder.OrderNo = dtsResult.Tables(0).Rows(0).Item("OrderNo").ToString
      End If

      'Insert the Lines
      If bReturn = True Then
        ' Runs after ID and OrderNo are set on the object, which the line and extra-charge savers
        ' receive whole.
        bReturn = clsSalesOrderLine_Quote.SaveSalesOrderLines(typSalesOrder, typConnection)
      End If

      'Insert the Extra Charges
      If bReturn = True Then
        bReturn = clsSalesOrderExtraCharge_Quote.SaveSalesOrderExtraCharges(typSalesOrder, typConnection)
      End If

      If bWithinTxn = False Then
        If bReturn = True Then
          bReturn = typConnection.dbcConnector.CommitTransaction()
        End If
        If bReturn = False Then
          typConnection.dbcConnector.RollbackTransaction()
          If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
            typConnection.chlHandler.Err_Handler(THIS_METHOD, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          End If
        End If
      End If

      ' The number is handed back only when every step, including any commit, succeeded. Otherwise
      ' callers get an empty string.
      If bReturn = True Then
        sReturn = typSalesOrder.OrderNo
      Else
        sReturn = ""
      End If

    Catch ex As Exception
      ' As in UpdateSalesOrder, the rollback is done here only for a transaction this method
      ' began.
      If bWithinTxn = False Then
        typConnection.dbcConnector.RollbackTransaction()
      End If
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
      sReturn = ""
    End Try

    Return sReturn

  End Function

#End Region

#Region "PopulateCustomer"

  ''' <summary>
  ''' Loads the debtor for CustomerID with its own SELECT and Populate_Debtor, then fills that
  ''' debtor's postal address. GetSalesOrder instead uses clsDebtor.GetDebtor. Errors are only
  ''' reported, so Customer may be left unset or partly filled.
  ''' </summary>
  Public Shared Sub PopulateCustomer(typSalesOrder As cls_SalesOrder, typConnection As IConnectionVars)
    Const THIS_METHOD As String = "PopulateCustomer"

    Try
      With typConnection.dbcConnector
        Dim sSQLString As String = ""
        Dim dtsCustomer As DataSet
        Dim lDebtorID As Int64 = typSalesOrder.CustomerID

        'Debtor
        sSQLString = clsDebtor.GetSQL_Debtor(" WHERE ID = " & lDebtorID, typConnection, False)
        dtsCustomer = .GetDataSet(sSQLString)
        typSalesOrder.Customer = clsDebtor.Populate_Debtor(dtsCustomer, typConnection, 0, False)

        With typSalesOrder.Customer
          'PostalAddress
          clsAddress.GetAddress(typConnection, .PostalAddressID, .PostalAddress)

        End With

      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

#End Region

#Region "PopulateWarehouse"

  Public Shared Sub PopulateWarehouse(typSalesOrder As cls_SalesOrder, typConnection As IConnectionVars)
    Const THIS_METHOD As String = "PopulateWarehouse"
    Try

      Dim sSQLString As String = ""

      ' Both flags are cleared first, so a missing warehouse row or a failed query leaves them
      ' False rather than stale.
      typSalesOrder._WarehouseInStocktake = False
      typSalesOrder._WarehouseSingleBin = False

      ' Only the two flag columns are read, and only for the order's WarehouseID.
      sSQLString = "SELECT SingleBinProduct,InStocktake FROM WMS_Warehouse WHERE ID = " & typSalesOrder.WarehouseID
      Dim dtsTest As DataSet = typConnection.dbcConnector.GetDataSet(sSQLString)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTest)
        ' No warehouse row: nothing to set, and both flags stay False.
        Case TrueFalseErrorType.True
        Case TrueFalseErrorType.False
          ' Each column is compared with YesNoType.Yes on its own. For example, SingleBinProduct
          ' Yes with InStocktake No gives _WarehouseSingleBin True and _WarehouseInStocktake
          ' False.
          If dtsTest.Tables(0).Rows(0).Item("SingleBinProduct") = YesNoType.Yes Then
            typSalesOrder._WarehouseSingleBin = True
          End If
          If dtsTest.Tables(0).Rows(0).Item("InStocktake") = YesNoType.Yes Then
            typSalesOrder._WarehouseInStocktake = True
          End If
        Case Else
          ' The Error result reports the connector's stored exception; the flags stay False.
          typConnection.chlHandler.Err_Handler(THIS_METHOD, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

#End Region

#Region "PopulateFleet"

  ''' <summary>
  ''' Loads the vehicle whose ID is in NumField1, but only when the SO_VEHICLE default is switched
  ''' on. Otherwise Fleet is left as it was.
  ''' </summary>
  Public Shared Sub PopulateFleet(typSalesOrder As cls_SalesOrder, typConnection As IConnectionVars)
    Const THIS_METHOD As String = "PopulateFleet"

    Try

      Dim sSQLString As String = ""

      If _typDefault Is Nothing Then
        _typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")
      End If

      ' Val turns the default's text into a number, giving 0 for non-numeric text. The sub returns
      ' early unless that number equals the ID of the Yes value.
      If Val(_typDefault.GetValue("SO_VEHICLE", EnumReturnValue.ID)) <> clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID) Then
        Exit Sub
      End If

      sSQLString = clsFleet.GetSQL_Fleet(" WHERE ID = " & typSalesOrder.NumField1, typConnection)
      Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQLString)

      ' Row 0 of the fleet query is mapped. If NumField1 matches no fleet, whatever Populate_Fleet
      ' returns for an empty set is stored.
      typSalesOrder.Fleet = clsFleet.Populate_Fleet(dts, typConnection, 0)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

#End Region

#Region "Populate_SalesOrder"

  ''' <summary>
  ''' Maps row lRow of the first table onto a new cls_SalesOrder. An empty set returns the default
  ''' object, and a database error is reported and also returns it. An lRow past the end throws
  ''' before any field is set, so the default object comes back.
  ''' </summary>
  Public Shared Function Populate_SalesOrder(dtsDataset As DataSet, typConnection As IConnectionVars,
                                             Optional lRow As Int64 = 0) As cls_SalesOrder
    Const THIS_METHOD As String = "Populate_SalesOrder"
    Dim typSalesOrder As New cls_SalesOrder

    Try
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

        Case TrueFalseErrorType.False

          ' Only the date columns are guarded against NULL below, and those properties keep their
          ' defaults when NULL. A NULL in any other non-text column throws, and the object is
          ' returned partly filled.
          Dim drwTarget As DataRow = dtsDataset.Tables(0).Rows(CInt(lRow))

          typSalesOrder.ID = drwTarget("ID")
          typSalesOrder.OrderNo = drwTarget("OrderNo").ToString
          typSalesOrder.BackOrderNo = drwTarget("BackOrderNo").ToString
          If Not IsDBNull(drwTarget("OrderDate")) Then
            typSalesOrder.OrderDate = drwTarget("OrderDate")
          End If
          typSalesOrder.CustomerID = drwTarget("CustomerID")
          typSalesOrder.ProspectID = drwTarget("ProspectID")
          typSalesOrder.EmployeeID = drwTarget("EmployeeID")
          typSalesOrder.CustomerReference = drwTarget("CustomerReference").ToString
          typSalesOrder.Reference = drwTarget("Reference").ToString
          typSalesOrder.CustomerPickupFlag = drwTarget("CustomerPickupFlag")
          typSalesOrder.DestinationID = drwTarget("DestinationID")
          typSalesOrder.DestinationManAddress = drwTarget("DestinationManAddress")
          typSalesOrder.DestinationName = drwTarget("DestinationName").ToString
          typSalesOrder.DestinationAddressID = drwTarget("DestinationAddressID")
          typSalesOrder.DestinationContactName = drwTarget("DestinationContactName").ToString
          typSalesOrder.DestinationTelephoneNo = drwTarget("DestinationTelephoneNo").ToString
          typSalesOrder.DestinationAreaID = drwTarget("DestinationAreaID")
          typSalesOrder.DeliveryFlag = drwTarget("DeliveryFlag")
          If Not IsDBNull(drwTarget("DeliveryDate")) Then
            typSalesOrder.DeliveryDate = drwTarget("DeliveryDate")
          End If
          If Not IsDBNull(drwTarget("DeliveryTimeFrom")) Then
            typSalesOrder.DeliveryTimeFrom = drwTarget("DeliveryTimeFrom")
          End If
          If Not IsDBNull(drwTarget("DeliveryTimeTo")) Then
            typSalesOrder.DeliveryTimeTo = drwTarget("DeliveryTimeTo")
          End If
          typSalesOrder.WarehouseID = drwTarget("WarehouseID")
          typSalesOrder.DispatchBinID = drwTarget("DispatchBinID")
          typSalesOrder.OperationalStatusID = drwTarget("OperationalStatusID")
          typSalesOrder.FinancialStatusID = drwTarget("FinancialStatusID")
          typSalesOrder.Instructions = drwTarget("Instructions").ToString
          typSalesOrder.OrderPrinted = drwTarget("OrderPrinted")
          typSalesOrder.DespatchDockedPrinted = drwTarget("DespatchDockedPrinted")
          typSalesOrder.AllowPartialBackorders = drwTarget("AllowPartialBackorders")
          typSalesOrder.Operator = drwTarget("Operator").ToString
          typSalesOrder.SubTotal = drwTarget("SubTotal")
          typSalesOrder.LocalSubTotal = drwTarget("LocalSubTotal")
          typSalesOrder.TotalExtraCharges = drwTarget("TotalExtraCharges")
          typSalesOrder.LocalTotalExtraCharges = drwTarget("LocalTotalExtraCharges")
          typSalesOrder.Tax = drwTarget("Tax")
          typSalesOrder.LocalTax = drwTarget("LocalTax")
          typSalesOrder.TotalAmount = drwTarget("TotalAmount")
          typSalesOrder.LocalTotalAmount = drwTarget("LocalTotalAmount")
          typSalesOrder.ExciseDutyAmount = drwTarget("ExciseDutyAmount")
          typSalesOrder.Notes = drwTarget("Notes").ToString
          If Not IsDBNull(drwTarget("LastUpdated")) Then
            typSalesOrder.LastUpdated = drwTarget("LastUpdated")
          End If
          typSalesOrder.LastUserID = drwTarget("LastUserID")
          typSalesOrder.ChargeZoneID = drwTarget("ChargeZoneID")
          typSalesOrder.DeliveryRunID = drwTarget("DeliveryRunID")
          typSalesOrder.ConsignmentReference = drwTarget("ConsignmentReference").ToString
          If Not IsDBNull(drwTarget("DateEntered")) Then
            typSalesOrder.DateEntered = drwTarget("DateEntered")
          End If
          typSalesOrder.EnteredByID = drwTarget("EnteredByID")
          typSalesOrder.SalesmanID = drwTarget("SalesmanID")
          typSalesOrder.SalesAreaID = drwTarget("SalesAreaID")
          typSalesOrder.TaxExemptFlag = drwTarget("TaxExemptFlag")
          typSalesOrder.TaxExempt = drwTarget("TaxExempt").ToString
          typSalesOrder.InvoiceID = drwTarget("InvoiceID")
          typSalesOrder.CarrierID = drwTarget("CarrierID")
          typSalesOrder.IsDirectInvoice = drwTarget("IsDirectInvoice")
          typSalesOrder.IsCreditNote = drwTarget("IsCreditNote")
          typSalesOrder.CreditStock = drwTarget("CreditStock")
          typSalesOrder.CreditInvoiceID = drwTarget("CreditInvoiceID")
          typSalesOrder.CreditReasonID = drwTarget("CreditReasonID")
          If Not IsDBNull(drwTarget("DespatchDate")) Then
            typSalesOrder.DespatchDate = drwTarget("DespatchDate")
          End If
          If Not IsDBNull(drwTarget("InvoiceDate")) Then
            typSalesOrder.InvoiceDate = drwTarget("InvoiceDate")
          End If
          typSalesOrder.TaxTypeID = drwTarget("TaxTypeID")
          typSalesOrder.DeliveryRequired = drwTarget("DeliveryRequired")
          ' Links the quote to a sales order; UpdateFinancialStatusID sets this column together
          ' with the financial status.
          typSalesOrder.SalesOrderID = drwTarget("SalesOrderID")
          ' Holds the fleet ID: PopulateFleet reads it, and the insert and update paths set it
          ' when a new fleet is created.
          typSalesOrder.NumField1 = drwTarget("NumField1")
          typSalesOrder.NumField2 = drwTarget("NumField2")
          typSalesOrder.TextField1 = drwTarget("TextField1")
          typSalesOrder.TextField2 = drwTarget("TextField2")
          typSalesOrder.TextField3 = drwTarget("TextField3")
          typSalesOrder.FlagField1 = drwTarget("FlagField1")
          typSalesOrder.FlagField2 = drwTarget("FlagField2")
          typSalesOrder.SubcontractorID = drwTarget("SubcontractorID")
          typSalesOrder.TransportModeID = drwTarget("TransportModeID")

          ' Keeps a second copy of the status as loaded, which later changes to
          ' OperationalStatusID leave untouched.
          typSalesOrder._OrigOperationalStatusID = drwTarget("OperationalStatusID")

        Case TrueFalseErrorType.Error

          'Errortext
          typConnection.chlHandler.Err_Handler(THIS_METHOD, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
    End Try

    Return typSalesOrder

  End Function

#End Region

#Region "GetSQL_Insert_SalesOrder"

  Public Shared Function GetSQL_Insert_SalesOrder(typSalesOrder As cls_SalesOrder, typConnection As IConnectionVars) As String
    Const THIS_METHOD As String = "GetSQL_Insert_SalesOrder"
    Dim sSQLString As String = ""

    Try
      With typSalesOrder
        sSQLString = " INSERT INTO [SalesOrder_Quote] "
        sSQLString &= " ( "
        sSQLString &= "  [OrderNo] "
        sSQLString &= ", [BackOrderNo] "
        sSQLString &= ", [OrderDate] "
        sSQLString &= ", [CustomerID] "
        sSQLString &= ", [ProspectID]"
        sSQLString &= ", [EmployeeID] "
        sSQLString &= ", [CustomerReference] "
        sSQLString &= ", [Reference] "
        sSQLString &= ", [CustomerPickupFlag] "
        sSQLString &= ", [DestinationID] "
        sSQLString &= ", [DestinationManAddress] "
        sSQLString &= ", [DestinationName] "
        sSQLString &= ", [DestinationAddressID] "
        sSQLString &= ", [DestinationContactName] "
        sSQLString &= ", [DestinationTelephoneNo] "
        sSQLString &= ", [DestinationAreaID] "
        sSQLString &= ", [DeliveryFlag] "
        sSQLString &= ", [DeliveryDate] "
        sSQLString &= ", [DeliveryTimeFrom] "
        sSQLString &= ", [DeliveryTimeTo] "
        sSQLString &= ", [WarehouseID] "
        sSQLString &= ", [DispatchBinID] "
        sSQLString &= ", [OperationalStatusID] "
        sSQLString &= ", [FinancialStatusID] "
        sSQLString &= ", [Instructions] "
        sSQLString &= ", [OrderPrinted] "
        sSQLString &= ", [DespatchDockedPrinted] "
        sSQLString &= ", [AllowPartialBackorders] "
        sSQLString &= ", [Operator] "
        sSQLString &= ", [SubTotal] "
        sSQLString &= ", [LocalSubTotal] "
        sSQLString &= ", [TotalExtraCharges] "
        sSQLString &= ", [LocalTotalExtraCharges] "
        sSQLString &= ", [Tax] "
        sSQLString &= ", [LocalTax] "
        sSQLString &= ", [TotalAmount] "
        sSQLString &= ", [LocalTotalAmount] "
        sSQLString &= ", [ExciseDutyAmount] "
        sSQLString &= ", [Notes] "
        sSQLString &= ", [LastUpdated] "
        sSQLString &= ", [LastUserID] "
        sSQLString &= ", [ChargeZoneID] "
        sSQLString &= ", [DeliveryRunID] "
        sSQLString &= ", [ConsignmentReference] "
        sSQLString &= ", [DateEntered] "
        sSQLString &= ", [EnteredByID] "
        sSQLString &= ", [SalesmanID] "
        sSQLString &= ", [SalesAreaID] "
        sSQLString &= ", [TaxExemptFlag]"
        sSQLString &= ", [TaxExempt]"
        sSQLString &= ", [CarrierID] "
        sSQLString &= ", [IsDirectInvoice] "
        sSQLString &= ", [IsCreditNote] "
        sSQLString &= ", [CreditStock] "
        sSQLString &= ", [CreditInvoiceID] "
        sSQLString &= ", [CreditReasonID] "
        sSQLString &= ", [DespatchDate] "
        sSQLString &= ", [InvoiceDate] "
        sSQLString &= ", [TaxTypeID] "
        sSQLString &= ", [DeliveryRequired] "
        sSQLString &= ", [SalesOrderID] "
        sSQLString &= ", [NumField1] "
        sSQLString &= ", [NumField2] "
        sSQLString &= ", [TextField1] "
        sSQLString &= ", [TextField2] "
        sSQLString &= ", [TextField3] "
        sSQLString &= ", [FlagField1] "
        sSQLString &= ", [FlagField2] "
        sSQLString &= ", [SubcontractorID] "
        sSQLString &= ", [TransportModeID] "

        sSQLString &= " ) "
        sSQLString &= " VALUES "
        sSQLString &= " ( "
        sSQLString &= "  @OrderNo "
        ' Text and dates pass through the connector's Str2SQL and Date2SQL to become SQL literals.
        ' Numbers and flags are joined with VB's default string conversion.
        sSQLString &= ", " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
        sSQLString &= ", " & typConnection.dbcConnector.Date2SQL(.OrderDate)
        sSQLString &= ", " & .CustomerID
        sSQLString &= ", " & .ProspectID
        sSQLString &= ", " & .EmployeeID
        sSQLString &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
        sSQLString &= ", " & typConnection.dbcConnector.Str2SQL(.Reference)
        sSQLString &= ", " & .CustomerPickupFlag
        sSQLString &= ", " & .DestinationID
        sSQLString &= ", " & .DestinationManAddress
        sSQLString &= ", " & typConnection.dbcConnector.Str2SQL(.DestinationName)
        sSQLString &= ", " & .DestinationAddressID
        sSQLString &= ", " & typConnection.dbcConnector.Str2SQL(.DestinationContactName)
        sSQLString &= ", " & typConnection.dbcConnector.Str2SQL(.DestinationTelephoneNo)
        sSQLString &= ", " & .DestinationAreaID
        sSQLString &= ", " & .DeliveryFlag
        sSQLString &= ", " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
        sSQLString &= ", " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeFrom)
        sSQLString &= ", " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeTo)
        sSQLString &= ", " & .WarehouseID
        sSQLString &= ", " & .DispatchBinID
        sSQLString &= ", " & .OperationalStatusID
        sSQLString &= ", " & .FinancialStatusID
        sSQLString &= ", " & typConnection.dbcConnector.Str2SQL(.Instructions)
        sSQLString &= ", " & .OrderPrinted
        sSQLString &= ", " & .DespatchDockedPrinted
        sSQLString &= ", " & .AllowPartialBackorders
        sSQLString &= ", " & typConnection.dbcConnector.Str2SQL(.Operator)
        sSQLString &= ", " & .SubTotal
        sSQLString &= ", " & .LocalSubTotal
        sSQLString &= ", " & .TotalExtraCharges
        sSQLString &= ", " & .LocalTotalExtraCharges
        sSQLString &= ", " & .Tax
        sSQLString &= ", " & .LocalTax
        sSQLString &= ", " & .TotalAmount
        sSQLString &= ", " & .LocalTotalAmount
        sSQLString &= ", " & .ExciseDutyAmount
        sSQLString &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
        ' LastUpdated and DateEntered take the server's getdate(), not values from the object.
        sSQLString &= ", " & "getdate() "
        sSQLString &= ", " & .LastUserID
        sSQLString &= ", " & .ChargeZoneID
        sSQLString &= ", " & .DeliveryRunID
        sSQLString &= ", " & typConnection.dbcConnector.Str2SQL(.ConsignmentReference)
        sSQLString &= ", " & "GetDate() "
        sSQLString &= ", " & .EnteredByID
        sSQLString &= ", " & .SalesmanID
        sSQLString &= ", " & .SalesAreaID
        sSQLString &= ", " & .TaxExemptFlag
        sSQLString &= ", " & typConnection.dbcConnector.Str2SQL(.TaxExempt)
        sSQLString &= ", " & .CarrierID
        sSQLString &= ", " & .IsDirectInvoice
        sSQLString &= ", " & .IsCreditNote
        sSQLString &= ", " & .CreditStock
        sSQLString &= ", " & .CreditInvoiceID
        sSQLString &= ", " & .CreditReasonID
        sSQLString &= ", " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
        sSQLString &= ", " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
        sSQLString &= ", " & .TaxTypeID
        sSQLString &= ", " & .DeliveryRequired
        sSQLString &= ", " & .SalesOrderID
        sSQLString &= ", " & .NumField1
        sSQLString &= ", " & .NumField2
        sSQLString &= ", " & typConnection.dbcConnector.Str2SQL(.TextField1)
        sSQLString &= ", " & typConnection.dbcConnector.Str2SQL(.TextField2)
        sSQLString &= ", " & typConnection.dbcConnector.Str2SQL(.TextField3)
        sSQLString &= ", " & .FlagField1
        sSQLString &= ", " & .FlagField2
        sSQLString &= ", " & .SubcontractorID
        sSQLString &= ", " & .TransportModeID
        sSQLString &= " ) "
      End With

    Catch ex As Exception
      ' On an exception, an EXEC of LogCriticalError replaces the insert text, so the caller runs
      ' that statement instead.
      sSQLString = "EXEC LogCriticalError '" & THIS_METHOD & "'"
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQLString

  End Function

#End Region

#Region "GetSQL_Update_SalesOrder"

  ''' <summary>
  ''' Overwrites every listed column of the row whose ID is .ID, so callers must first load the full
  ''' header. ProspectID, DateEntered and InvoiceID are not in the SET list and keep their stored
  ''' values.
  ''' </summary>
  Public Shared Function GetSQL_Update_SalesOrder(typSalesOrder As cls_SalesOrder, typConnection As IConnectionVars) As String
    Const THIS_METHOD As String = "GetSQL_Update_SalesOrder"
    Dim sSQLString As String = ""

    Try

      With typSalesOrder
        sSQLString = " UPDATE [SalesOrder_Quote] "
        sSQLString &= " SET "
        sSQLString &= "  [OrderNo] = " & typConnection.dbcConnector.Str2SQL(.OrderNo)
        sSQLString &= ", [BackOrderNo] = " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
        sSQLString &= ", [OrderDate] = " & typConnection.dbcConnector.Date2SQL(.OrderDate)
        sSQLString &= ", [CustomerID] = " & .CustomerID
        sSQLString &= ", [EmployeeID] = " & .EmployeeID
        sSQLString &= ", [CustomerReference] = " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
        sSQLString &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
        sSQLString &= ", [CustomerPickupFlag] = " & .CustomerPickupFlag
        sSQLString &= ", [DestinationID] = " & .DestinationID
        sSQLString &= ", [DestinationManAddress] = " & .DestinationManAddress
        sSQLString &= ", [DestinationName] = " & typConnection.dbcConnector.Str2SQL(.DestinationName)
        sSQLString &= ", [DestinationAddressID] = " & .DestinationAddressID
        sSQLString &= ", [DestinationContactName] = " & typConnection.dbcConnector.Str2SQL(.DestinationContactName)
        sSQLString &= ", [DestinationTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.DestinationTelephoneNo)
        sSQLString &= ", [DestinationAreaID] = " & .DestinationAreaID
        sSQLString &= ", [DeliveryFlag] = " & .DeliveryFlag
        sSQLString &= ", [DeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
        sSQLString &= ", [DeliveryTimeFrom] = " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeFrom)
        sSQLString &= ", [DeliveryTimeTo] = " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeTo)
        sSQLString &= ", [WarehouseID] = " & .WarehouseID
        sSQLString &= ", [DispatchBinID] = " & .DispatchBinID
        sSQLString &= ", [OperationalStatusID] = " & .OperationalStatusID
        sSQLString &= ", [FinancialStatusID] = " & .FinancialStatusID
        sSQLString &= ", [Instructions] = " & typConnection.dbcConnector.Str2SQL(.Instructions)
        sSQLString &= ", [OrderPrinted] = " & .OrderPrinted
        sSQLString &= ", [DespatchDockedPrinted] = " & .DespatchDockedPrinted
        sSQLString &= ", [AllowPartialBackorders] = " & .AllowPartialBackorders
        sSQLString &= ", [Operator] = " & typConnection.dbcConnector.Str2SQL(.Operator)
        sSQLString &= ", [SubTotal] = " & .SubTotal
        sSQLString &= ", [LocalSubTotal] = " & .LocalSubTotal
        sSQLString &= ", [TotalExtraCharges] = " & .TotalExtraCharges
        sSQLString &= ", [LocalTotalExtraCharges] = " & .LocalTotalExtraCharges
        sSQLString &= ", [Tax] = " & .Tax
        sSQLString &= ", [LocalTax] = " & .LocalTax
        sSQLString &= ", [TotalAmount] = " & .TotalAmount
        sSQLString &= ", [LocalTotalAmount] = " & .LocalTotalAmount
        sSQLString &= ", [ExciseDutyAmount] = " & .ExciseDutyAmount
        sSQLString &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
        ' LastUpdated always takes the server time on each update, whatever the object holds.
        sSQLString &= ", [LastUpdated] = " & "getdate() "
        sSQLString &= ", [LastUserID] = " & .LastUserID
        sSQLString &= ", [ChargeZoneID] = " & .ChargeZoneID
        sSQLString &= ", [DeliveryRunID] = " & .DeliveryRunID
        sSQLString &= ", [ConsignmentReference] = " & typConnection.dbcConnector.Str2SQL(.ConsignmentReference)
        sSQLString &= ", [EnteredByID] = " & .EnteredByID
        sSQLString &= ", [SalesmanID] = " & .SalesmanID
        sSQLString &= ", [SalesAreaID] = " & .SalesAreaID
        sSQLString &= ", [TaxExemptFlag]  = " & .TaxExemptFlag
        sSQLString &= ", [TaxExempt] = " & typConnection.dbcConnector.Str2SQL(.TaxExempt)
        sSQLString &= ", [CarrierID] = " & .CarrierID
        sSQLString &= ", [IsDirectInvoice] = " & .IsDirectInvoice
        sSQLString &= ", [IsCreditNote] = " & .IsCreditNote
        sSQLString &= ", [CreditStock] = " & .CreditStock
        sSQLString &= ", [CreditInvoiceID] = " & .CreditInvoiceID
        sSQLString &= ", [CreditReasonID] = " & .CreditReasonID
        sSQLString &= ", [DespatchDate] = " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
        sSQLString &= ", [InvoiceDate] = " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
        sSQLString &= ", [TaxTypeID] = " & .TaxTypeID
        sSQLString &= ", [DeliveryRequired] = " & .DeliveryRequired
        sSQLString &= ", [SalesOrderID] = " & .SalesOrderID
        sSQLString &= ", [NumField1] = " & .NumField1
        sSQLString &= ", [NumField2] = " & .NumField2
        sSQLString &= ", [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1)
        sSQLString &= ", [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2)
        sSQLString &= ", [TextField3] = " & typConnection.dbcConnector.Str2SQL(.TextField3)
        sSQLString &= ", [FlagField1] = " & .FlagField1
        sSQLString &= ", [FlagField2] = " & .FlagField2
        sSQLString &= ", [SubcontractorID] = " & .SubcontractorID
        sSQLString &= ", [TransportModeID] = " & .TransportModeID
        sSQLString &= " WHERE "
        sSQLString &= " [ID] "
        sSQLString &= " = "
        ' .ID is joined as a number, for example " WHERE  [ID]  = 42". If ID is 0, no row matches,
        ' and whether that counts as failure depends on ExecTransaction.
        sSQLString &= .ID
      End With

    Catch ex As Exception
      sSQLString = "EXEC LogCriticalError '" & THIS_METHOD & "'"
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQLString

  End Function

#End Region

#Region "GetSQL_SalesOrder"

  ''' <summary>
  ''' The column list must match the names Populate_SalesOrder reads, so a new column has to be
  ''' added in both places. sCondition is appended right after FROM, and an empty condition selects
  ''' every quote.
  ''' </summary>
  Public Shared Function GetSQL_SalesOrder(typConnection As IConnectionVars, Optional sCondition As String = "") As String
    Const THIS_METHOD As String = "GetSQL_SalesOrder"
    Dim sSQLString As String = ""

    Try

      sSQLString = " SELECT "
      sSQLString &= "  [ID] "
      sSQLString &= ", [OrderNo] "
      sSQLString &= ", [BackOrderNo] "
      sSQLString &= ", [OrderDate] "
      sSQLString &= ", [CustomerID] "
      sSQLString &= ", [ProspectID] "
      sSQLString &= ", [EmployeeID] "
      sSQLString &= ", [CustomerReference] "
      sSQLString &= ", [Reference] "
      sSQLString &= ", [CustomerPickupFlag] "
      sSQLString &= ", [DestinationID] "
      sSQLString &= ", [DestinationManAddress] "
      sSQLString &= ", [DestinationName] "
      sSQLString &= ", [DestinationAddressID] "
      sSQLString &= ", [DestinationContactName] "
      sSQLString &= ", [DestinationTelephoneNo] "
      sSQLString &= ", [DestinationAreaID] "
      sSQLString &= ", [DeliveryFlag] "
      sSQLString &= ", [DeliveryDate] "
      sSQLString &= ", [DeliveryTimeFrom] "
      sSQLString &= ", [DeliveryTimeTo] "
      sSQLString &= ", [WarehouseID] "
      sSQLString &= ", [DispatchBinID] "
      sSQLString &= ", [OperationalStatusID] "
      sSQLString &= ", [FinancialStatusID] "
      sSQLString &= ", [Instructions] "
      sSQLString &= ", [OrderPrinted] "
      sSQLString &= ", [DespatchDockedPrinted] "
      sSQLString &= ", [AllowPartialBackorders] "
      sSQLString &= ", [Operator] "
      sSQLString &= ", [SubTotal] "
      sSQLString &= ", [LocalSubTotal] "
      sSQLString &= ", [TotalExtraCharges] "
      sSQLString &= ", [LocalTotalExtraCharges] "
      sSQLString &= ", [Tax] "
      sSQLString &= ", [LocalTax] "
      sSQLString &= ", [TotalAmount] "
      sSQLString &= ", [LocalTotalAmount] "
      sSQLString &= ", [ExciseDutyAmount] "
      sSQLString &= ", [Notes] "
      sSQLString &= ", [LastUpdated] "
      sSQLString &= ", [LastUserID] "
      sSQLString &= ", [ChargeZoneID] "
      sSQLString &= ", [DeliveryRunID] "
      sSQLString &= ", [ConsignmentReference] "
      sSQLString &= ", [DateEntered] "
      sSQLString &= ", [EnteredByID] "
      sSQLString &= ", [SalesmanID] "
      sSQLString &= ", [SalesAreaID] "
      sSQLString &= ", [TaxExemptFlag] "
      sSQLString &= ", [TaxExempt] "
      sSQLString &= ", [InvoiceID] "
      sSQLString &= ", [CarrierID] "
      sSQLString &= ", [IsDirectInvoice] "
      sSQLString &= ", [IsCreditNote] "
      sSQLString &= ", [CreditStock] "
      sSQLString &= ", [CreditInvoiceID] "
      sSQLString &= ", [CreditReasonID] "
      sSQLString &= ", [DespatchDate] "
      sSQLString &= ", [InvoiceDate] "
      sSQLString &= ", [TaxTypeID] "
      sSQLString &= ", [DeliveryRequired] "
      sSQLString &= ", [SalesOrderID] "
      sSQLString &= ", [NumField1] "
      sSQLString &= ", [NumField2] "
      sSQLString &= ", [TextField1] "
      sSQLString &= ", [TextField2] "
      sSQLString &= ", [TextField3] "
      sSQLString &= ", [FlagField1] "
      sSQLString &= ", [FlagField2] "
      sSQLString &= ", [SubcontractorID] "
      sSQLString &= ", [TransportModeID] "
      sSQLString &= " FROM [SalesOrder_Quote] "
      sSQLString &= sCondition

    Catch ex As Exception
      sSQLString = "EXEC LogCriticalError '" & THIS_METHOD & "'"
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQLString
  End Function

#End Region

#Region "GetSQL_Update_SalesOrderFinStatus"

  ''' <summary>
  ''' Returns a conditional update that changes the status only while the row still has
  ''' lExistStatusID. For example, quote 7 moving from status 3 to 4 gives "... SET
  ''' FinancialStatusID = 4 WHERE ID = 7 AND FinancialStatusID = 3", which touches no row if the
  ''' status is no longer 3.
  ''' </summary>
  Public Shared Function GetSQL_Update_SalesOrderFinStatus(lSalesOrderID As Int64, lStatusID As Int64, lExistStatusID As Int64,
                                                           typConnection As IConnectionVars) As String
    Const THIS_METHOD As String = "GetSQL_Update_SalesOrderFinStatus"
    Dim sSQLString As String = ""

    Try

      sSQLString = " UPDATE SalesOrder_Quote SET FinancialStatusID = " & lStatusID
      sSQLString &= " WHERE ID = " & lSalesOrderID
      sSQLString &= " AND FinancialStatusID = " & lExistStatusID

    Catch ex As Exception
      sSQLString = "EXEC LogCriticalError '" & THIS_METHOD & "'"
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQLString

  End Function
#End Region

#Region "UpdateOrderPrintedFlag"

  ''' <summary>
  ''' Sets OrderPrinted through ExecSQL, not the ExecTransaction used by the save methods. The enum
  ''' is joined into the text as its numeric value. Returns the connector's result, or False on an
  ''' exception.
  ''' </summary>
  Public Shared Function UpdateOrderPrintedFlag(lSalesOrderID As Int64, ynYesNo As YesNoType, typConnection As IConnectionVars) As Boolean

    Const THIS_METHOD As String = "UpdateOrderPrintedFlag"
    Dim bSuccess As Boolean

    Try

      Dim sSQLString As String = ""

      sSQLString = "UPDATE SalesOrder_Quote SET "
      sSQLString &= " OrderPrinted = " & ynYesNo
      sSQLString &= " WHERE ID = " & lSalesOrderID

      bSuccess = typConnection.dbcConnector.ExecSQL(sSQLString)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
      bSuccess = False

    End Try

    Return bSuccess

  End Function

#End Region

#Region "Interface iGetDetails"

  ''' <summary>
  ''' Searching by ID queries the table directly. Searching by Code wraps the query as a subquery
  ''' aliased SalesOrder_Quote, so the outer WHERE can filter on the computed OrderNo alias. Any
  ''' other search field returns False before a query runs.
  ''' </summary>
  Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField,
                             chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
    Const THIS_METHOD As String = "GetDetails"
    Dim dtsDetails As DataSet
    Dim sSQLString As String = ""

    Try

      If eSearch <> eSearchField.ID Then
        ' TOP 2 is enough to tell a unique match from an ambiguous one without reading every
        ' duplicate.
        sSQLString &= " SELECT TOP 2 * FROM ("
      End If
      sSQLString &= " SELECT "
      sSQLString &= "  [ID] "
      '2019-10-02 added backorder number
      sSQLString &= ", [OrderNo] + '-' + [BackOrderNo] AS [OrderNo] "

      sSQLString &= " FROM "
      sSQLString &= "   [SalesOrder_Quote] "
      If eSearch = eSearchField.ID Then
        sSQLString &= " WHERE [SalesOrder_Quote].[ID] = " & lID
      Else
        sSQLString &= " ) As [SalesOrder_Quote] "
        sSQLString &= " WHERE "
        Select Case eSearch
          Case eSearchField.Code
            sSQLString &= " [OrderNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
          Case Else
            Return False
        End Select
      End If


      dtsDetails = chlHandler.DatabaseObject.GetDataSet(sSQLString)

      Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDetails)
        Case TrueFalseErrorType.Error
          chlHandler.Err_Handler(THIS_METHOD, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
          Return False

        Case TrueFalseErrorType.True
          Return False

        Case TrueFalseErrorType.False
          ' Two rows mean the code is not unique, so nothing is returned through the ByRef
          ' arguments.
          If dtsDetails.Tables(0).Rows.Count > 1 Then
            Return False
          End If
          With dtsDetails.Tables(0)
            ' On success the ByRef arguments get the combined order number and the row ID, and the
            ' description is always blank.
            sCode = .Rows(0).Item("OrderNo")
            sDescription = ""
            lID = .Rows(0).Item("ID")
          End With

          Return True
      End Select

    Catch ex As Exception
      chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)

    End Try

    Return False

  End Function

#End Region

#Region "CancelSalesQuote"
  ''' <summary>
  ''' Cancels a quote, always in its own transaction. It refuses, with a user message, when the
  ''' quote is already cancelled or its financial status is not Priced. Otherwise it sets both
  ''' statuses to their cancelled IDs in one statement.
  ''' </summary>
  Public Shared Function CancelSalesOrder(lSalesOrderID As Int64, typConnection As IConnectionVars) As Boolean

    Const THIS_METHOD As String = "CancelSalesOrder"

    Dim bReturn As Boolean

    Try

      Dim sSQLString As String

      sSQLString = ""

      ' The three IDs are looked up by their enum values in the status parameter lists. If the
      ' cancelled operational ID comes back 0, all three are looked up again on the next call.
      If _lCancelledOpStatusID = 0 Then
        _lCancelledOpStatusID = typConnection.prmParameters.GetParamID("SALES_ORDER_PHYSICAL_STATUS", SearchParam_Types.Value, eSalesOrdPhysicalStatus.Cancelled,
                                                                       SearchParam_SortByTypes.SortBy_Value)
        _lCancelledFinStatusID = typConnection.prmParameters.GetParamID("SALES_ORDER_FINANCIAL_STATUS", SearchParam_Types.Value, eSalesOrdFinancialStatus.Cancelled,
                                                                        SearchParam_SortByTypes.SortBy_Value)
        _lPricedFinStatusID = typConnection.prmParameters.GetParamID("SALES_ORDER_FINANCIAL_STATUS", SearchParam_Types.Value, eSalesOrdFinancialStatus.Priced,
                                                                     SearchParam_SortByTypes.SortBy_Value)
      End If

      sSQLString = GetSQL_SalesOrder(typConnection, " WHERE ID = " & lSalesOrderID)
      ' A quote that is not found maps to a default object with zero statuses. Unless the Priced
      ' ID is itself 0, it fails the Priced check below and gets the second message.
      Dim typSalesOrder As cls_SalesOrder = Populate_SalesOrder(typConnection.dbcConnector.GetDataSet(sSQLString), typConnection, 0)

      If typSalesOrder.OperationalStatusID = _lCancelledOpStatusID Then
        typConnection.chlHandler.MLMsg_Handler("CancelSalesOrder_1", MsgBoxStyle.Exclamation)
        Return False
      End If

      ' Only a Priced quote may be cancelled; any other financial status stops here before a
      ' transaction begins.
      If typSalesOrder.FinancialStatusID <> _lPricedFinStatusID Then
        typConnection.chlHandler.MLMsg_Handler("CancelSalesOrder_2", MsgBoxStyle.Exclamation)
        Return False
      End If

      'Begin Txn
      If typConnection.dbcConnector.BeginTransaction = False Then
        ' If the transaction cannot begin, the method returns False and no message is shown.
        Return False
      End If

      sSQLString = " UPDATE SalesOrder_Quote "
      sSQLString &= " SET OperationalStatusID = " & _lCancelledOpStatusID
      sSQLString &= ", FinancialStatusID = " & _lCancelledFinStatusID
      sSQLString &= " WHERE ID = " & lSalesOrderID

      bReturn = typConnection.dbcConnector.ExecTransaction(sSQLString)

      If bReturn = True Then
        bReturn = typConnection.dbcConnector.CommitTransaction
      End If

      ' A failed update or commit rolls back, and any exception the connector kept is reported.
      If bReturn = False Then
        typConnection.dbcConnector.RollbackTransaction()
        If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
          typConnection.chlHandler.Err_Handler(THIS_METHOD, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        End If
      End If


    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
      typConnection.dbcConnector.RollbackTransaction()

    End Try
    Return bReturn

  End Function
#End Region


#Region "GetSalesOrder"
  ''' <summary>
  ''' Builds an unsaved sales order from a quote and writes nothing to the database. The clone gets
  ''' the confirmed status, QuoteID set to the quote's ID, the quote's number as its Reference, and
  ''' OrderPrinted cleared. Each line loses its ID and original product ID and takes the header's
  ''' warehouse. If the clone has no line array, .Length throws, the error is reported, and the
  ''' clone comes back with only the header changes made so far.
  ''' </summary>
  Public Shared Function GetSalesOrderFromSalesQuote(typSalesQuote As cls_SalesOrder, lPhysicalStatusID_Confirmed As Int64,
                                                     typConnection As IConnectionVars) As cls_SalesOrder
    Const THIS_METHOD As String = "GetSalesOrderFromSalesQuote"
    Dim sReturn As New cls_SalesOrder


    Try


      sReturn = typSalesQuote.Clone
      With sReturn
        .OperationalStatusID = lPhysicalStatusID_Confirmed
        .QuoteID = typSalesQuote.ID
        .Reference = typSalesQuote.OrderNo
        .OrderPrinted = 0

        For iLine = 0 To .SalesOrderLines.Length - 1
          With .SalesOrderLines(iLine)
            ' Zeroed so the new order's lines no longer carry the quote's line IDs.
            .ID = 0
            'reset the original product ID as well
            ._OrigProductID = 0

            .WarehouseID = sReturn.WarehouseID
          End With
        Next
      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
    End Try

    Return sReturn
  End Function
#End Region

#Region "GetSalesOrderDetail"
  ''' <summary>
  ''' Returns the full quote: the header with address, debtor, warehouse flags and fleet, plus its
  ''' lines and extra charges. The result is stored only after all three loads finish, so an
  ''' exception returns an empty object rather than a partial one.
  ''' </summary>
  Public Shared Function GetSalesOrderDetail(lSalesOrderID As Int64, typConnection As IConnectionVars) As cls_SalesOrder
    Const THIS_METHOD As String = "GetSalesOrderDetail"
    Dim typSalesOrder As New cls_SalesOrder

    Try
      Dim typDetail As cls_SalesOrder = GetSalesOrder(lSalesOrderID, typConnection, False)
      ' Lines are assigned from the helper's return value. Extra charges are loaded through the
      ' order object passed in, since nothing is assigned from that call.
      typDetail.SalesOrderLines = clsSalesOrderLine_Quote.GetSalesOrderLines(typDetail.ID, typConnection)
      clsSalesOrderExtraCharge_Quote.GetSalesOrderExtraCharges(typDetail, typConnection)
      typSalesOrder = typDetail

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(THIS_METHOD, ex, MsgBoxStyle.Critical)
    End Try

    Return typSalesOrder
  End Function
#End Region

End Class
