' Loads once, at construction, the document type and category IDs and default tax rate that
' callers read from the public fields, all through the given connection.
Imports LANTAVIA.Enums

Public Class clsCreditorInvoiceUpdate_Variables

    Public lBASDocTypeID_CreditNote As Long
    Public lBASDocTypeID_Invoice As Long
    Public lG14_ID As Long
    Public lG18_ID As Long

    Public decDefaultTaxRate As Decimal

    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            ' Matches on the parameter value, so the numbers go in as strings.
            lBASDocTypeID_CreditNote = typConnection.prmParameters.GetParamID("BAS_DOCUMENT_TYPE", SearchParam_Types.ByParamValue, CStr(4), SearchParam_SortByTypes.SortOrder)
            lBASDocTypeID_Invoice = typConnection.prmParameters.GetParamID("BAS_DOCUMENT_TYPE", SearchParam_Types.ByParamValue, CStr(2), SearchParam_SortByTypes.SortOrder)
            lG14_ID = clsBASCategory.GetBASCategoryID(eBASCategories.Zahlungsbedingungen, typConnection)
            lG18_ID = clsBASCategory.GetBASCategoryID(eBASCategories.Mahnstopp, typConnection)
            decDefaultTaxRate = clsTax.GetDefaultTaxRate(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
