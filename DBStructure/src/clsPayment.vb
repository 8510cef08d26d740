Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

''' <summary>
''' What payments share: the PAYMENT_TYPE parameter IDs of the payment types the SQL names.
''' </summary>
Public Class clsPayment

    ''' <summary>
    ''' The PAYMENT_TYPE parameter IDs of the payment types.
    ''' </summary>
    Public Class PaymentTypeIDs
        Public lPaymentTypeID_Cash As Long
        Public lPaymentTypeID_CreditCard As Long
        Public lPaymentTypeID_Unspecified As Long
    End Class

    Public Shared Function PaymentTypeVar(ByVal typConnection As IConnectionVars) As PaymentTypeIDs
        Return New PaymentTypeIDs With {.lPaymentTypeID_Cash = clsPaymentTypeVar.GetID(ePaymentType.Cash, typConnection),
                                        .lPaymentTypeID_CreditCard = clsPaymentTypeVar.GetID(ePaymentType.CreditCard, typConnection),
                                        .lPaymentTypeID_Unspecified = clsPaymentTypeVar.GetID(ePaymentType.Unspecified, typConnection)}
    End Function

End Class
