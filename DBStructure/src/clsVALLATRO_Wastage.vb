Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' Wastage percentages of formula lines ([VALLATRO_Wastage]: FormulaID, FormulaLineID,
''' FinishedProductID, ProductID, Wastage, TargetAmount, TargetUOMID), by finished product.
''' </summary>
Public Class clsVALLATRO_Wastage

    Private Shared ReadOnly _dicCache As New Dictionary(Of Long, DataTable)
    Private Shared ReadOnly _objCacheLock As New Object

    ''' <summary>
    ''' The wastage lines of a formula as a view (filtered and sorted by the callers). The view has
    ''' no table only when the read failed.
    ''' </summary>
    Public Shared Function GetVALLATRO_WastageLinesForFormula(ByVal lFormulaID As Long, ByVal typConnection As IConnectionVars) As DataView
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ID], [FormulaID], [FormulaLineID], [FinishedProductID], [ProductID], ISNULL([Wastage],0) AS [Wastage], ISNULL([TargetAmount],0) AS [TargetAmount], ISNULL([TargetUOMID],0) AS [TargetUOMID] FROM [VALLATRO_Wastage] WHERE [FormulaID] = @FormulaID", "Table", New Hashtable From {{"@FormulaID", lFormulaID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return New DataView
            End If
            Return New DataView(dtsDataset.Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New DataView
    End Function

    ''' <summary>
    ''' As GetVALLATRO_WastageLinesForFormula, read once a formula for the life of the program (the
    ''' batch card runs read the same formulas many times); each caller gets its own view.
    ''' </summary>
    Public Shared Function GetVALLATRO_WastageLinesForFormula_Cached(ByVal lFormulaID As Long, ByVal typConnection As IConnectionVars) As DataView
        SyncLock _objCacheLock
            If Not _dicCache.ContainsKey(lFormulaID) Then
                Dim dtvWastage As DataView = GetVALLATRO_WastageLinesForFormula(lFormulaID, typConnection)
                If dtvWastage.Table Is Nothing Then Return dtvWastage
                _dicCache.Add(lFormulaID, dtvWastage.Table)
            End If
            Return New DataView(_dicCache(lFormulaID))
        End SyncLock
    End Function

    ''' <summary>
    ''' Adds a wastage line for a formula line to the view's table (not saved).
    ''' </summary>
    Public Shared Sub CreateNewWastageDVRow(ByVal dtvWastage As DataView, ByVal typWastageLine As cls_VALLATRO_Wastage, ByVal typFormLine As cls_VALLATRO_FormulaLine, ByVal typConnection As IConnectionVars)
        Try
            Dim drwNew As DataRow = dtvWastage.Table.NewRow
            drwNew("FormulaID") = typWastageLine.FormulaID
            drwNew("FormulaLineID") = typWastageLine.FormulaLineID
            drwNew("FinishedProductID") = typWastageLine.FinishedProductID
            drwNew("ProductID") = typWastageLine.ProductID
            drwNew("Wastage") = typWastageLine.Wastage
            drwNew("TargetAmount") = typWastageLine.TargetAmount
            drwNew("TargetUOMID") = typWastageLine.TargetUOMID
            dtvWastage.Table.Rows.Add(drwNew)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
