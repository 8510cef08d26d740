Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports System.Reflection

''' <summary>
''' The BAS side of manual-BAS (payroll) journals: posting one records BAS entries
''' (clsJournalPosting, clsManualBAS); cancelling it removes them.
''' </summary>
Public Class clsPayroll_BAS

    ''' <summary>
    ''' Deletes the manual BAS entries the journal's posting made (DocNo "Journal No. " and its
    ''' number); bWithinTxn runs in the caller's transaction, else on its own.
    ''' </summary>
    Public Shared Function CancelManualBAS(ByVal typJournal As cls_FMS_JournalHeader, ByVal typConnection As IConnectionVars, ByVal bWithinTxn As Boolean) As Boolean
        Try
            Dim sSQL As String = " DELETE FROM [FMS_BAS_ManualEntry] WHERE [DocNo] = @DocNo "
            Dim htParameters As New Hashtable From {{"@DocNo", "Journal No. " & typJournal.JournalNo}}
            If bWithinTxn Then Return typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL, htParameters)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
