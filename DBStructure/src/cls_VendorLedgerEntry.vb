''' <summary>
''' Holds one vendor ledger entry, as deserialized from the JSON rows that GetCreditorInvoices
''' receives, with fields matched by name. Unlike the customer entry, Dimension_Set_ID is a Long and
''' most amount fields are Decimal, so they take 0 when a row omits them, while Amount and the dates
''' stay String. Document_Type and Source_Code default to "Invoice" and "PURCHASES".
''' </summary>
Public Class cls_VendorLedgerEntry
    Public Property Entry_No As String
    Public Property Transaction_No As String
    Public Property Vendor_No As String
    Public Property Posting_Date As String
    Public Property Due_Date As String  'String
    Public Property Pmt_Discount_Date As String  'String
    Public Property Document_Date As String
    Public Property Document_Type As String = "Invoice"  'String
    Public Property Document_No As String  'String
    Public Property Purchaser_Code As String  'String
    Public Property Source_Code As String = "PURCHASES"
    Public Property Reason_Code As String  'String
    Public Property IC_Partner_Code As String  'String
    Public Property Open As String

    Public Property Currency_Code As String  'String
    Public Property Dimension_Set_ID As Long
    Public Property Amount As String
    Public Property Debit_Amount As Decimal
    Public Property Credit_Amount As Decimal
    Public Property Remaining_Amount As Decimal
    Public Property Amount_LCY As Decimal
    Public Property Debit_Amount_LCY As Decimal
    Public Property Credit_Amount_LCY As Decimal
    Public Property Remaining_Amount_LCY As Decimal
    Public Property Original_Amount_LCY As Decimal

    Public Property Vendor_Name As String  'String

#Disable Warning IDE1006 ' Naming Styles
    Public Property AuxiliaryIndex1 As String  'String
#Enable Warning IDE1006 ' Naming Styles
End Class
