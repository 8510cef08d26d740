Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Purchase credits ([PurchaseCredit]): goods sent back to a supplier (or charged to a customer),
''' read for their request, pick slip and despatch documents, which set its printed flags.
''' </summary>
Public Class clsPurchaseCredit

    ''' <summary>The credit with this ID (a blank one when there is none or on an error).</summary>
    Public Shared Function GetPurchaseCreditDetails(ByVal lPurchaseCreditID As Long, ByVal typConnection As IConnectionVars) As cls_PurchaseCredit
        Dim typPurchaseCredit As New cls_PurchaseCredit
        Try
            Dim dtsCredit As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [PurchaseCredit] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lPurchaseCreditID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCredit)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    typPurchaseCredit = Populate_PurchaseCredit(dtsCredit.Tables(0).Rows(0))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseCredit
    End Function

    ' A date column's value, or Date's default when it is empty.

    ''' <summary>The credit of the row, column by column (the supplier, customer and receiver address by their IDs).</summary>
    Public Shared Function Populate_PurchaseCredit(ByVal drRow As DataRow) As cls_PurchaseCredit
        Dim typPurchaseCredit As New cls_PurchaseCredit
        With typPurchaseCredit
            .ID = CLng(drRow("ID"))
            .StatusID = CLng(Val(drRow("StatusID").ToString))
            .Charged = CType(CInt(Val(drRow("Charged").ToString)), ePurchaseCreditCharged)
            .Customer.ID = CLng(Val(drRow("CustomerID").ToString))
            .Supplier.ID = CLng(Val(drRow("SupplierID").ToString))
            .ReceiverName = drRow("ReceiverName").ToString
            .RequestPrinted = Val(drRow("RequestPrinted").ToString) <> 0
            .CreditNo = drRow("CreditNo").ToString
            .CreditDate = clsCommonFunctions.ColumnDate(drRow("CreditDate"))
            .ReceiverContactName = drRow("ReceiverContactName").ToString
            .DeliverByDate = clsCommonFunctions.ColumnDate(drRow("DeliverByDate"))
            .Reference = drRow("Reference").ToString
            .EnteredByID = CLng(Val(drRow("EnteredByID").ToString))
            .RequestedByID = CLng(Val(drRow("RequestedByID").ToString))
            .ReasonID = CLng(Val(drRow("ReasonID").ToString))
            .Notes = drRow("Notes").ToString
            .PurchaseOrderID = CLng(Val(drRow("PurchaseOrderID").ToString))
            .Instructions = drRow("Instructions").ToString
            .SubTotal = CDec(Val(drRow("SubTotal").ToString))
            .TotalExtraCharges = Val(drRow("TotalExtraCharges").ToString)
            .Tax = Val(drRow("Tax").ToString)
            .TotalAmount = Val(drRow("TotalAmount").ToString)
            .CarrierID = CLng(Val(drRow("CarrierID").ToString))
            .DespatchDocketPrinted = Val(drRow("DespatchDocketPrinted").ToString) <> 0
            .PickingSlipPrinted = Val(drRow("PickingSlipPrinted").ToString) <> 0
            .DespatchDate = clsCommonFunctions.ColumnDate(drRow("DespatchDate"))
            .ReceiverTelephoneNo = drRow("ReceiverTelephoneNo").ToString
            .ConsignmentRef = drRow("ConsignmentRef").ToString
            .ReceiverAddress.ID = CLng(Val(drRow("ReceiverAddressID").ToString))
        End With
        Return typPurchaseCredit
    End Function

    ''' <summary>
    ''' Marks the document sPrintedField names as printed (RequestPrinted, PickingSlipPrinted or
    ''' DespatchDocketPrinted) and, unless eNewStatus is None or NoChange, moves the credit to
    ''' that status. Errors are reported through the handler.
    ''' </summary>
    Public Shared Sub UpdatePrintedFlag(ByVal lPurchaseCreditID As Long, ByVal sPrintedField As String, ByVal typConnection As IConnectionVars, ByVal eNewStatus As ePurchaseCreditStatus)
        Try
            Select Case sPrintedField
                Case "RequestPrinted", "PickingSlipPrinted", "DespatchDocketPrinted"
                Case Else
                    Exit Sub
            End Select
            Dim htParameters As New Hashtable From {{"@ID", lPurchaseCreditID}, {"@Printed", CInt(YesNoType.Yes)}}
            Dim sSQL As String = " UPDATE [PurchaseCredit] SET [" & sPrintedField & "] = @Printed "
            If eNewStatus <> ePurchaseCreditStatus.None AndAlso eNewStatus <> ePurchaseCreditStatus.NoChange Then
                sSQL &= ", [StatusID] = @StatusID "
                htParameters.Add("@StatusID", CLng(Val(clsPurchaseCreditStatusVar.GetValue(eNewStatus, typConnection, ReturnTypes.ID))))
            End If
            sSQL &= " WHERE [ID] = @ID "
            If Not typConnection.dbcConnector.ExecSQL(sSQL, htParameters) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
