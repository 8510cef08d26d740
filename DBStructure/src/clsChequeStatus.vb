Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

''' <summary>
''' The cheque statuses (parameters of group CHEQUE_STATUS, whose NumField1 holds the eChequeStatus
''' value).
''' </summary>
Public Class clsChequeStatus

    ''' <summary>
    ''' One cheque status: its Param ID (0 when not set up).
    ''' </summary>
    Public Class cls_ChequeStatusInfo
        Public ID As Long

        Public Sub New(ByVal eStatus As eChequeStatus, ByVal typConnection As IConnectionVars)
            ID = clsParamVar.GetID(typConnection, clsParamName.ChequeStatus, CInt(eStatus), ReturnTypes.NumField1, False)
        End Sub
    End Class

End Class
