Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The GL distribution of manual inventory adjustments. These documents carry no distributed flag or
''' status of their own, so cancelling a journal leaves them as they are: it only checks that the
''' journal's distribution lines can be read.
''' </summary>
Public Class clsDistributions_Inventory

    Public Shared Function CancelJournal(ByVal typJournal As cls_FMS_JournalHeader, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim dtsDocuments As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT DISTINCT DocumentRefID FROM FMS_DistributionDetail WHERE JournalHeaderID = @JournalHeaderID", "Table", New Hashtable From {{"@JournalHeaderID", typJournal.ID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDocuments) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
            bResult = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

End Class
