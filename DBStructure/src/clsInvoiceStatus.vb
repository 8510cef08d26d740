''' <summary>
''' Keeps one process-wide cached database ID for each invoice status and hands it out through the
''' InvoiceStatusID property. On the first request for a status, it looks the ID up with
''' prmParameters.GetParamID under the "INVOICE_STATUS" parameter, matching the enum value
''' numerically, and stores it in that status's Shared field. Later calls for that status return the
''' stored field without touching the connection. The cache belongs to the class, not to a
''' connection, so whichever typConnection first resolves a status fixes the value for every later
''' caller.
''' </summary>
Public Class clsInvoiceStatus
    ''' <summary>
    ''' Each field caches one status ID; zero means "not resolved yet", so a status that really
    ''' resolves to zero is looked up again on every call.
    ''' </summary>
    Private Shared _lInvoiceStatus_Cancel As Long
    Private Shared _lInvoiceStatus_Distributed As Long
    Private Shared _lInvoiceStatus_Entered As Long
    Private Shared _lInvoiceStatus_Update As Long
    Private Shared _lInvoiceStatus_Reserved As Long

    Public Shared ReadOnly Property InvoiceStatusID(eStatus As eInvoiceStatus, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long
        Get
            Select Case eStatus
                Case eInvoiceStatus.Invoice_Status_Cancel
                    ' The lookup runs only while the field is still zero; every other status
                    ' branch below repeats this lazy pattern with its own field.
                    If _lInvoiceStatus_Cancel = 0 Then
                        _lInvoiceStatus_Cancel = CLng(typConnection.prmParameters.GetParamID("INVOICE_STATUS", LANTAVIA.Enums.SearchParam_Types.Ext_Equal, eInvoiceStatus.Invoice_Status_Cancel, LANTAVIA.Enums.SearchParam_SortByTypes.Sort_Numeric))
                    End If
                    Return _lInvoiceStatus_Cancel
                Case eInvoiceStatus.Invoice_Status_Distributed
                    If _lInvoiceStatus_Distributed = 0 Then
                        _lInvoiceStatus_Distributed = CLng(typConnection.prmParameters.GetParamID("INVOICE_STATUS", LANTAVIA.Enums.SearchParam_Types.Ext_Equal, eInvoiceStatus.Invoice_Status_Distributed, LANTAVIA.Enums.SearchParam_SortByTypes.Sort_Numeric))
                    End If
                    Return _lInvoiceStatus_Distributed
                Case eInvoiceStatus.Invoice_Status_Entered
                    If _lInvoiceStatus_Entered = 0 Then
                        _lInvoiceStatus_Entered = CLng(typConnection.prmParameters.GetParamID("INVOICE_STATUS", LANTAVIA.Enums.SearchParam_Types.Ext_Equal, eInvoiceStatus.Invoice_Status_Entered, LANTAVIA.Enums.SearchParam_SortByTypes.Sort_Numeric))
                    End If
                    Return _lInvoiceStatus_Entered
                Case eInvoiceStatus.Invoice_Status_Update
                    If _lInvoiceStatus_Update = 0 Then
                        _lInvoiceStatus_Update = CLng(typConnection.prmParameters.GetParamID("INVOICE_STATUS", LANTAVIA.Enums.SearchParam_Types.Ext_Equal, eInvoiceStatus.Invoice_Status_Update, LANTAVIA.Enums.SearchParam_SortByTypes.Sort_Numeric))
                    End If
                    Return _lInvoiceStatus_Update
                Case eInvoiceStatus.Invoice_Status_Reserved
                    If _lInvoiceStatus_Reserved = 0 Then
                        _lInvoiceStatus_Reserved = CLng(typConnection.prmParameters.GetParamID("INVOICE_STATUS", LANTAVIA.Enums.SearchParam_Types.Ext_Equal, eInvoiceStatus.Invoice_Status_Reserved, LANTAVIA.Enums.SearchParam_SortByTypes.Sort_Numeric))
                    End If
                    Return _lInvoiceStatus_Reserved
                ' A status value with no branch returns zero without querying, matching the
                ' "unresolved" value used by the cache fields.
                Case Else
                    Return 0
            End Select
        End Get
    End Property
End Class
