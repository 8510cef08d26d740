' Loads a manufacturing job's variance records into its VarianceLines, together with codes,
' descriptions, UOMs and flags for both the original and the new product. It also saves that array
' back by deleting every stored row of the job and inserting each line again, and it builds an
' empty allocation table. Loading and saving work as a pair: the loader fills the array, the
' caller edits it, and the save replaces the job's rows inside the caller's transaction. The
' insert's column names and parameter names both come from the shared _sColumns array.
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

    ''' <summary>
    ''' Order matters here. SaveVariances pairs each name with the value at the same index in its
    ''' value list, so adding or reordering a column needs the same change there. ID is not listed,
    ''' so reinserted lines are not written with their loaded IDs.
    ''' </summary>
    Private Shared ReadOnly _sColumns() As String = {"JobID", "ProductID", "NewProductID", "DateChanged", "Quantity", "ReasonID", "ReasonDesc", "NewQuantity", "DateRequired", "UserID", "EmployeeID", "PrintVersion", "VariationType", "AmountAllocated"}

    Public Sub New(ByVal typConnection As IConnectionVars)
        _typConnection = typConnection
    End Sub

    ''' <summary>
    ''' Fills the job's VarianceLines (empty when it has none) with the products' and new products'
    ''' codes, descriptions, UOMs and non-inventory flags.
    ''' </summary>
    Public Sub PopulateVarianceLines(ByVal typMFGJob As cls_MFG_Job)
        ' Assigned at the end even after an error, so VarianceLines is always an array and is
        ' empty when the query fails or finds nothing.
        Dim lstLines As New List(Of cls_MFG_JobVariance)
        Try
            Dim sSQL As String = " SELECT JV.* "
            ' ISNULL gives 0 for the UOM and flags when the left join finds no product. Code and
            ' description are not wrapped, so they arrive as DBNull and ToString turns them into
            ' empty text.
            sSQL &= ", P.[Code] AS [_ProductCode], P.[LongDescription] AS [_ProductDesc], ISNULL(P.[SOH_UOMID],0) AS [_UOMID], ISNULL(P.[MakeItem],0) AS [_MakeItem], ISNULL(P.[NonInventoryItem],0) AS [_NonInventoryItem] "
            sSQL &= ", NP.[Code] AS [_NewProductCode], NP.[LongDescription] AS [_NewProductDesc], ISNULL(NP.[SOH_UOMID],0) AS [_NewUOMID], ISNULL(NP.[MakeItem],0) AS [_NewMakeItem], ISNULL(NP.[NonInventoryItem],0) AS [_NewNonInventoryItem] "
            ' Product is joined twice, as P and NP, so one row carries both sides of a swap. The
            ' left joins keep a variance row even when its ProductID or NewProductID matches no
            ' product, for example 0.
            sSQL &= " FROM [MFG_JobVariance] JV LEFT JOIN [Product] P ON P.[ID] = JV.[ProductID] LEFT JOIN [Product] NP ON NP.[ID] = JV.[NewProductID] "
            sSQL &= " WHERE JV.[JobID] = @JobID ORDER BY JV.[ID] "
            Dim dtsDataset As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@JobID", typMFGJob.ID}})
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typLine As New cls_MFG_JobVariance
                        ' Each column is checked for null and skipped when null, so the entity
                        ' keeps its default value.
                        If Not IsDBNull(dtrRow("ID")) Then typLine.ID = CLng(dtrRow("ID"))
                        If Not IsDBNull(dtrRow("JobID")) Then typLine.JobID = CLng(dtrRow("JobID"))
                        If Not IsDBNull(dtrRow("ProductID")) Then typLine.ProductID = CLng(dtrRow("ProductID"))
                        If Not IsDBNull(dtrRow("NewProductID")) Then typLine.NewProductID = CLng(dtrRow("NewProductID"))
                        If Not IsDBNull(dtrRow("DateChanged")) Then typLine.DateChanged = CDate(dtrRow("DateChanged"))
                        If Not IsDBNull(dtrRow("Quantity")) Then typLine.Quantity = CDbl(dtrRow("Quantity"))
                        If Not IsDBNull(dtrRow("ReasonID")) Then typLine.ReasonID = CLng(dtrRow("ReasonID"))
                        ' ToString of a DBNull gives empty text, so no check is needed.
                        typLine.ReasonDesc = dtrRow("ReasonDesc").ToString
                        If Not IsDBNull(dtrRow("NewQuantity")) Then typLine.NewQuantity = CDbl(dtrRow("NewQuantity"))
                        If Not IsDBNull(dtrRow("DateRequired")) Then typLine.DateRequired = CDate(dtrRow("DateRequired"))
                        If Not IsDBNull(dtrRow("UserID")) Then typLine.UserID = CLng(dtrRow("UserID"))
                        If Not IsDBNull(dtrRow("EmployeeID")) Then typLine.EmployeeID = CLng(dtrRow("EmployeeID"))
                        If Not IsDBNull(dtrRow("PrintVersion")) Then typLine.PrintVersion = CInt(dtrRow("PrintVersion"))
                        If Not IsDBNull(dtrRow("VariationType")) Then typLine.VariationType = CInt(dtrRow("VariationType"))
                        If Not IsDBNull(dtrRow("AmountAllocated")) Then typLine.AmountAllocated = CDbl(dtrRow("AmountAllocated"))
                        typLine._ProductCode = dtrRow("_ProductCode").ToString
                        typLine._ProductDesc = dtrRow("_ProductDesc").ToString
                        If Not IsDBNull(dtrRow("_UOMID")) Then typLine._UOMID = CLng(dtrRow("_UOMID"))
                        If Not IsDBNull(dtrRow("_MakeItem")) Then typLine._MakeItem = CInt(dtrRow("_MakeItem"))
                        If Not IsDBNull(dtrRow("_NonInventoryItem")) Then typLine._NonInventoryItem = CInt(dtrRow("_NonInventoryItem"))
                        typLine._NewProductCode = dtrRow("_NewProductCode").ToString
                        typLine._NewProductDesc = dtrRow("_NewProductDesc").ToString
                        If Not IsDBNull(dtrRow("_NewUOMID")) Then typLine._NewUOMID = CLng(dtrRow("_NewUOMID"))
                        If Not IsDBNull(dtrRow("_NewMakeItem")) Then typLine._NewMakeItem = CInt(dtrRow("_NewMakeItem"))
                        If Not IsDBNull(dtrRow("_NewNonInventoryItem")) Then typLine._NewNonInventoryItem = CInt(dtrRow("_NewNonInventoryItem"))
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
            ' Every existing row of the job is deleted first, so lines removed from VarianceLines
            ' are gone after the save. The method returns False at the first statement that fails
            ' and does not insert any later lines.
            If Not _typConnection.dbcConnector.ExecTransaction(" DELETE FROM [MFG_JobVariance] WHERE [JobID] = @JobID", New Hashtable From {{"@JobID", typMFGJob.ID}}) Then Return False
            ' With no array, a successful delete leaves the job with no variances, and the method
            ' reports success.
            If typMFGJob.VarianceLines Is Nothing Then Return True
            For Each typLine As cls_MFG_JobVariance In typMFGJob.VarianceLines
                ' Each line is stamped with this job's ID before saving, whatever JobID it held
                ' before.
                typLine.JobID = typMFGJob.ID
                Dim lstValues As New List(Of Object)
                lstValues.Add(typLine.JobID)
                lstValues.Add(typLine.ProductID)
                lstValues.Add(typLine.NewProductID)
                ' Date.MinValue counts as unset and is stored as NULL. CObj gives both branches of
                ' If the type Object.
                lstValues.Add(If(typLine.DateChanged = Date.MinValue, DBNull.Value, CObj(typLine.DateChanged)))
                lstValues.Add(typLine.Quantity)
                lstValues.Add(typLine.ReasonID)
                ' A Nothing reason is stored as empty text.
                lstValues.Add(If(typLine.ReasonDesc, ""))
                lstValues.Add(typLine.NewQuantity)
                lstValues.Add(If(typLine.DateRequired = Date.MinValue, DBNull.Value, CObj(typLine.DateRequired)))
                lstValues.Add(typLine.UserID)
                lstValues.Add(typLine.EmployeeID)
                lstValues.Add(typLine.PrintVersion)
                lstValues.Add(typLine.VariationType)
                lstValues.Add(typLine.AmountAllocated)
                Dim htParameters As New Hashtable
                ' For example, index 0 maps "@JobID" to the job's ID and index 13 maps
                ' "@AmountAllocated" to AmountAllocated.
                For i As Integer = 0 To _sColumns.Length - 1
                    htParameters("@" & _sColumns(i)) = lstValues(i)
                Next
                ' The insert is built from the same array, e.g. INSERT INTO [MFG_JobVariance]
                ' ([JobID], [ProductID], …) VALUES (@JobID, @ProductID, …).
                If Not _typConnection.dbcConnector.ExecTransaction(" INSERT INTO [MFG_JobVariance] ([" & String.Join("], [", _sColumns) & "]) VALUES (@" & String.Join(", @", _sColumns) & ") ", htParameters) Then Return False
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
        ' The table is returned with columns only and no rows. IDs and UOMs are Long and the
        ' amounts are Decimal. Outstanding and ThisAllocation have no matching column in
        ' MFG_JobVariance.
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
