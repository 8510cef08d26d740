' Moves a stock order's extra charges between [StockOrderExtraCharges] and the order entity.
' Reading goes through GetStockOrderExtraCharges, whose query is built by
' GetSQL_StockOrderExtraCharges and ordered by priority. PopulateExtraCharges then maps each row
' through Populate_StockOrderExtraCharges into the order's array. Saving runs in the caller's
' transaction: it deletes all the order's stored rows and inserts one row per charge now in the
' array, each built by GetSQL_Insert_StockOrderExtraCharges, so the stored rows are new on every
' save. Errors go to the connection's handler and come back as False, Nothing or a partly filled
' object rather than as exceptions.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The extra charges of a stock order ([StockOrderExtraCharges]): read into the order's
''' StockOrderExtraCharges array and saved back with it (delete and re-insert), as
''' clsCustomerOrderExtraCharges does for customer orders.
''' </summary>
Public Class clsStockOrderExtraCharges

    Public Shared Function GetSQL_StockOrderExtraCharges(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL += " SELECT * FROM ( "
            sSQL += " SELECT [StockOrderExtraCharges].[ID] "
            sSQL += ", [StockOrderExtraCharges].[StockOrderID] "
            sSQL += ", [StockOrderExtraCharges].[ChargeID] "
            sSQL += ", [ChargeParam].[Code] AS [ChargeCode] "
            sSQL += ", [ChargeParam].[Description] AS [ChargeDesc] "
            sSQL += ", [StockOrderExtraCharges].[ChargePriority] "
            sSQL += ", [StockOrderExtraCharges].[ChargeQuantity] "
            sSQL += ", [StockOrderExtraCharges].[ChargeRate] "
            sSQL += ", [StockOrderExtraCharges].[ChargeUOMID] "
            sSQL += ", [StockOrderExtraCharges].[ChargeTaxID] "
            sSQL += ", [StockOrderExtraCharges].[TaxRate] "
            sSQL += ", [StockOrderExtraCharges].[Tax] "
            sSQL += ", [StockOrderExtraCharges].[ChargeTotal] "
            sSQL += ", [StockOrderExtraCharges].[Comment] "
            sSQL += ", [StockOrderExtraCharges].[ManualOverride] "
            sSQL += ", [StockOrderExtraCharges].[ProductGroupID] "
            sSQL += ", [StockOrderExtraCharges].[AutoPopulated] "
            sSQL += ", [StockOrderExtraCharges].[AutoPopulatedByContext] "
            sSQL += ", [StockOrderExtraCharges].[AutoPopulatedLinkID] "
            sSQL += " FROM [StockOrderExtraCharges] "
            ' The LEFT JOIN keeps a charge whose ChargeID matches no [Param] row; its code and
            ' description then come back NULL.
            sSQL += "   LEFT JOIN [Param] AS [ChargeParam] ON [ChargeParam].[ID] = [StockOrderExtraCharges].[ChargeID] "
            sSQL += " ) AS [StockOrderExtraCharges] "
            ' sCondition is appended as raw text, so it carries its own WHERE or ORDER BY, and its
            ' values go in parameters, as the caller here passes them.
            sSQL += sCondition
        Catch objException As Exception
            ' On an exception the returned text is a call to LogCriticalError naming this method
            ' instead of the query, so the caller still gets a statement to run.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>The charge rows of one stock order; Nothing on an exception.</summary>
    Public Shared Function GetStockOrderExtraCharges(ByVal lStockOrderID As Long, ByVal typConnection As IConnectionVars) As DataSet
        Try
            ' The DataSet is returned as it comes, without a DatasetIsEmpty check;
            ' PopulateExtraCharges makes that check.
            Return typConnection.dbcConnector.GetDataSet(GetSQL_StockOrderExtraCharges(typConnection, " WHERE [StockOrderID] = @StockOrderID ORDER BY [ChargePriority], [ID] "), "Table", New Hashtable From {{"@StockOrderID", lStockOrderID}})
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    Public Shared Function Populate_StockOrderExtraCharges(ByVal row As DataRow, ByVal typConnection As IConnectionVars) As cls_StockOrderExtraCharges
        Dim typCharge As New cls_StockOrderExtraCharges
        Try
            ' Each field goes through ToString and Val, so a NULL (an empty string) or text that
            ' does not start with a number reads as 0; e.g. a NULL ChargeUOMID gives 0.
            typCharge.ID = CLng(Val(row.Item("ID").ToString))
            typCharge.StockOrderID = CLng(Val(row.Item("StockOrderID").ToString))
            typCharge.ChargeID = CLng(Val(row.Item("ChargeID").ToString))
            typCharge.ChargePriority = CInt(Val(row.Item("ChargePriority").ToString))
            typCharge.ChargeQuantity = CDec(Val(row.Item("ChargeQuantity").ToString))
            typCharge.ChargeRate = CDec(Val(row.Item("ChargeRate").ToString))
            typCharge.ChargeUOMID = CLng(Val(row.Item("ChargeUOMID").ToString))
            typCharge.ChargeTaxID = CLng(Val(row.Item("ChargeTaxID").ToString))
            ' TaxRate, Tax and ChargeTotal take Val's Double directly, without the CDec used for
            ' quantity and rate.
            typCharge.TaxRate = Val(row.Item("TaxRate").ToString)
            typCharge.Tax = Val(row.Item("Tax").ToString)
            typCharge.ChargeTotal = Val(row.Item("ChargeTotal").ToString)
            typCharge.Comment = row.Item("Comment").ToString
            ' Flags stored as integers are cast to YesNoType; a NULL becomes the YesNoType value
            ' 0.
            typCharge.ManualOverride = CType(CInt(Val(row.Item("ManualOverride").ToString)), YesNoType)
            typCharge.ProductGroupID = CLng(Val(row.Item("ProductGroupID").ToString))
            typCharge.AutoPopulated = CType(CInt(Val(row.Item("AutoPopulated").ToString)), YesNoType)
            typCharge.AutoPopulatedByContext = CInt(Val(row.Item("AutoPopulatedByContext").ToString))
            typCharge.AutoPopulatedLinkID = CLng(Val(row.Item("AutoPopulatedLinkID").ToString))
            ' The underscored fields hold the joined code and description, which the insert does
            ' not write back.
            typCharge._ChargeCode = row.Item("ChargeCode").ToString
            typCharge._ChargeDesc = row.Item("ChargeDesc").ToString
        Catch objException As Exception
            ' On an exception the charge comes back with the fields set before the failing one.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try
        Return typCharge
    End Function

    ''' <summary>
    ''' Replaces the order's StockOrderExtraCharges with the rows of dsData (empty when there are
    ''' none or the query failed).
    ''' </summary>
    Public Shared Function PopulateExtraCharges(ByVal typStockOrder As cls_StockOrder, ByVal dsData As DataSet, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim lstCharges As New List(Of cls_StockOrderExtraCharges)
            ' The array is emptied first so an error or empty result leaves no charges from an
            ' earlier read on the order.
            typStockOrder.StockOrderExtraCharges = lstCharges.ToArray
            ' _True (no rows) falls through to return True with the empty array; only _Error
            ' returns False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType._False
                    For Each row As DataRow In dsData.Tables(0).Rows
                        Dim typCharge As cls_StockOrderExtraCharges = Populate_StockOrderExtraCharges(row, typConnection)
                        ' The order's own ID overrides the row's StockOrderID.
                        typCharge.StockOrderID = typStockOrder.ID
                        lstCharges.Add(typCharge)
                    Next
                    ' Assigned once after the loop; ToArray builds a new array that replaces the
                    ' empty one set above.
                    typStockOrder.StockOrderExtraCharges = lstCharges.ToArray
            End Select
            Return True
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The INSERT of one charge, its values as parameters in htParameters.
    ''' </summary>
    Public Shared Function GetSQL_Insert_StockOrderExtraCharges(ByVal typCharge As cls_StockOrderExtraCharges, ByVal htParameters As Hashtable) As String
        With typCharge
            htParameters("@StockOrderID") = .StockOrderID
            htParameters("@ChargeID") = .ChargeID
            htParameters("@ChargePriority") = .ChargePriority
            htParameters("@ChargeQuantity") = .ChargeQuantity
            htParameters("@ChargeRate") = .ChargeRate
            htParameters("@ChargeUOMID") = .ChargeUOMID
            htParameters("@ChargeTaxID") = .ChargeTaxID
            htParameters("@TaxRate") = .TaxRate
            htParameters("@Tax") = .Tax
            htParameters("@ChargeTotal") = .ChargeTotal
            ' A Nothing Comment goes as an empty string; the YesNoType flags go as their integer
            ' values.
            htParameters("@Comment") = If(.Comment, "")
            htParameters("@ManualOverride") = CInt(.ManualOverride)
            htParameters("@ProductGroupID") = .ProductGroupID
            htParameters("@AutoPopulated") = CInt(.AutoPopulated)
            htParameters("@AutoPopulatedByContext") = .AutoPopulatedByContext
            htParameters("@AutoPopulatedLinkID") = .AutoPopulatedLinkID
        End With
        ' No ID column is written, and the statement names the same sixteen parameters the With
        ' block fills, so the two must change together.
        Return " INSERT INTO [StockOrderExtraCharges] ([StockOrderID], [ChargeID], [ChargePriority], [ChargeQuantity], [ChargeRate], [ChargeUOMID], [ChargeTaxID], [TaxRate], [Tax], [ChargeTotal], " &
               " [Comment], [ManualOverride], [ProductGroupID], [AutoPopulated], [AutoPopulatedByContext], [AutoPopulatedLinkID]) " &
               " VALUES (@StockOrderID, @ChargeID, @ChargePriority, @ChargeQuantity, @ChargeRate, @ChargeUOMID, @ChargeTaxID, @TaxRate, @Tax, @ChargeTotal, " &
               " @Comment, @ManualOverride, @ProductGroupID, @AutoPopulated, @AutoPopulatedByContext, @AutoPopulatedLinkID) "
    End Function

    ''' <summary>
    ''' Deletes the order's stored charges and inserts those it holds now, in the caller's open
    ''' transaction (clsStockOrder.UpdateStockOrder).
    ''' </summary>
    Public Shared Function SaveStockOrderExtraCharges(ByVal typStockOrder As cls_StockOrder, ByVal typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim htParameters As New Hashtable
            htParameters("@StockOrderID") = typStockOrder.ID
            ' The delete always runs first, so an order whose array is empty ends with no charges
            ' stored.
            bSuccess = typConnection.dbcConnector.ExecTransaction("DELETE FROM [StockOrderExtraCharges] WHERE [StockOrderID] = @StockOrderID", htParameters)
            ' A Nothing array returns the delete's result: the stored charges are cleared and
            ' nothing is inserted.
            If Not bSuccess OrElse typStockOrder.StockOrderExtraCharges Is Nothing Then Return bSuccess

            For Each typCharge As cls_StockOrderExtraCharges In typStockOrder.StockOrderExtraCharges
                typCharge.StockOrderID = typStockOrder.ID
                ' A new Hashtable per charge keeps one charge's parameters from carrying into the
                ' next.
                htParameters = New Hashtable
                Dim sSQL As String = GetSQL_Insert_StockOrderExtraCharges(typCharge, htParameters)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
                ' Stops at the first failed insert and returns False; the delete and the earlier
                ' inserts are left to the caller's transaction.
                If Not bSuccess Then Exit For
            Next
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
            ' An exception also ends in False after the handler has reported it.
            bSuccess = False
        End Try
        Return bSuccess
    End Function

End Class
