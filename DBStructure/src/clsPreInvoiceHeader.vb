' Reads pre-invoice headers from [FMS_PreInvoiceHeader]. GetFMS_PreInvoiceHeader loads the row
' with the given ID through a parameterised query and passes it to Populate_FMS_PreInvoiceHeader,
' which copies the columns into a cls_FMS_PreInvoiceHeader. Database errors and exceptions go to
' the connection's error handler, and the caller still gets a header, which is empty when nothing
' was read.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' Pre-invoices: invoices being prepared by an invoice run before they become invoices
''' ([FMS_PreInvoiceHeader]; lines in [FMS_PreInvoiceLines], clsPreInvoiceLines).
''' </summary>
Public Class clsPreInvoiceHeader

    ''' <summary>
    ''' A pre-invoice header from its row, column by column (NULLs leave the defaults).
    ''' </summary>
    Public Shared Function Populate_FMS_PreInvoiceHeader(ByVal dtrRow As DataRow) As cls_FMS_PreInvoiceHeader
        ' Each column named below must exist in dtrRow, because the DataRow indexer throws on an
        ' unknown column. This method has no Try, so its conversion errors reach the caller.
        Dim typHeader As New cls_FMS_PreInvoiceHeader
        ' The stored integer becomes the YesNoType member with the same number.
        If Not IsDBNull(dtrRow("ConsolidateInv")) Then typHeader.ConsolidateInv = CType(CInt(dtrRow("ConsolidateInv")), YesNoType)
        If Not IsDBNull(dtrRow("CustAddrID")) Then typHeader.CustAddrID = CLng(dtrRow("CustAddrID"))
        ' Text columns are not checked for NULL, because DBNull.ToString gives an empty string.
        typHeader.CustCode = dtrRow("CustCode").ToString
        typHeader.CustContact = dtrRow("CustContact").ToString
        If Not IsDBNull(dtrRow("CustID")) Then typHeader.CustID = CLng(dtrRow("CustID"))
        typHeader.CustName = dtrRow("CustName").ToString
        If Not IsDBNull(dtrRow("DateField1")) Then typHeader.DateField1 = CDate(dtrRow("DateField1"))
        If Not IsDBNull(dtrRow("DateField2")) Then typHeader.DateField2 = CDate(dtrRow("DateField2"))
        If Not IsDBNull(dtrRow("LanguageID")) Then typHeader.LanguageID = CLng(dtrRow("LanguageID"))
        typHeader.Notes = dtrRow("Notes").ToString
        ' The NumField values and most totals are read as Double. SubTotal alone is read as
        ' Decimal.
        If Not IsDBNull(dtrRow("NumField1")) Then typHeader.NumField1 = CDbl(dtrRow("NumField1"))
        If Not IsDBNull(dtrRow("NumField10")) Then typHeader.NumField10 = CDbl(dtrRow("NumField10"))
        If Not IsDBNull(dtrRow("NumField2")) Then typHeader.NumField2 = CDbl(dtrRow("NumField2"))
        If Not IsDBNull(dtrRow("NumField3")) Then typHeader.NumField3 = CDbl(dtrRow("NumField3"))
        If Not IsDBNull(dtrRow("NumField4")) Then typHeader.NumField4 = CDbl(dtrRow("NumField4"))
        If Not IsDBNull(dtrRow("NumField5")) Then typHeader.NumField5 = CDbl(dtrRow("NumField5"))
        If Not IsDBNull(dtrRow("NumField6")) Then typHeader.NumField6 = CDbl(dtrRow("NumField6"))
        If Not IsDBNull(dtrRow("NumField7")) Then typHeader.NumField7 = CDbl(dtrRow("NumField7"))
        If Not IsDBNull(dtrRow("NumField8")) Then typHeader.NumField8 = CDbl(dtrRow("NumField8"))
        If Not IsDBNull(dtrRow("NumField9")) Then typHeader.NumField9 = CDbl(dtrRow("NumField9"))
        If Not IsDBNull(dtrRow("SubTotal")) Then typHeader.SubTotal = CDec(dtrRow("SubTotal"))
        typHeader.TextField1 = dtrRow("TextField1").ToString
        typHeader.TextField5 = dtrRow("TextField5").ToString
        If Not IsDBNull(dtrRow("TotalAmount")) Then typHeader.TotalAmount = CDbl(dtrRow("TotalAmount"))
        If Not IsDBNull(dtrRow("TotalExtras")) Then typHeader.TotalExtras = CDbl(dtrRow("TotalExtras"))
        If Not IsDBNull(dtrRow("TotalTax")) Then typHeader.TotalTax = CDbl(dtrRow("TotalTax"))
        If Not IsDBNull(dtrRow("Type_InvCred")) Then typHeader.Type_InvCred = CLng(dtrRow("Type_InvCred"))
        Return typHeader
    End Function

    ''' <summary>
    ''' The pre-invoice header with that ID (an empty one when not found).
    ''' </summary>
    Public Shared Function GetFMS_PreInvoiceHeader(ByVal lPreInvoiceID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_PreInvoiceHeader
        Dim typHeader As New cls_FMS_PreInvoiceHeader
        Try
            ' The ID is passed as the @ID parameter, and "Table" names the DataTable that is
            ' filled.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [FMS_PreInvoiceHeader] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lPreInvoiceID}})
            ' Error reports the connector's last exception. True (no rows) leaves the empty header
            ' from above. False means at least one row, and only the first is used.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    typHeader = Populate_FMS_PreInvoiceHeader(dtsDataset.Tables(0).Rows(0))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' On an error or a missing row, this is the default header rather than Nothing, so callers
        ' cannot tell "not found" from "failed" by the return value alone.
        Return typHeader
    End Function

End Class
