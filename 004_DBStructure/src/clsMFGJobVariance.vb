Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Changes to a manufacturing job's parts list after it was created ([MFG_JobVariance]): a part
''' swapped for another (NewProductID) or its quantity changed, and how much of that has been
''' allocated to completions.
''' </summary>
Public Class clsMFGJobVariance

    Private ReadOnly _typConnection As IConnectionVars

    Private Shared ReadOnly _sColumns() As String = {"JobID", "ProductID", "NewProductID", "DateChanged", "Quantity", "ReasonID", "ReasonDesc", "NewQuantity", "DateRequired", "UserID", "EmployeeID", "PrintVersion", "VariationType", "AmountAllocated"}

    Public Sub New(ByVal typConnection As IConnectionVars)
        _typConnection = typConnection
    End Sub

    ''' <summary>
    ''' Fills the job's VarianceLines (empty when it has none) with the products' and new products'
    ''' codes, descriptions, UOMs and non-inventory flags.
    ''' </summary>
    Public Sub PopulateVarianceLines(ByVal typMFGJob As cls_MFG_Job)
        Dim lstLines As New List(Of cls_MFG_JobVariance)
        Try
            Dim sSQL As String = " SELECT JV.* "
            sSQL &= ", P.[Code] AS [_ProductCode], P.[LongDescription] AS [_ProductDesc], ISNULL(P.[SOH_UOMID],0) AS [_UOMID], ISNULL(P.[MakeItem],0) AS [_MakeItem], ISNULL(P.[NonInventoryItem],0) AS [_NonInventoryItem] "
            sSQL &= ", NP.[Code] AS [_NewProductCode], NP.[LongDescription] AS [_NewProductDesc], ISNULL(NP.[SOH_UOMID],0) AS [_NewUOMID], ISNULL(NP.[MakeItem],0) AS [_NewMakeItem], ISNULL(NP.[NonInventoryItem],0) AS [_NewNonInventoryItem] "
            sSQL &= " FROM [MFG_JobVariance] JV LEFT JOIN [Product] P ON P.[ID] = JV.[ProductID] LEFT JOIN [Product] NP ON NP.[ID] = JV.[NewProductID] "
            sSQL &= " WHERE JV.[JobID] = " & typMFGJob.ID & " ORDER BY JV.[ID] "
            Dim dtsDataset As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typLine As New cls_MFG_JobVariance
                        For Each dtcColumn As DataColumn In dtrRow.Table.Columns
                            Dim prpField As System.Reflection.PropertyInfo = GetType(cls_MFG_JobVariance).GetProperty(dtcColumn.ColumnName)
                            If prpField Is Nothing OrElse IsDBNull(dtrRow(dtcColumn)) Then Continue For
                            prpField.SetValue(typLine, Convert.ChangeType(dtrRow(dtcColumn), prpField.PropertyType, Globalization.CultureInfo.InvariantCulture))
                        Next
                        lstLines.Add(typLine)
                    Next
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        typMFGJob.VarianceLines = lstLines.ToArray
    End Sub

    ''' <summary>
    ''' Replaces the job's stored variances with its VarianceLines, in the caller's transaction.
    ''' </summary>
    Public Function SaveVariances(ByVal typMFGJob As cls_MFG_Job) As Boolean
        Try
            If Not _typConnection.dbcConnector.ExecTransaction(" DELETE FROM [MFG_JobVariance] WHERE [JobID] = " & typMFGJob.ID) Then Return False
            If typMFGJob.VarianceLines Is Nothing Then Return True
            For Each typLine As cls_MFG_JobVariance In typMFGJob.VarianceLines
                typLine.JobID = typMFGJob.ID
                Dim lstValues As New List(Of String)
                For Each sColumn As String In _sColumns
                    Dim oValue As Object = GetType(cls_MFG_JobVariance).GetProperty(sColumn).GetValue(typLine)
                    If TypeOf oValue Is Date Then
                        lstValues.Add(If(CDate(oValue) = Date.MinValue, "NULL", _typConnection.dbcConnector.Date2SQL(CDate(oValue))))
                    ElseIf TypeOf oValue Is String Then
                        lstValues.Add(_typConnection.dbcConnector.Str2SQL(CStr(oValue)))
                    Else
                        lstValues.Add(Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture))
                    End If
                Next
                If Not _typConnection.dbcConnector.ExecTransaction(" INSERT INTO [MFG_JobVariance] ([" & String.Join("], [", _sColumns) & "]) VALUES (" & String.Join(", ", lstValues) & ") ") Then Return False
            Next
            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The empty table PopulateDtsVarAllocate fills: one row a variance to allocate to a completion.
    ''' </summary>
    Public Function InitAllocationDataset() As DataSet
        Dim dtsResult As New DataSet
        Dim dtbTable As New DataTable("Table")
        For Each sColumn As String In {"ID", "ProductID", "NewProductID", "UOMID", "NewUOMID"}
            dtbTable.Columns.Add(sColumn, GetType(Long))
        Next
        For Each sColumn As String In {"AmountAllocated", "Outstanding", "Quantity", "ThisAllocation"}
            dtbTable.Columns.Add(sColumn, GetType(Decimal))
        Next
        dtbTable.Columns.Add("NonInventoryItem", GetType(Integer))
        dtbTable.Columns.Add("NewNonInventoryItem", GetType(Integer))
        For Each sColumn As String In {"ProductCode", "ProductDesc", "NewProductCode", "NewProductDesc"}
            dtbTable.Columns.Add(sColumn, GetType(String))
        Next
        dtsResult.Tables.Add(dtbTable)
        Return dtsResult
    End Function

End Class
