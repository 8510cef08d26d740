''' <summary>
''' Maps rows of VALLATRO_BatchCardProduct to entity objects and builds the SQL text that reads,
''' inserts, updates and deletes them. It also builds statements that keep the WMS_ProdWH on-order
''' quantities and the SOHCompletedQty column in step with a batch card. The GetSQL_ builders only
''' return text. The Insert and Update wrappers and SaveBatchCardProducts run that text through
''' typConnection.dbcConnector, and PopulateFinishedProducts runs the SELECT and passes each row to
''' Populate_VALLATRO_BatchCardProduct. Failures go to typConnection.chlHandler.Err_Handler rather
''' than being thrown to the caller.
''' </summary>
Public Class clsBatchCardProduct

    ''' <summary>
    ''' Builds one entity from row iRow of the view and always returns a new entity, never Nothing.
    ''' If iRow is at or past the view's Count, the entity keeps its defaults and no error is
    ''' reported. If the view or its table is missing, the error is reported using the connector's
    ''' last stored exception.
    ''' </summary>
    Public Shared Function Populate_VALLATRO_BatchCardProduct(dtvLines As DataView, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional iRow As Integer = 0) As LANTAVIA.Entities.cls_VALLATRO_BatchCardProduct

        Dim cls As New LANTAVIA.Entities.cls_VALLATRO_BatchCardProduct
        Try
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf iRow < dtvLines.Count Then
                With dtvLines(iRow)
                    ' Column names must match the SELECT list in GetSQL_VALLATRO_BatchCardProduct.
                    cls.ID = .Item("ID")
                    cls.BatchCardID = .Item("BatchCardID")
                    cls.ProductID = .Item("ProductID")
                    cls.EstimatedQty = .Item("EstimatedQty")
                    cls.ProdAltUOMID = .Item("ProdAltUOMID")
                    cls.SOHEstimatedQty = .Item("SOHEstimatedQty")
                    cls.SOHCompletedQty = .Item("SOHCompletedQty")
                    cls.PickedQty = .Item("PickedQty")
                End With
            End If
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
        Return cls
    End Function
    ''' <summary>
    ''' Runs the text from GetSQL_Update_VALLATRO_BatchCardProduct as one statement and returns the
    ''' connector's success flag. A False result is also reported with the connector's last error.
    ''' If the builder failed, the text that runs is its LogCriticalError call instead of an UPDATE.
    ''' </summary>
    Public Shared Function UpdateVALLATRO_BatchCardProduct(typVALLATRO_BatchCardProduct As LANTAVIA.Entities.cls_VALLATRO_BatchCardProduct, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bolReturn As Boolean = False
        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_Update_VALLATRO_BatchCardProduct(typVALLATRO_BatchCardProduct, typConnection)
            bolReturn = typConnection.dbcConnector.ExecSQL(strSQL)

            If bolReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
        Return bolReturn
    End Function

    ''' <summary>
    ''' Follows the same flow as UpdateVALLATRO_BatchCardProduct but with the INSERT text. The
    ''' entity's ID is not set here, so after a successful call it still holds whatever value it had
    ''' before.
    ''' </summary>
    Public Shared Function InsertVALLATRO_BatchCardProduct(typVALLATRO_BatchCardProduct As LANTAVIA.Entities.cls_VALLATRO_BatchCardProduct, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bolReturn As Boolean = False
        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_Insert_VALLATRO_BatchCardProduct(typVALLATRO_BatchCardProduct, typConnection)
            bolReturn = typConnection.dbcConnector.ExecSQL(strSQL)

            If bolReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
        Return bolReturn
    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the entity's ID never reaches the INSERT. Values are
    ''' joined with &amp; and written as their default string conversion, without quotes.
    ''' </summary>
    Public Shared Function GetSQL_Insert_VALLATRO_BatchCardProduct(typVALLATRO_BatchCardProduct As LANTAVIA.Entities.cls_VALLATRO_BatchCardProduct, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typVALLATRO_BatchCardProduct
                strSQL = " INSERT INTO [VALLATRO_BatchCardProduct] "
                strSQL &= " ( "
                strSQL &= "  [BatchCardID] "
                strSQL &= ", [ProductID] "
                strSQL &= ", [EstimatedQty] "
                strSQL &= ", [ProdAltUOMID] "
                strSQL &= ", [SOHEstimatedQty] "
                strSQL &= ", [SOHCompletedQty] "
                strSQL &= ", [PickedQty] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .BatchCardID
                strSQL &= ", " & .ProductID
                strSQL &= ", " & .EstimatedQty
                strSQL &= ", " & .ProdAltUOMID
                strSQL &= ", " & .SOHEstimatedQty
                strSQL &= ", " & .SOHCompletedQty
                strSQL &= ", " & .PickedQty
                strSQL &= " ) "
            End With
        Catch exc As Exception
            ' On failure the returned text becomes a call to LogCriticalError with this method's
            ' name, so a caller that executes the result runs that call instead of an INSERT.
            ' Every GetSQL_ builder below uses the same fallback.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Writes every column except ID and matches the row by [ID] against the entity's ID. An entity
    ''' whose ID is 0 therefore targets ID 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_VALLATRO_BatchCardProduct(typVALLATRO_BatchCardProduct As LANTAVIA.Entities.cls_VALLATRO_BatchCardProduct, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typVALLATRO_BatchCardProduct
                strSQL = " UPDATE [VALLATRO_BatchCardProduct] "
                strSQL &= " SET "
                strSQL &= "  [BatchCardID] = " & .BatchCardID
                strSQL &= ", [ProductID] = " & .ProductID
                strSQL &= ", [EstimatedQty] = " & .EstimatedQty
                strSQL &= ", [ProdAltUOMID] = " & .ProdAltUOMID
                strSQL &= ", [SOHEstimatedQty] = " & .SOHEstimatedQty
                strSQL &= ", [SOHCompletedQty] = " & .SOHCompletedQty
                strSQL &= ", [PickedQty] = " & .PickedQty
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With
        Catch exc As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Takes only the row ID, so the statement can be built for an entity whose other fields are
    ''' unset.
    ''' </summary>
    Public Shared Function GetSQL_Delete_VALLATRO_BatchCardProduct(lBatchCardProductID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [VALLATRO_BatchCardProduct] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & lBatchCardProductID
        Catch exc As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must carry its own WHERE or
    ''' ORDER BY keyword. The default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_VALLATRO_BatchCardProduct(typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [BatchCardID] "
            strSQL &= ", [ProductID] "
            strSQL &= ", [EstimatedQty] "
            strSQL &= ", [ProdAltUOMID] "
            strSQL &= ", [SOHEstimatedQty] "
            strSQL &= ", [SOHCompletedQty] "
            strSQL &= ", [PickedQty] "
            strSQL &= " FROM [VALLATRO_BatchCardProduct] "
            strSQL &= sCondition
        Catch exc As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Subtracts each line's outstanding quantity, SOHEstimatedQty minus SOHCompletedQty, from the
    ''' WMS_ProdWH row for the same product in the batch card's warehouse. The amount comes off
    ''' FcstMfgOnOrderQty when bWasForecast is True and off MfgOnOrderQty otherwise. For example,
    ''' estimated 100 and completed 30 removes 70.
    ''' </summary>
    Public Shared Function GetSQL_RollbackOnOrderQty(lBatchCardID As Long, bWasForecast As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = "UPDATE WMS_ProdWH SET "
            If bWasForecast Then
                strSQL &= " FcstMfgOnOrderQty = FcstMfgOnOrderQty - (VALLATRO_BatchCardProduct.SOHEstimatedQty - VALLATRO_BatchCardProduct.SOHCompletedQty) "
            Else
                strSQL &= " MfgOnOrderQty = MfgOnOrderQty - (VALLATRO_BatchCardProduct.SOHEstimatedQty - VALLATRO_BatchCardProduct.SOHCompletedQty) "
            End If
            strSQL &= " FROM VALLATRO_BatchCardProduct "
            strSQL &= " INNER JOIN VALLATRO_BatchCard ON VALLATRO_BatchCard.ID = VALLATRO_BatchCardProduct.BatchCardID "
            strSQL &= " INNER JOIN WMS_ProdWH ON WMS_ProdWH.ProductID = VALLATRO_BatchCardProduct.ProductID AND WMS_ProdWH.WarehouseID = VALLATRO_BatchCard.WarehouseID "
            ' Only lines still short of their estimate are included, so the amount subtracted is
            ' always positive. Lines with SOHEstimatedQty of 0 or less are skipped.
            strSQL &= " WHERE VALLATRO_BatchCardProduct.BatchCardID = " & lBatchCardID
            strSQL &= " AND VALLATRO_BatchCardProduct.SOHEstimatedQty > 0 AND VALLATRO_BatchCardProduct.SOHEstimatedQty > VALLATRO_BatchCardProduct.SOHCompletedQty " & vbCrLf
        Catch exc As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function
    ''' <summary>
    ''' Mirrors GetSQL_RollbackOnOrderQty but adds the outstanding quantity instead of subtracting
    ''' it. A later rollback removes the same amount only if SOHEstimatedQty and SOHCompletedQty
    ''' have not changed in between, so the rollback has to run before those columns are rewritten.
    ''' </summary>
    Public Shared Function GetSQL_UpdateOnOrderQty(lBatchCardID As Long, bIsForecast As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = "UPDATE WMS_ProdWH SET "
            If bIsForecast Then
                strSQL &= " FcstMfgOnOrderQty = FcstMfgOnOrderQty + (VALLATRO_BatchCardProduct.SOHEstimatedQty - VALLATRO_BatchCardProduct.SOHCompletedQty) "
            Else
                strSQL &= " MfgOnOrderQty = MfgOnOrderQty + (VALLATRO_BatchCardProduct.SOHEstimatedQty - VALLATRO_BatchCardProduct.SOHCompletedQty) "
            End If
            strSQL &= " FROM VALLATRO_BatchCardProduct "
            strSQL &= " INNER JOIN VALLATRO_BatchCard ON VALLATRO_BatchCard.ID = VALLATRO_BatchCardProduct.BatchCardID "
            strSQL &= " INNER JOIN WMS_ProdWH ON WMS_ProdWH.ProductID = VALLATRO_BatchCardProduct.ProductID AND WMS_ProdWH.WarehouseID = VALLATRO_BatchCard.WarehouseID "
            strSQL &= " WHERE VALLATRO_BatchCardProduct.BatchCardID = " & lBatchCardID
            ' Unlike the rollback, this filters on EstimatedQty > 0 rather than SOHEstimatedQty >
            ' 0. The two statements can therefore pick different lines when those columns
            ' disagree.
            strSQL &= " AND VALLATRO_BatchCardProduct.EstimatedQty > 0 AND VALLATRO_BatchCardProduct.SOHEstimatedQty > VALLATRO_BatchCardProduct.SOHCompletedQty " & vbCrLf
        Catch exc As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Recomputes SOHCompletedQty for every line of the batch card as the sum of its completion
    ''' records' ActualQty. Each quantity is first converted by dbo.ConvertToProductUOM into the
    ''' product's unit, then summed per product; for example, completions of 10 and 15 for one
    ''' product give 25.
    ''' </summary>
    Public Shared Function GetSQL_UpdateCompletedQty(lBatchCardID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " UPDATE VALLATRO_BatchCardProduct SET SOHCompletedQty = ISNULL(Lines.TotalCompleted, 0)"
            strSQL &= " FROM VALLATRO_BatchCardProduct "
            ' The LEFT JOIN keeps lines that have no completion records, and ISNULL turns their
            ' missing total into 0. A previously stored completed amount is therefore reset rather
            ' than left in place.
            strSQL &= " LEFT JOIN ( "
            strSQL &= "   SELECT SUM(dbo.ConvertToProductUOM(ProductID, UOMID, ActualQty)) AS TotalCompleted, ProductID FROM VALLATRO_BatchCardCompletion WHERE BatchCardID = " & lBatchCardID
            strSQL &= "   GROUP BY ProductID "
            strSQL &= ") AS Lines ON Lines.ProductID = VALLATRO_BatchCardProduct.ProductID "
            strSQL &= " WHERE VALLATRO_BatchCardProduct.BatchCardID = " & lBatchCardID
        Catch exc As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Saves each finished product of the card with its own ExecTransaction call: DELETE for items
    ''' flagged _IsDeleted, INSERT for items with ID 0, and UPDATE otherwise. The loop stops at the
    ''' first failed statement and returns False, and statements already run are not undone here. An
    ''' empty list returns True without touching the database.
    ''' </summary>
    Public Shared Function SaveBatchCardProducts(typBatchCard As LANTAVIA.Entities.cls_VALLATRO_BatchCard, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim bolResult As Boolean
            Dim strSQL As String = ""
            Dim bolIsProduced As Boolean

            If typBatchCard.FinishedProducts.Count = 0 Then Return True

            bolIsProduced = (typBatchCard.StatusID = clsParamVar.GetID(typConnection, "BATCH_CARD_STATUS", eBatchCardStatus.Produced, LANTAVIA.Enums.ReturnTypes.NumField1, False))

            For I = 0 To typBatchCard.FinishedProducts.Count - 1
                ' The card's ID is copied onto every item before its SQL is built, so the card
                ' must already hold its database ID. A card with ID 0 would write BatchCardID 0.
                typBatchCard.FinishedProducts(I).BatchCardID = typBatchCard.ID
                ' The deleted check comes first, so an item that is both new and deleted produces
                ' a DELETE for ID 0 instead of an INSERT.
                If typBatchCard.FinishedProducts(I)._IsDeleted Then
                    strSQL = GetSQL_Delete_VALLATRO_BatchCardProduct(typBatchCard.FinishedProducts(I).ID, typConnection)
                ElseIf typBatchCard.FinishedProducts(I).ID = 0 Then
                    strSQL = GetSQL_Insert_VALLATRO_BatchCardProduct(typBatchCard.FinishedProducts(I), typConnection)
                Else
                    strSQL = GetSQL_Update_VALLATRO_BatchCardProduct(typBatchCard.FinishedProducts(I), typConnection)
                End If
                bolResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                If bolResult = False Then
                    Exit For
                End If
            Next
            Return bolResult
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the card's product rows by BatchCardID and appends one entity per row to
    ''' FinishedProducts. The list is not cleared first, so calling this twice on the same card
    ''' duplicates every item.
    ''' </summary>
    Public Shared Sub PopulateFinishedProducts(typBatchCard As LANTAVIA.Entities.cls_VALLATRO_BatchCard, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_VALLATRO_BatchCardProduct(typConnection, "WHERE BatchCardID = " & typBatchCard.ID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            ' A card with no product rows is handled the same way as a failed query and reported
            ' with the connector's last error.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case True
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case False
                    Dim dtvView As New DataView(dtsDataset.Tables(0))
                    For I As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        typBatchCard.FinishedProducts.Add(Populate_VALLATRO_BatchCardProduct(dtvView, typConnection, I))
                    Next
            End Select
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
