''' <summary>
''' Gives a cycle-count category to each active product-warehouse record whose product still has
''' category 0, by calling a stored procedure once per record, and reports progress through events.
''' The overload without a warehouse ID reads the warehouses flagged for cycle counting and passes
''' each ID to the per-warehouse overload. That overload queries the qualifying records and raises
''' NumberOfProductsToProcess with their count. It then raises ProductProcessed after each
''' successful call and FinishedProcessing at the end. Abort sets a flag that both loops check
''' between steps. Errors are passed to the connection's error handler inside each method.
''' </summary>
Public Class clsCycleCountCategoryUpdate

    Public Event NumberOfProductsToProcess(sender As Object, e As CycleCountCategoryArgs)
    Public Event ProductProcessed(sender As Object, e As EventArgs)
    Public Event FinishedProcessing(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Set by Abort and read between steps; each per-warehouse run clears it on entry, so it only
    ''' holds an abort requested during the current run.
    ''' </summary>
    Private _bAbort As Boolean

    Public Sub Abort()
        _bAbort = True
    End Sub

    Public Sub UpdateWarehouseCategories(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try

            Dim dsWarehouses As DataSet
            Dim eReturn As LANTAVIA.Enums.TrueFalseErrorType

            ' Only warehouses with UseCycleCounting = 1 are visited.
            dsWarehouses = typConnection.dbcConnector.GetDataSet("SELECT ID FROM WMS_Warehouse WHERE UseCycleCounting = " & 1)
            eReturn = typConnection.dbcConnector.DatasetIsEmpty(dsWarehouses)

            ' When DatasetIsEmpty reports True, meaning no warehouses, neither branch runs and no
            ' events are raised.
            Select Case eReturn
                Case = LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case = LANTAVIA.Enums.TrueFalseErrorType.False

                    For Each row As DataRow In dsWarehouses.Tables(0).Rows
                        UpdateWarehouseCategories(row("ID"), typConnection)
                        ' This runs after each warehouse returns, so an abort requested during
                        ' that warehouse's run also ends the sweep over the remaining warehouses.
                        If _bAbort = True Then Exit For
                    Next

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    Public Sub UpdateWarehouseCategories(ByVal lWarehouseID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try

            Dim sSQL As New System.Text.StringBuilder
            Dim dsProducts As DataSet
            Dim eReturn As LANTAVIA.Enums.TrueFalseErrorType

            ' The flag is cleared here so an abort left over from an earlier run does not stop
            ' this warehouse before it starts.
            _bAbort = False

            sSQL.Append("SELECT WMS_ProdWH.ID AS ProdWHID ")
            sSQL.AppendLine("FROM WMS_ProdWH")
            sSQL.AppendLine("INNER JOIN WMS_Principal ON WMS_Principal.ID = WMS_ProdWH.PrincipalID")
            ' The WHERE test on Product.CycleCountCategoryID drops rows with no matching product,
            ' so only records whose product exists and has category 0 come back.
            sSQL.AppendLine("LEFT JOIN Product ON Product.ID = WMS_ProdWH.ProductID")
            sSQL.AppendLine("WHERE WMS_ProdWH.WarehouseID = " & lWarehouseID)
            sSQL.AppendLine("AND Product.CycleCountCategoryID = 0")
            sSQL.AppendLine("AND WMS_ProdWH.Active = 1")
            sSQL.AppendLine("AND WMS_Principal.UseCycleCounting = 1")

            dsProducts = typConnection.dbcConnector.GetDataSet(sSQL.ToString)
            eReturn = typConnection.dbcConnector.DatasetIsEmpty(dsProducts)

            ' If no rows are found (True), no count event is raised, the loop below runs zero
            ' times, and only FinishedProcessing fires.
            Select Case eReturn
                Case = LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Exit Sub

                Case = LANTAVIA.Enums.TrueFalseErrorType.False
                    RaiseEvent NumberOfProductsToProcess(Me, New CycleCountCategoryArgs(dsProducts.Tables(0).Rows.Count))
            End Select

            ' An abort requested from a NumberOfProductsToProcess handler stops the run before any
            ' update, but FinishedProcessing is still raised.
            If _bAbort = True Then
                RaiseEvent FinishedProcessing(Me, New EventArgs)
                Exit Sub
            End If

            Dim rowProduct As DataRow

            For Each rowProduct In dsProducts.Tables(0).Rows
                Call sSQL.Clear()
                Call sSQL.AppendLine("EXEC dbo.UpdateProdWHCycleCountCategoryCustOrd " & rowProduct("ProdWHID"))

                ' A failed call is reported and ends the loop; FinishedProcessing is still raised
                ' below.
                If Not typConnection.dbcConnector.ExecSQL(sSQL.ToString) Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Exit For
                End If

                ' The flag is checked after the call, so the record just sent is already updated,
                ' but ProductProcessed is not raised for it.
                If _bAbort = True Then Exit For

                RaiseEvent ProductProcessed(Me, New EventArgs)

            Next

            RaiseEvent FinishedProcessing(Me, New EventArgs)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Carries the record count for NumberOfProductsToProcess; for example, 25 qualifying rows give
    ''' NumRecords = 25.
    ''' </summary>
    Public Class CycleCountCategoryArgs
        Inherits EventArgs
        Private _iNumRecords As Integer

        Public ReadOnly Property NumRecords As Integer
            Get
                Return _iNumRecords
            End Get
        End Property

        Public Sub New(iNumRecords As Integer)
            _iNumRecords = iNumRecords
        End Sub
    End Class

End Class
