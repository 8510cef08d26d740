''' <summary>
''' The manifest update requests queued by the PDAs (PDA_ManifestQueue).
''' </summary>
Public Class clsManifestQueue

    ''' <summary>
    ''' True when the manifest has part-saved requests: entries the queue processing kept and marked
    ''' processed instead of removing them (their barcodes still await confirmation).
    ''' </summary>
    Public Shared Function DoesPartialSaveRecordsExist(ByVal lManifestID As Long, ByVal eStatus As e_ManifestStatus, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim dtsQueue As DataSet = typConnection.dbcConnector.GetDataSet("SELECT TOP 1 ID FROM PDA_ManifestQueue WHERE ManifestID = @ManifestID AND Processed = 1", "Table", New Hashtable From {{"@ManifestID", lManifestID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsQueue)
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
