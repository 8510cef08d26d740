' Caches, in shared fields, the IDs of parameter rows looked up through prmParameters, so other
' code can compare stored status and type IDs against them. Initialise fills the fields. It
' refreshes the extra-charge value on every call. It loads the rest only while the customer-order
' PreInvoice ID is still 0, so that field doubles as the loaded flag. Every field is Public Shared
' and writable. The numeric fields read 0 until Initialise has run against the parameter tables,
' so Initialise must be called before they are used.
Imports LANTAVIA.Interfaces

Public Class clsWMS_Variables
    ''' <summary>
    ''' Filled on every Initialise call, before the early-exit check, from the TRANSLATIONS
    ''' parameter whose part name is "Extra Charge".
    ''' </summary>
    Public Shared _sExtraCharge As String
    ''' <summary>
    ''' These customer-order IDs come from CUSTOMER_ORDER_FINANCIAL_STATUS rows, chosen by their
    ''' NumField1 value. A field stays 0 if no row carries its number.
    ''' </summary>
    Public Shared _lCustOrdFinStatusID_Entered As Long
    Public Shared _lCustOrdFinStatusID_Priced As Long
    Public Shared _lCustOrdFinStatusID_ReadyForInvoice As Long
    ''' <summary>
    ''' Apart from its own meaning, a nonzero value here makes Initialise skip every load after the
    ''' extra-charge lookup.
    ''' </summary>
    Public Shared _lCustOrdFinStatusID_PreInvoice As Long
    Public Shared _lCustOrdFinStatusID_Invoiced As Long
    Public Shared _lCustOrdFinStatusID_NonInvoiceable As Long 'added 11/8/21 for consigmnt stock 
    ''' <summary>
    ''' Filled the same way from STOCK_ORDER_FIN_STATUS, using the same NumField1 numbers as the
    ''' customer-order fields.
    ''' </summary>
    Public Shared _lReceiptFinStatusID_Entered As Long
    Public Shared _lReceiptFinStatusID_Priced As Long
    Public Shared _lReceiptFinStatusID_ReadyForInvoice As Long
    Public Shared _lReceiptFinStatusID_PreInvoice As Long
    Public Shared _lReceiptFinStatusID_Invoiced As Long
    Public Shared _lReceiptFinStatusID_NonInvoiceable As Long 'added 11/8/21 for consigmnt stock 
    ''' <summary>
    ''' Looked up in STOCK_ORDER_STATUS by IntField1, not read from a status list.
    ''' </summary>
    Public Shared _lReceiptPhysStatusID_Receipted As Long
    ''' <summary>
    ''' Filled from SERVICE_CHARGE_STATUS. There is no Entered field for service charges, so a row
    ''' with NumField1 1 is ignored.
    ''' </summary>
    Public Shared _lServChargeFinStatusID_Priced As Long
    Public Shared _lServChargeFinStatusID_ReadyForInvoice As Long
    Public Shared _lServChargeFinStatusID_PreInvoice As Long
    Public Shared _lServChargeFinStatusID_Invoiced As Long
    Public Shared _lServChargeFinStatusID_Cancelled As Long
    Public Shared _lServChargeFinStatusID_NonInvoiceable As Long 'added 11/8/21 for consigmnt stock 
    ''' <summary>
    ''' Filled from SERVICE_CREDIT_STATUS with the same numbers as the service-charge fields.
    ''' </summary>
    Public Shared _lServCreditFinStatusID_Priced As Long
    Public Shared _lServCreditFinStatusID_ReadyForInvoice As Long
    Public Shared _lServCreditFinStatusID_PreInvoice As Long
    Public Shared _lServCreditFinStatusID_Invoiced As Long
    Public Shared _lServCreditFinStatusID_Cancelled As Long
    Public Shared _lServCreditFinStatusID_NonInvoiceable As Long 'added 11/8/21 for consigmnt stock 
    ''' <summary>
    ''' Both run-type IDs are found in INVOICE_RUN_TYPE by their IntField1 value.
    ''' </summary>
    Public Shared _lInvRunTypeID As Long
    Public Shared _lIMSInvRunTypeID As Long
    Public Shared _lRecordTypeID_Invoice As Long
    Public Shared _lRecordTypeID_Credit As Long
    ''' <summary>
    ''' Looked up in INVOICE_TYPE by IntField1.
    ''' </summary>
    Public Shared _lConsolidatedID As Long

    ''' <summary>
    ''' Loads every lookup ID from the parameter tables. An exception is reported through
    ''' Err_Handler and not rethrown, so fields assigned before the failure keep their new values
    ''' and the rest keep their old ones, except that the customer-order PreInvoice ID is reset to
    ''' 0 so that the next call loads everything again.
    ''' </summary>
    Public Shared Sub Initialise(ByVal typConnection As IConnectionVars)
        Dim dtvFinStatuses As DataView

        Dim lLoop As Integer
        ' Val returns a Double, so the status numbers are compared as Doubles against whole-number
        ' constants.
        Dim dblFinRowStatusNumber As Double

        Try
            _sExtraCharge = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.SPT_PartName, "Extra Charge", LANTAVIA.Enums.SearchParam_SortByTypes.SPST_None)

            ' The guard trusts one field. If CUSTOMER_ORDER_FINANCIAL_STATUS has no row with
            ' NumField1 4, this field stays 0 and every call reloads everything.
            If _lCustOrdFinStatusID_PreInvoice > 0 Then
                Exit Sub
            End If

            _lInvRunTypeID = typConnection.prmParameters.GetParamID("INVOICE_RUN_TYPE", LANTAVIA.Enums.SearchParam_Types.SPT_IntField1, 5, LANTAVIA.Enums.SearchParam_SortByTypes.SPST_Default)
            _lIMSInvRunTypeID = typConnection.prmParameters.GetParamID("INVOICE_RUN_TYPE", LANTAVIA.Enums.SearchParam_Types.SPT_IntField1, 6, LANTAVIA.Enums.SearchParam_SortByTypes.SPST_Default)
            _lRecordTypeID_Invoice = typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", LANTAVIA.Enums.SearchParam_Types.SPT_IntField1, 1, LANTAVIA.Enums.SearchParam_SortByTypes.SPST_Default)
            _lRecordTypeID_Credit = typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", LANTAVIA.Enums.SearchParam_Types.SPT_IntField1, 2, LANTAVIA.Enums.SearchParam_SortByTypes.SPST_Default)
            _lConsolidatedID = typConnection.prmParameters.GetParamID("INVOICE_TYPE", LANTAVIA.Enums.SearchParam_Types.SPT_IntField1, 2, LANTAVIA.Enums.SearchParam_SortByTypes.SPST_Default)
            'Setup Financial Status look up statuses for customer orders

            dtvFinStatuses = typConnection.prmParameters.GetParamDataView("CUSTOMER_ORDER_FINANCIAL_STATUS", True, False)

            ' If GetParamDataView returns Nothing, .Count throws and the Catch runs, leaving the
            ' later lists unloaded.
            For lLoop = 0 To dtvFinStatuses.Count - 1
                ' Val over ToString turns a NULL or non-numeric NumField1 into 0, which matches no
                ' branch, so such rows are skipped. When two rows share a number, the later row in
                ' the view wins. Example: rows with IDs 31 and 40 both at 4 leave PreInvoice at
                ' 40.
                dblFinRowStatusNumber = Val(dtvFinStatuses.Item(lLoop)("NumField1").ToString)
                If dblFinRowStatusNumber = 1 Then
                    ' ID is converted implicitly to Long; a DBNull ID throws here and ends the
                    ' load through the Catch.
                    _lCustOrdFinStatusID_Entered = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber = 2 Then
                    _lCustOrdFinStatusID_Priced = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber = 4 Then
                    _lCustOrdFinStatusID_PreInvoice = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber = 3 Then
                    _lCustOrdFinStatusID_ReadyForInvoice = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber = 5 Then
                    _lCustOrdFinStatusID_Invoiced = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber = 8 Then
                    _lCustOrdFinStatusID_NonInvoiceable = dtvFinStatuses.Item(lLoop)("ID")
                End If
            Next

            'Setup Financial Status look up statuses for recipts (Stock Order)

            dtvFinStatuses = typConnection.prmParameters.GetParamDataView("STOCK_ORDER_FIN_STATUS", True, False)

            ' The receipt list is mapped with the same numbers and the same skip and overwrite
            ' rules as the customer-order loop.
            For lLoop = 0 To dtvFinStatuses.Count - 1
                dblFinRowStatusNumber = Val(dtvFinStatuses.Item(lLoop)("NumField1").ToString)
                If dblFinRowStatusNumber = 1 Then
                    _lReceiptFinStatusID_Entered = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber = 2 Then
                    _lReceiptFinStatusID_Priced = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber = 3 Then
                    _lReceiptFinStatusID_ReadyForInvoice = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber = 4 Then
                    _lReceiptFinStatusID_PreInvoice = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber = 5 Then
                    _lReceiptFinStatusID_Invoiced = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber = 8 Then
                    _lReceiptFinStatusID_NonInvoiceable = dtvFinStatuses.Item(lLoop)("ID")
                End If
            Next
            ' Read after both financial lists, so an exception in either loop leaves this field at
            ' its previous value.
            _lReceiptPhysStatusID_Receipted = typConnection.prmParameters.GetParamID("STOCK_ORDER_STATUS", LANTAVIA.Enums.SearchParam_Types.SPT_IntField1, 2, LANTAVIA.Enums.SearchParam_SortByTypes.SPST_Default)


            'Setup Financial Status look up statuses for SERVICE_CHARGE_STATUS

            dtvFinStatuses = typConnection.prmParameters.GetParamDataView("SERVICE_CHARGE_STATUS", True, False)

            Dim dblFinRowStatusNumber1 As Double

            ' Only NumField1 values 2, 3, 4, 5, 6 and 8 are mapped; any other value leaves the row
            ' unused.
            For lLoop = 0 To dtvFinStatuses.Count - 1
                dblFinRowStatusNumber1 = Val(dtvFinStatuses.Item(lLoop)("NumField1").ToString)
                If dblFinRowStatusNumber1 = 2 Then
                    _lServChargeFinStatusID_Priced = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber1 = 3 Then
                    _lServChargeFinStatusID_ReadyForInvoice = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber1 = 4 Then
                    _lServChargeFinStatusID_PreInvoice = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber1 = 5 Then
                    _lServChargeFinStatusID_Invoiced = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber1 = 6 Then
                    _lServChargeFinStatusID_Cancelled = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber1 = 8 Then
                    _lServChargeFinStatusID_NonInvoiceable = dtvFinStatuses.Item(lLoop)("ID")
                End If
            Next

            'Setup Financial Status look up statuses for SERVICE_CREDIT_STATUS

            dtvFinStatuses = typConnection.prmParameters.GetParamDataView("SERVICE_CREDIT_STATUS", True, False)

            For lLoop = 0 To dtvFinStatuses.Count - 1
                ' VB keeps a variable declared inside a loop alive across iterations, but it is
                ' reassigned before use on each pass, so no value carries over.
                Dim dblFinRowStatusNumber2 As Double
                dblFinRowStatusNumber2 = Val(dtvFinStatuses.Item(lLoop)("NumField1").ToString)
                If dblFinRowStatusNumber2 = 2 Then
                    _lServCreditFinStatusID_Priced = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber2 = 3 Then
                    _lServCreditFinStatusID_ReadyForInvoice = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber2 = 4 Then
                    _lServCreditFinStatusID_PreInvoice = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber2 = 5 Then
                    _lServCreditFinStatusID_Invoiced = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber2 = 6 Then
                    _lServCreditFinStatusID_Cancelled = dtvFinStatuses.Item(lLoop)("ID")
                ElseIf dblFinRowStatusNumber2 = 8 Then
                    _lServCreditFinStatusID_NonInvoiceable = dtvFinStatuses.Item(lLoop)("ID")
                End If
            Next

        Catch Ex As Exception
            ' Without this reset, a load that failed after the customer-order loop had set this
            ' field would be skipped on every later call.
            _lCustOrdFinStatusID_PreInvoice = 0
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
