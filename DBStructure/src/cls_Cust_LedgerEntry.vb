''' <summary>
''' Holds one customer ledger entry, as deserialized from the JSON rows that GetDebtorInvoices
''' receives; JSON fields map onto the properties by name. Every property is a String, so amounts,
''' dates and IDs keep the text form the service sent, and any numeric or date handling falls to
''' callers. Document_Type and Source_Code start as "Invoice" and "Sales" and keep those values when
''' a row omits them.
''' </summary>
Public Class cls_Cust_LedgerEntry
    Public Property Entry_No As String
    Public Property Transaction_No As String
    Public Property Customer_No As String
    Public Property Posting_Date As String  'String
    Public Property Pmt_Discount_Date As String  'String
    Public Property Document_Date As String  'String
    Public Property Document_Type As String = "Invoice"  'String
    Public Property Document_No As String  'String
    Public Property Salesperson_Code As String  'String
    Public Property Source_Code As String = "Sales"
    Public Property Reason_Code As String  'String
    Public Property IC_Partner_Code As String  'String
    Public Property Open As String

    Public Property Currency_Code As String  'String
    Public Property Dimension_Set_ID As String  'String
    Public Property Amount As String
    Public Property Debit_Amount As String
    Public Property Credit_Amount As String
    Public Property Remaining_Amount As String
    Public Property Amount_LCY As String
    Public Property Debit_Amount_LCY As String
    Public Property Credit_Amount_LCY As String
    Public Property Remaining_Amount_LCY As String
    Public Property Original_Amount_LCY As String

    Public Property Customer_Name As String  'String

#Disable Warning IDE1006 ' Naming Styles
    Public Property AuxiliaryIndex1 As String  'String
#Enable Warning IDE1006 ' Naming Styles
End Class
