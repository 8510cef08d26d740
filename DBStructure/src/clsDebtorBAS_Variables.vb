''' <summary>
''' The INVOICE_TYPE parameter IDs that the tax (BAS) and FCM register code compare invoices
''' with, one per eInvoiceRunType value (the value is held in NumField1). They are loaded once and
''' shared by every caller, the way clsThaiTax_Detail keeps its one instance.
''' </summary>
Public Class clsDebtorBAS_Variables

    Public Shared lInvoiceTypeID_Consignment As Long
    Public Shared lInvoiceTypeID_SalesOrder As Long
    Public Shared lInvoiceTypeID_Manual As Long
    Public Shared lInvoiceTypeID_ManualService As Long
    Public Shared lCreditNotesTypeID_Manual As Long
    Public Shared lCreditNotesTypeID_ManualService As Long

    Public Sub New(ByVal typConnection As IConnectionVars)
        LoadData(typConnection)
    End Sub

    ''' <summary>
    ''' Loads the IDs unless an earlier call found them.
    ''' </summary>
    Public Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            If lInvoiceTypeID_Consignment > 0 Then Exit Sub

            lInvoiceTypeID_Consignment = GetInvoiceTypeID(eInvoiceRunType.Consignment, typConnection)
            lInvoiceTypeID_SalesOrder = GetInvoiceTypeID(eInvoiceRunType.SalesOrder, typConnection)
            lInvoiceTypeID_Manual = GetInvoiceTypeID(eInvoiceRunType.Manual_Invoice, typConnection)
            lInvoiceTypeID_ManualService = GetInvoiceTypeID(eInvoiceRunType.Manual_ServiceInvoice, typConnection)
            lCreditNotesTypeID_Manual = GetInvoiceTypeID(eInvoiceRunType.Manual_CreditNotes, typConnection)
            lCreditNotesTypeID_ManualService = GetInvoiceTypeID(eInvoiceRunType.Manual_ServiceCreditNote, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Shared Function GetInvoiceTypeID(ByVal eType As eInvoiceRunType, ByVal typConnection As IConnectionVars) As Long
        Return typConnection.prmParameters.GetParamID("INVOICE_TYPE", SearchParam_Types.NumField1, CStr(CInt(eType)), SearchParam_SortByTypes.Code)
    End Function

End Class
