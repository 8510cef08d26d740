Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' A manufacturing job's parts list ([MFG_JobProcess]): the job's copy of its BOM processes
''' (cls_MFG_BOMProcess, JobID held in BOMID), with what is expected to be picked for each.
''' </summary>
Public Class clsMFGJobProcess

    Private _typConnection As IConnectionVars

    Public Sub New(ByVal typConnection As IConnectionVars)
        _typConnection = typConnection
    End Sub

    ''' <summary>
    ''' The insert of one job process (read the new ID with dbcConnector.Identity).
    ''' </summary>
    Public Function GetSQL_Insert_MFG_JobProcess(ByVal typProcess As cls_MFG_BOMProcess) As String
        Try
            Return " INSERT INTO [MFG_JobProcess] ([JobID], [" & String.Join("], [", clsBOMProcess.ProcessColumns) & "]) VALUES (" & typProcess.BOMID & ", " & clsBOMProcess.GetSQL_ProcessValues(typProcess, _typConnection) & ") "
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
        End Try
    End Function

    ''' <summary>
    ''' A job process from row lRow of a view whose table holds its columns (see
    ''' clsBOMProcess.Populate_FromRow).
    ''' </summary>
    Public Function Populate_MFG_JobProcess(ByVal typConnection As IConnectionVars, ByVal dtvView As DataView, ByVal lRow As Long) As cls_MFG_BOMProcess
        Try
            Return clsBOMProcess.Populate_FromRow(dtvView(CInt(lRow)).Row)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New cls_MFG_BOMProcess
    End Function

    ''' <summary>
    ''' The job process with that ID, or an empty one (ID 0).
    ''' </summary>
    Public Function GetMFG_JobProcess(ByVal lJobProcessID As Long) As cls_MFG_BOMProcess
        Return GetMFGJobProcess(_typConnection, lJobProcessID)
    End Function

    Public Shared Function GetMFGJobProcess(ByVal typConnection As IConnectionVars, ByVal lJobProcessID As Long) As cls_MFG_BOMProcess
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [MFG_JobProcess] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lJobProcessID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Return clsBOMProcess.Populate_FromRow(dtsDataset.Tables(0).Rows(0))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New cls_MFG_BOMProcess
    End Function

    ''' <summary>
    ''' Stores the product a (disassembly) line has been replaced by, in the caller's transaction.
    ''' </summary>
    Public Function UpdateMFG_JobReplaceProductID(ByVal typProcess As cls_MFG_BOMProcess) As Boolean
        Try
            Return _typConnection.dbcConnector.ExecTransaction(" UPDATE [MFG_JobProcess] SET [ReplaceProductID] = @ReplaceProductID WHERE [ID] = @ID", New Hashtable From {{"@ReplaceProductID", typProcess.ReplaceProductID}, {"@ID", typProcess.ID}})
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets where a job's parts are expected to be picked from and how many, in the caller's
    ''' transaction: on every line of the job, or only on lJobProcessID / lProductID where above 0.
    ''' All zeros clear the expectation (a pick job cancelled or done).
    ''' </summary>
    Public Function UpdateMFG_JobProcessBinID(ByVal lJobID As Long, ByVal typConnection As IConnectionVars, ByVal lJobProcessID As Long, ByVal lProductID As Long, ByVal lExpectedBinID As Long, ByVal decExpectedQtyToPick As Decimal) As Boolean
        Try
            Dim sSQL As String = " UPDATE [MFG_JobProcess] SET [ExpectedBinID] = @ExpectedBinID"
            sSQL &= ", [ExpectedQtyToPick] = @ExpectedQtyToPick"
            sSQL &= " WHERE [JobID] = @JobID"
            If lJobProcessID > 0 Then sSQL &= " AND [ID] = @ID"
            If lProductID > 0 Then sSQL &= " AND [ProductID] = @ProductID"
            Return typConnection.dbcConnector.ExecTransaction(sSQL, New Hashtable From {{"@ExpectedBinID", lExpectedBinID}, {"@ExpectedQtyToPick", decExpectedQtyToPick}, {"@JobID", lJobID}, {"@ID", lJobProcessID}, {"@ProductID", lProductID}})
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Substitutes lNewProductID for a job line's product (the first product is kept in
    ''' OriginalProductID), with the line's SubstituteProductColourObjectID. bWithinTxn runs it in
    ''' the caller's transaction, else in its own. Unless bDoNotUpdateCommitments, the job
    ''' commitments of every product and warehouse are recalculated afterwards.
    ''' </summary>
    Public Shared Function UpdateMFG_JobSubstituteProductID(ByVal typConnection As IConnectionVars, ByVal typProcess As cls_MFG_BOMProcess, ByVal lNewProductID As Long, ByVal bWithinTxn As Boolean, Optional ByVal bDoNotUpdateCommitments As Boolean = False) As Boolean
        Dim bResult As Boolean = False
        Try
            If typProcess.OriginalProductID = 0 Then typProcess.OriginalProductID = typProcess.ProductID
            typProcess.ProductID = lNewProductID
            Dim sSQL As String = " UPDATE [MFG_JobProcess] SET [ProductID] = @ProductID"
            sSQL &= ", [OriginalProductID] = @OriginalProductID"
            sSQL &= ", [SubstituteProductColourObjectID] = @SubstituteProductColourObjectID"
            sSQL &= " WHERE [ID] = @ID"
            Dim htParameters As New Hashtable From {{"@ProductID", lNewProductID}, {"@OriginalProductID", typProcess.OriginalProductID}, {"@SubstituteProductColourObjectID", typProcess.SubstituteProductColourObjectID}, {"@ID", typProcess.ID}}
            If bWithinTxn Then
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            Else
                bResult = clsCommonFunctions.CompleteTransaction(typConnection, sSQL, htParameters)
            End If
            If bResult AndAlso Not bDoNotUpdateCommitments Then
                Dim objJob As New clsMFGJob(typConnection)
                objJob.ProdWH_Totals_AllJobs()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

End Class
