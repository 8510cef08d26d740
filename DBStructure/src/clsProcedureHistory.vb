Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

''' <summary>
''' The history of a batch procedure ([VALLATRO_ProcedureHistory]): who inserted or changed it, and
''' when.
''' </summary>
Public Class clsProcedureHistory

    Public Shared Function GetSQL_Insert_VALLATRO_ProcedureHistory(ByVal typHistory As cls_VALLATRO_ProcedureHistory, ByVal typConnection As IConnectionVars) As String
        With typHistory
            Return " INSERT INTO [VALLATRO_ProcedureHistory] ([ProcedureID], [Action], [UserID], [LogWhen]) VALUES (" &
                   .ProcedureID & ", " & .Action & ", " & .UserID & ", " & typConnection.dbcConnector.Date2SQL(.LogWhen) & ") "
        End With
    End Function

End Class
