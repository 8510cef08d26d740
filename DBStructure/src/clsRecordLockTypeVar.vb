''' <summary>
''' The record lock types as the RECORD_LOCK_TYPE parameter rows carry them (Code = the number of
''' LANTAVIA.Enums.eRecordLockType).
''' </summary>
Public Class clsRecordLockTypeVar

    Public Enum eRecordLockType
        PURCHASE_ORDER = LANTAVIA.Enums.eRecordLockType.PurchaseOrder
    End Enum

End Class
