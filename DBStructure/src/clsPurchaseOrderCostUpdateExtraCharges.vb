' Maps rows of the PurchaseOrderCostUpdateExtraCharges table to and from
' cls_PurchaseOrderCostUpdateExtraCharges objects, building the SQL text by hand and running it
' through typConnection.dbcConnector. The single-record Insert and Update methods each begin,
' execute and commit their own transaction. SavePurchaseOrderCostUpdateExtraCharges uses the same
' INSERT and UPDATE builders but only calls ExecTransaction, so the caller must begin the
' transaction on the same connector first and commit or roll back afterwards. Two query methods
' check whether creditor invoices are already used by another cost update that is not in the
' Cancelled status. Failures are reported through typConnection.chlHandler.Err_Handler, using the
' current method name taken from reflection.
Imports CommonLibrary
Imports System.Data.SqlClient
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

''' <summary>
'''This file contains the business logic for clsPurchaseOrderCostUpdateExtraCharges
''' </Summary>
Public Class clsPurchaseOrderCostUpdateExtraCharges

    ''' <summary>
    '''Populate_PurchaseOrderCostUpdateExtraCharges
    ''' </Summary>
    ''' <param name="rowExtraCharge"> DataRowView</param>
    ''' <returns>clsPurchaseOrderCostUpdateExtraCharges populated</returns>
    Public Shared Function Populate_PurchaseOrderCostUpdateExtraCharges(ByVal rowExtraCharge As DataRowView, typConnection As IConnectionVars) As cls_PurchaseOrderCostUpdateExtraCharges
        ' The object is created before the Try, so it is still returned if a column is missing or
        ' fails to convert. Fields assigned before the failure keep their values and the rest stay
        ' at their defaults.
        Dim typPurchaseOrderCostUpdateExtraCharges As New cls_PurchaseOrderCostUpdateExtraCharges
        Try
            With rowExtraCharge
                ' Each .Item value is an Object assigned through implicit conversion. A value that
                ' cannot convert to the property type throws, and the Catch handles it.
                typPurchaseOrderCostUpdateExtraCharges.ID = .Item("ID")
                typPurchaseOrderCostUpdateExtraCharges.PurchaseOrderCostUpdateID = .Item("PurchaseOrderCostUpdateID")
                typPurchaseOrderCostUpdateExtraCharges.CreditorInvoiceID = .Item("CreditorInvoiceID")
                typPurchaseOrderCostUpdateExtraCharges.ExtraChargeID = .Item("ExtraChargeID")
                typPurchaseOrderCostUpdateExtraCharges.ChargeAmount = .Item("ChargeAmount")
                typPurchaseOrderCostUpdateExtraCharges.ApportionMethodID = .Item("ApportionMethodID")
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)
        End Try
        Return typPurchaseOrderCostUpdateExtraCharges
    End Function

    ''' <summary>
    '''UpdatePurchaseOrderCostUpdateExtraCharges
    ''' </Summary>
    ''' <param name="typPurchaseOrderCostUpdateExtraCharges"> clsPurchaseOrderCostUpdateExtraCharges</param>
    ''' <returns>Boolean</returns>
    Public Shared Function UpdatePurchaseOrderCostUpdateExtraCharges(ByVal typPurchaseOrderCostUpdateExtraCharges As cls_PurchaseOrderCostUpdateExtraCharges, typConnection As IConnectionVars) As Boolean
        ' Starts as False, so an exception thrown before ExecTransaction returns False.
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            ' This update runs in its own transaction and commits alone, so do not call it inside
            ' a transaction the caller has already opened.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = clsPurchaseOrderCostUpdateExtraCharges.GetSQL_Update_PurchaseOrderCostUpdateExtraCharges(typPurchaseOrderCostUpdateExtraCharges, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The commit is tried only after the statement succeeds. Its result overwrites
            ' bSuccess, so a failed commit also reaches the rollback branch below.
            If bSuccess Then
                bSuccess = typConnection.dbcConnector.CommitTransaction
            End If

            ' Covers both a failed statement and a failed commit, and reports the error the
            ' connector stored.
            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical + vbOKOnly)
            End If
        Catch ex As Exception
            ' Rollback is called for any exception, including one thrown by BeginTransaction or by
            ' the SQL builder.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)
        End Try
        Return bSuccess
    End Function


    ''' <summary>
    '''InsertPurchaseOrderCostUpdateExtraCharges
    ''' </Summary>
    ''' <param name="typPurchaseOrderCostUpdateExtraCharges"> clsPurchaseOrderCostUpdateExtraCharges</param>
    ''' <returns>Boolean</returns>
    Public Shared Function InsertPurchaseOrderCostUpdateExtraCharges(ByVal typPurchaseOrderCostUpdateExtraCharges As cls_PurchaseOrderCostUpdateExtraCharges, typConnection As IConnectionVars) As Boolean
        ' Follows the same begin, execute, commit or roll back pattern as the update method, but
        ' with INSERT text. The new row's ID is not read back into the object.
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = clsPurchaseOrderCostUpdateExtraCharges.GetSQL_Insert_PurchaseOrderCostUpdateExtraCharges(typPurchaseOrderCostUpdateExtraCharges, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bSuccess Then
                bSuccess = typConnection.dbcConnector.CommitTransaction
            End If
            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical + vbOKOnly)
                ' Unlike the update method, this clears the connector's stored error after
                ' reporting it, so a later GetErrorException does not return this error again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    '''SavePurchaseOrderCostUpdateExtraCharges
    ''' </Summary>
    ''' <param name="typPurchaseOrderCostUpdate"> clsPurchaseOrderCostUpdate</param>
    ''' <returns>Boolean</returns>
    Public Shared Function SavePurchaseOrderCostUpdateExtraCharges(ByVal typPurchaseOrderCostUpdate As cls_PurchaseOrderCostUpdate, typConnection As IConnectionVars) As Boolean
        ' Saves the whole child list of one cost update in two phases: first it deletes rows that
        ' are no longer in the list, then it inserts or updates each item. It never begins or
        ' commits a transaction, and it returns False at the first failed statement without
        ' rolling back, so any rollback is left to the caller.
        Try

            Dim sSQL As String = ""
            ' Items with ID > 0 are existing rows to keep. Example: items with IDs 12, 0 and 15 on
            ' cost update 7 give {12,15}, and the statement becomes "DELETE ... WHERE
            ' PurchaseOrderCostUpdateID = 7 AND ID NOT IN (12,15)".
            Dim lstExtraChargeID As New List(Of Long)
            For Each typExtraCharge In typPurchaseOrderCostUpdate.ExtraCharges
                If typExtraCharge.ID > 0 Then lstExtraChargeID.Add(typExtraCharge.ID)
            Next
            sSQL = "DELETE FROM PurchaseOrderCostUpdateExtraCharges WHERE PurchaseOrderCostUpdateID = " & typPurchaseOrderCostUpdate.ID
            ' When no item has an ID above zero (an empty list, or only new items), the clause is
            ' left out and every row of this cost update is deleted. Leaving it out also avoids an
            ' empty "IN ()".
            If lstExtraChargeID.Count > 0 Then
                sSQL &= " AND ID NOT IN (" & String.Join(",", lstExtraChargeID) & ")"
            End If
            ' The delete must run before the inserts. Newly inserted rows have IDs that are not in
            ' lstExtraChargeID, so a delete run afterwards would remove them.
            If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
                Return False
            End If
            For Each typExtraCharge In typPurchaseOrderCostUpdate.ExtraCharges
                ' Writes the parent ID onto each item, which changes the caller's objects, so new
                ' rows link to this cost update and updates keep that link.
                typExtraCharge.PurchaseOrderCostUpdateID = typPurchaseOrderCostUpdate.ID
                ' An ID of zero or less means the item has no row yet, so it is inserted; any
                ' other ID is updated by ID.
                If typExtraCharge.ID < 1 Then
                    sSQL = clsPurchaseOrderCostUpdateExtraCharges.GetSQL_Insert_PurchaseOrderCostUpdateExtraCharges(typExtraCharge, typConnection)
                Else
                    sSQL = clsPurchaseOrderCostUpdateExtraCharges.GetSQL_Update_PurchaseOrderCostUpdateExtraCharges(typExtraCharge, typConnection)
                End If
                If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
                    Return False
                End If
            Next
            ' Inserted items keep their ID below 1 after this returns, because new IDs are not
            ' read back here.
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks for extra-charge rows that use lCreditorInvoiceID, belong to a cost update other than
    ''' lExceptID, and whose cost update status is not Cancelled. A query error and an exception
    ''' both return True after being reported. Only the Case Else branch returns False.
    ''' </summary>
    Public Shared Function IsInvoiceInCostUpdate(ByVal lCreditorInvoiceID As Long, ByVal lExceptID As Long, typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT TOP 1 PurchaseOrderCostUpdate.ID FROM PurchaseOrderCostUpdateExtraCharges "
            sSQL &= " INNER JOIN PurchaseOrderCostUpdate ON PurchaseOrderCostUpdate.ID = PurchaseOrderCostUpdateExtraCharges.PurchaseOrderCostUpdateID"
            sSQL &= " WHERE PurchaseOrderCostUpdateExtraCharges.CreditorInvoiceID = " & lCreditorInvoiceID
            sSQL &= " AND PurchaseOrderCostUpdateExtraCharges.PurchaseOrderCostUpdateID <> " & lExceptID
            ' The Cancelled status ID comes from clsParamVar.GetID for the
            ' "PURCHASE_COST_UPDATE_STATUS" group, taking NumField1, so rows under cancelled cost
            ' updates are not counted.
            sSQL &= " AND PurchaseOrderCostUpdate.StatusID <> " & clsParamVar.GetID(typConnection, "PURCHASE_COST_UPDATE_STATUS", ePurchaseOrderCostUpdateStatus.Cancelled, ReturnTypes.NumField1, False)
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.DatasetIsEmpty
                    Return True
                Case TrueFalseErrorType.ErrorInQuery
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical + vbOKOnly)
                    Return True
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)
        End Try
        ' Reached only after the Catch, because every branch of the Select returns.
        Return True
    End Function

    ''' <summary>
    ''' The list form of the single-invoice check. sInvoicesFound is ByRef and only appended to,
    ''' never cleared, so the caller should pass an empty string. A query error returns False, but
    ''' an exception returns True.
    ''' </summary>
    Public Shared Function AreInvoicesInCostUpdate(ByVal lstCreditorInvoiceID As List(Of Long), ByVal lExceptID As Long, typConnection As IConnectionVars, ByRef sInvoicesFound As String) As Boolean
        Try
            Dim sSQL As String = ""
            ' DISTINCT on invoice ID and number lists an invoice once even when several charges or
            ' cost updates use it.
            sSQL = "SELECT DISTINCT PurchaseOrderCostUpdateExtraCharges.CreditorInvoiceID, FMS_CreditorInvoice.InvoiceNo "
            sSQL &= " FROM PurchaseOrderCostUpdateExtraCharges "
            sSQL &= " INNER JOIN FMS_CreditorInvoice ON FMS_CreditorInvoice.ID = PurchaseOrderCostUpdateExtraCharges.CreditorInvoiceID "
            sSQL &= " INNER JOIN PurchaseOrderCostUpdate ON PurchaseOrderCostUpdate.ID = PurchaseOrderCostUpdateExtraCharges.PurchaseOrderCostUpdateID "
            ' String.Join turns {3,8,21} into "IN (3,8,21)". The list needs at least one ID,
            ' because an empty list produces "IN ()".
            sSQL &= " WHERE PurchaseOrderCostUpdateExtraCharges.CreditorInvoiceID IN (" & String.Join(",", lstCreditorInvoiceID) & ") "
            sSQL &= " AND PurchaseOrderCostUpdateExtraCharges.PurchaseOrderCostUpdateID <> " & lExceptID
            sSQL &= " AND PurchaseOrderCostUpdate.StatusID <> " & clsParamVar.GetID(typConnection, "PURCHASE_COST_UPDATE_STATUS", ePurchaseOrderCostUpdateStatus.Cancelled, ReturnTypes.NumField1, False)
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.DatasetIsEmpty
                    Dim iCount As Integer
                    ' In this branch the returned rows are read from ds.Tables(0). Example: seven
                    ' rows add the first five invoice numbers, then "..." on the sixth pass, and
                    ' the loop stops. Each entry is preceded by vbCrLf, so the text begins with a
                    ' line break.
                    For Each drInvoice As DataRow In ds.Tables(0).Rows
                        iCount += 1
                        If iCount > 5 Then
                            sInvoicesFound &= vbCrLf & "..."
                            Exit For
                        End If
                        sInvoicesFound &= vbCrLf & drInvoice.Item("InvoiceNo").ToString
                    Next
                    Return True
                Case TrueFalseErrorType.ErrorInQuery
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical + vbOKOnly)
                    Return False
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)
            Return True
        End Try
        Return False
    End Function

    ''' <summary>
    '''GetSQL_Insert_PurchaseOrderCostUpdateExtraCharges
    ''' </Summary>
    ''' <param name="typPurchaseOrderCostUpdateExtraCharges"> clsPurchaseOrderCostUpdateExtraCharges</param>
    ''' <returns>String</returns>
    Public Shared Function GetSQL_Insert_PurchaseOrderCostUpdateExtraCharges(ByVal typPurchaseOrderCostUpdateExtraCharges As cls_PurchaseOrderCostUpdateExtraCharges, typConnection As IConnectionVars) As String
        ' The INSERT leaves out the ID column, so the database supplies it. All values are joined
        ' in as unquoted numbers.
        Dim sSQL As String = ""
        Try
            With typPurchaseOrderCostUpdateExtraCharges
                sSQL = " INSERT INTO [PurchaseOrderCostUpdateExtraCharges] "
                sSQL &= " ( "
                sSQL &= "  [PurchaseOrderCostUpdateID] "
                sSQL &= ", [CreditorInvoiceID] "
                sSQL &= ", [ExtraChargeID] "
                sSQL &= ", [ChargeAmount] "
                sSQL &= ", [ApportionMethodID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .PurchaseOrderCostUpdateID
                sSQL &= ", " & .CreditorInvoiceID
                sSQL &= ", " & .ExtraChargeID
                ' Uses the invariant culture so the decimal separator is always "." whatever the
                ' machine culture. For example, 12,5 under a comma culture is written as 12.5, so
                ' SQL does not read the comma as a column separator.
                sSQL &= ", " & Convert.ToString(.ChargeAmount, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .ApportionMethodID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On an exception the returned text is an EXEC LogCriticalError call with the method
            ' name instead of the partial INSERT, so a caller that executes the result runs that
            ' procedure.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    '''GetSQL_Update_PurchaseOrderCostUpdateExtraCharges
    ''' </Summary>
    ''' <param name="typPurchaseOrderCostUpdateExtraCharges"> clsPurchaseOrderCostUpdateExtraCharges</param>
    ''' <returns>String</returns>
    Public Shared Function GetSQL_Update_PurchaseOrderCostUpdateExtraCharges(ByVal typPurchaseOrderCostUpdateExtraCharges As cls_PurchaseOrderCostUpdateExtraCharges, typConnection As IConnectionVars) As String
        ' Rewrites all five data columns of the row that matches .ID, including
        ' PurchaseOrderCostUpdateID, so this statement can also move a row to another cost update.
        Dim sSQL As String = ""
        Try
            With typPurchaseOrderCostUpdateExtraCharges
                sSQL = " UPDATE [PurchaseOrderCostUpdateExtraCharges] "
                sSQL &= " SET "
                sSQL &= "  [PurchaseOrderCostUpdateID] = " & .PurchaseOrderCostUpdateID
                sSQL &= ", [CreditorInvoiceID] = " & .CreditorInvoiceID
                sSQL &= ", [ExtraChargeID] = " & .ExtraChargeID
                ' Formatted with the invariant culture for the same reason as in the INSERT
                ' builder, so the SQL always gets a "." decimal separator.
                sSQL &= ", [ChargeAmount] = " & Convert.ToString(.ChargeAmount, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [ApportionMethodID] = " & .ApportionMethodID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            ' As in the other builders, the returned text becomes an EXEC LogCriticalError call
            ' when building fails.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    '''GetSQL_Delete_PurchaseOrderCostUpdateExtraCharges
    ''' </Summary>
    ''' <param name="typPurchaseOrderCostUpdateExtraCharges"> clsPurchaseOrderCostUpdateExtraCharges</param>
    ''' <returns>String</returns>
    Public Shared Function GetSQL_Delete_PurchaseOrderCostUpdateExtraCharges(ByVal typPurchaseOrderCostUpdateExtraCharges As cls_PurchaseOrderCostUpdateExtraCharges, typConnection As IConnectionVars) As String
        ' Builds a statement that deletes exactly one row, matched only by the object's ID.
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [PurchaseOrderCostUpdateExtraCharges] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPurchaseOrderCostUpdateExtraCharges.ID
        Catch ex As Exception
            ' Like the other builders, returns the EXEC LogCriticalError call instead of the
            ' DELETE if building fails.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    '''GetSQL_PurchaseOrderCostUpdateExtraCharges
    ''' </Summary>
    ''' <returns>String</returns>
    Public Shared Function GetSQL_PurchaseOrderCostUpdateExtraCharges(typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        ' sCondition is appended straight after the FROM clause with no separator. It must
        ' therefore start with a space and be a complete clause, for example " WHERE
        ' PurchaseOrderCostUpdateID = 7". The selected column names match the ones Populate reads.
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [PurchaseOrderCostUpdateID] "
            sSQL &= ", [CreditorInvoiceID] "
            sSQL &= ", [ExtraChargeID] "
            sSQL &= ", [ChargeAmount] "
            sSQL &= ", [ApportionMethodID] "
            sSQL &= " FROM [PurchaseOrderCostUpdateExtraCharges] "
            sSQL &= sCondition
        Catch ex As Exception
            ' On failure the caller receives the EXEC LogCriticalError call instead of the SELECT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)
        End Try
        Return sSQL
    End Function

End Class
