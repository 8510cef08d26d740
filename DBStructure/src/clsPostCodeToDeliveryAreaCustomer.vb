' Maps rows of the PostCodeToDeliveryAreaCustomer table, which link a postcode-to-area record to a
' customer or customer group and a pickup/delivery area, to and from
' cls_PostCodeToDeliveryAreaCustomer entities. Reads build a joined SELECT with
' GetSQL_PostCodeToDeliveryAreaCustomer, fetch a DataSet or DataView through the connector, and
' then copy one row, or a filtered list of rows, into entities with the Populate functions. Writes
' turn an entity into an INSERT or UPDATE string and run it inside the connector's transaction.
' The list save also deletes stored rows that are missing from the entity's list. Every method is
' shared and keeps no state of its own: the connection, the transaction and error reporting all
' come from the IConnectionVars passed in, and exceptions are caught and passed to
' chlHandler.Err_Handler.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Public Class clsPostCodeToDeliveryAreaCustomer
#Region "Declarations"
#End Region

#Region "Populating Functions"

    ''' <summary>
    ''' Copies row iRow of the first table into a new entity, skipping DBNull columns so that their
    ''' properties keep the entity's defaults. An iRow past the last row throws inside the Try, so
    ''' it is reported and the partly filled entity is returned.
    ''' </summary>
    Public Shared Function Populate_PostCodeToDeliveryAreaCustomer(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As LANTAVIA.Entities.cls_PostCodeToDeliveryAreaCustomer
        Dim typPostCodeToDeliveryAreaCustomer As New LANTAVIA.Entities.cls_PostCodeToDeliveryAreaCustomer
        Try
            Dim typDatasetState As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' An Is_Error result reports the connector's stored exception. No_Error fills the
            ' entity. Any other result returns the new entity untouched.
            If typDatasetState <> TrueFalseErrorType.Is_Error Then
                If typDatasetState = TrueFalseErrorType.No_Error Then
                    With dtsDataset.Tables(0).Rows(iRow)
                        If Not IsDBNull(.Item("ID")) Then typPostCodeToDeliveryAreaCustomer.ID = .Item("ID")
                        If Not IsDBNull(.Item("PostCodeToDeliveryAreaID")) Then typPostCodeToDeliveryAreaCustomer.PostCodeToDeliveryAreaID = .Item("PostCodeToDeliveryAreaID")
                        If Not IsDBNull(.Item("CustomerID")) Then typPostCodeToDeliveryAreaCustomer.CustomerID = .Item("CustomerID")
                        If Not IsDBNull(.Item("PickupDeliveryAreaID")) Then typPostCodeToDeliveryAreaCustomer.PickupDeliveryAreaID = .Item("PickupDeliveryAreaID")
                        If Not IsDBNull(.Item("CustomerGroupID")) Then typPostCodeToDeliveryAreaCustomer.CustomerGroupID = .Item("CustomerGroupID")
                        If Not IsDBNull(.Item("DateCreated")) Then typPostCodeToDeliveryAreaCustomer.DateCreated = .Item("DateCreated")
                        If Not IsDBNull(.Item("CreatedByID")) Then typPostCodeToDeliveryAreaCustomer.CreatedByID = .Item("CreatedByID")
                        If Not IsDBNull(.Item("DateUpdated")) Then typPostCodeToDeliveryAreaCustomer.DateUpdated = .Item("DateUpdated")
                        If Not IsDBNull(.Item("UpdatedByID")) Then typPostCodeToDeliveryAreaCustomer.UpdatedByID = .Item("UpdatedByID")
                        ' These four columns come from the joins in
                        ' GetSQL_PostCodeToDeliveryAreaCustomer, so a dataset built from another
                        ' query must also supply them, or the Item lookup throws.
                        If Not IsDBNull(.Item("CustomerCode")) Then typPostCodeToDeliveryAreaCustomer._CustomerCode = .Item("CustomerCode")
                        If Not IsDBNull(.Item("CustomerName")) Then typPostCodeToDeliveryAreaCustomer._CustomerName = .Item("CustomerName")
                        If Not IsDBNull(.Item("AreaCode")) Then typPostCodeToDeliveryAreaCustomer._AreaCode = .Item("AreaCode")
                        If Not IsDBNull(.Item("AreaDescription")) Then typPostCodeToDeliveryAreaCustomer._AreaDescription = .Item("AreaDescription")
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPostCodeToDeliveryAreaCustomer
    End Function

    ''' <summary>
    ''' Builds entities for every row and keeps only the usable ones. The result is assigned only
    ''' after the loop ends, so an exception part way through returns an empty list rather than a
    ''' partial one.
    ''' </summary>
    Public Shared Function Populate_PostCodeToDeliveryAreaCustomer_lst(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, ByVal lPostCodeToDeliveryAreaID As Long) As List(Of LANTAVIA.Entities.cls_PostCodeToDeliveryAreaCustomer)
        Dim lstPostCodeToDeliveryAreaCustomer As New List(Of LANTAVIA.Entities.cls_PostCodeToDeliveryAreaCustomer)
        Try
            Dim lstTempPostCodeToDeliveryAreaCustomer As New List(Of LANTAVIA.Entities.cls_PostCodeToDeliveryAreaCustomer)

            If IsNothing(dtsDataset) Then Exit Try
            If IsNothing(dtsDataset.Tables(0)) Then Exit Try

            For i As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                Dim typPostCodeToDeliveryAreaCustomer As cls_PostCodeToDeliveryAreaCustomer = Populate_PostCodeToDeliveryAreaCustomer(dtsDataset, typConnection, i)
                With typPostCodeToDeliveryAreaCustomer
                    ' A row is kept only when it has a customer or a customer group and also an
                    ' area. For example, CustomerID 0, CustomerGroupID 7 and PickupDeliveryAreaID
                    ' 3 is kept. The same row with area 0 is dropped.
                    If (.CustomerID > 0 Or .CustomerGroupID > 0) AndAlso .PickupDeliveryAreaID > 0 Then
                        ' A positive lPostCodeToDeliveryAreaID repoints every kept row at that
                        ' parent. A value of 0 or less keeps each row's own parent ID.
                        If lPostCodeToDeliveryAreaID > 0 Then .PostCodeToDeliveryAreaID = lPostCodeToDeliveryAreaID
                        lstTempPostCodeToDeliveryAreaCustomer.Add(typPostCodeToDeliveryAreaCustomer)
                    End If
                End With
            Next
            lstPostCodeToDeliveryAreaCustomer = lstTempPostCodeToDeliveryAreaCustomer

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstPostCodeToDeliveryAreaCustomer
    End Function

#End Region

#Region "Updating Functions"

    ''' <summary>
    ''' Saves one existing row in a transaction of its own. It commits only if the statement ran,
    ''' and otherwise rolls back and reports the connector's error.
    ''' </summary>
    Public Shared Function UpdatePostCodeToDeliveryAreaCustomer(ByVal typPostCodeToDeliveryAreaCustomer As LANTAVIA.Entities.cls_PostCodeToDeliveryAreaCustomer, ByVal typConnection As IConnectionVars) As Boolean
        Dim strSQL As String = ""
        Dim bIsUpdated As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Update_PostCodeToDeliveryAreaCustomer(typPostCodeToDeliveryAreaCustomer, typConnection)

            bIsUpdated = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bIsUpdated Then
                bIsUpdated = typConnection.dbcConnector.CommitTransaction
            End If
            If Not bIsUpdated Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsUpdated
    End Function

    ''' <summary>
    ''' Writes the parent's whole customer list and then deletes stored rows that are not in it.
    ''' With bWithinTransaction True, the caller owns the transaction, so nothing here begins,
    ''' commits or rolls back, and the caller acts on the returned flag.
    ''' </summary>
    Public Shared Function UpdatePostCodeToDeliveryAreaCustomer_FromLst(ByVal typPostCodeToDeliveryArea As LANTAVIA.Entities.cls_PostCodeToDeliveryArea, ByVal typConnection As IConnectionVars, ByVal lByCustomerID As Long, Optional ByVal bWithinTransaction As Boolean = False) As Boolean

        Try
            Dim strSQL As String = ""
            Dim typPostCodeToDeliveryAreaCustomer As cls_PostCodeToDeliveryAreaCustomer
            ' The list starts with "0" so that the NOT IN clause is never empty. For example,
            ' saved IDs 12 and 15 give "0, 12, 15".
            Dim strIDs As String = "0"
            Dim blnSuccess As Boolean = True
            If Not bWithinTransaction Then blnSuccess = typConnection.dbcConnector.BeginTransaction()

            If Not blnSuccess Then Return False

            ' A Nothing list returns True before the delete step, so stored rows stay as they are.
            ' An empty but non-Nothing list instead falls through to the delete and removes every
            ' row in scope.
            If typPostCodeToDeliveryArea.lstPostCodeToDeliveryAreaCustomer Is Nothing Then
                If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
                Return True 'No Data to Save
            End If

            For Each typPostCodeToDeliveryAreaCustomer In typPostCodeToDeliveryArea.lstPostCodeToDeliveryAreaCustomer
                ' Rows skipped here or by the next two checks are not added to strIDs. A stored
                ' row whose area was cleared to 0 is therefore deleted below if it falls in the
                ' delete scope.
                If typPostCodeToDeliveryAreaCustomer.CustomerID = 0 And typPostCodeToDeliveryAreaCustomer.CustomerGroupID = 0 Then Continue For
                'Don't save without an area
                If typPostCodeToDeliveryAreaCustomer.PickupDeliveryAreaID = 0 Then Continue For

                ' Once the parent has been saved, its ID is pushed onto each child, so children of
                ' a newly inserted parent pick up its key.
                If typPostCodeToDeliveryArea.ID > 0 Then typPostCodeToDeliveryAreaCustomer.PostCodeToDeliveryAreaID = typPostCodeToDeliveryArea.ID

                If typPostCodeToDeliveryAreaCustomer.PostCodeToDeliveryAreaID = 0 Then Continue For

                ' An ID of 0 marks a row not yet stored, so it is inserted. Any other ID is
                ' updated in place.
                If typPostCodeToDeliveryAreaCustomer.ID = 0 Then
                    strSQL = GetSQL_Insert_PostCodeToDeliveryAreaCustomer(typPostCodeToDeliveryAreaCustomer, typConnection)
                Else
                    strSQL = GetSQL_Update_PostCodeToDeliveryAreaCustomer(typPostCodeToDeliveryAreaCustomer, typConnection)
                End If

                blnSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

                If Not blnSuccess Then clsCommonFunctions.DebugWriteline(typConnection.dbcConnector.GetErrorException.ToString) 'It is without throwing a message for future review
                ' A new row takes the connector's Identity, so the entity gains its key and its ID
                ' goes into the keep list, which stops the delete below from removing it.
                If typPostCodeToDeliveryAreaCustomer.ID = 0 Then typPostCodeToDeliveryAreaCustomer.ID = typConnection.dbcConnector.Identity

                strIDs = strIDs & ", " & typPostCodeToDeliveryAreaCustomer.ID

                ' The loop stops at the first failed statement. blnSuccess then stays False, which
                ' skips the delete and, when this method owns the transaction, rolls everything
                ' back.
                If Not blnSuccess Then Exit For
            Next
            'Delete removed
            strSQL = " DELETE from [PostCodeToDeliveryAreaCustomer] WHERE "

            ' A zero lByCustomerID limits the delete to this parent's rows. A non-zero value
            ' limits it to that customer's rows across all parents. For example, parent 4 with IDs
            ' 12 and 15 gives "PostCodeToDeliveryAreaID = 4 AND ID NOT IN (0, 12, 15)".
            If lByCustomerID = 0 Then
                strSQL = strSQL & " PostCodeToDeliveryAreaID = " & typPostCodeToDeliveryArea.ID
            Else
                strSQL = strSQL & " CustomerID = " & lByCustomerID
            End If

            strSQL = strSQL & " AND ID NOT IN (" & strIDs & ")"

            If blnSuccess Then blnSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

            If Not bWithinTransaction Then
                If blnSuccess Then blnSuccess = typConnection.dbcConnector.CommitTransaction()
                If Not blnSuccess Then typConnection.dbcConnector.RollbackTransaction()
            End If

            Return blnSuccess

        Catch ex As Exception
            If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

#Region "Inserting Functions"

    ''' <summary>
    ''' Stores one new row in its own transaction. The same commit-or-rollback rule applies as in
    ''' UpdatePostCodeToDeliveryAreaCustomer.
    ''' </summary>
    Public Shared Function InsertPostCodeToDeliveryAreaCustomer(ByVal typPostCodeToDeliveryAreaCustomer As LANTAVIA.Entities.cls_PostCodeToDeliveryAreaCustomer, ByVal typConnection As IConnectionVars) As Boolean
        Dim strSQL As String = ""
        Dim bIsInserted As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Insert_PostCodeToDeliveryAreaCustomer(typPostCodeToDeliveryAreaCustomer, typConnection)
            bIsInserted = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bIsInserted Then
                bIsInserted = typConnection.dbcConnector.CommitTransaction
            End If
            If Not bIsInserted Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The stored error is cleared after it has been reported, so a later call that
                ' reads GetErrorException does not pick up this failure.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsInserted
    End Function

#End Region

#Region "Query String Functions"

    ''' <summary>
    ''' Builds the INSERT from the entity's key fields. The current user's ID goes into both
    ''' CreatedByID and UpdatedByID. DateCreated and DateUpdated are not listed, so they take
    ''' whatever the table supplies.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PostCodeToDeliveryAreaCustomer(ByVal typPostCodeToDeliveryAreaCustomer As LANTAVIA.Entities.cls_PostCodeToDeliveryAreaCustomer, _
                       ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typPostCodeToDeliveryAreaCustomer
                strSQL = " INSERT INTO [PostCodeToDeliveryAreaCustomer] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [PostCodeToDeliveryAreaID] "
                strSQL = strSQL & ", [CustomerID] "
                strSQL = strSQL & ", [PickupDeliveryAreaID] "
                strSQL = strSQL & ", [CreatedByID] "
                strSQL = strSQL & ", [UpdatedByID] "
                strSQL = strSQL & ", [CustomerGroupID] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  " & .PostCodeToDeliveryAreaID
                strSQL = strSQL & ", " & .CustomerID
                strSQL = strSQL & ", " & .PickupDeliveryAreaID
                strSQL = strSQL & ", " & typConnection.chlHandler.UserID
                strSQL = strSQL & ", " & typConnection.chlHandler.UserID
                strSQL = strSQL & ", " & .CustomerGroupID
                strSQL = strSQL & " ) "
            End With
        Catch ex As Exception
            ' On failure this returns a call to the LogCriticalError procedure with the method
            ' name, in place of an empty string, so a caller that executes the result still runs a
            ' statement.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Sets the four key columns by ID. DateUpdated comes from the server's GetDate() and
    ''' UpdatedByID from the current user, while CreatedByID and DateCreated are left alone.
    ''' </summary>
    Public Shared Function GetSQL_Update_PostCodeToDeliveryAreaCustomer(ByVal typPostCodeToDeliveryAreaCustomer As LANTAVIA.Entities.cls_PostCodeToDeliveryAreaCustomer, _
                     ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typPostCodeToDeliveryAreaCustomer
                strSQL = " UPDATE [PostCodeToDeliveryAreaCustomer] "
                strSQL = strSQL & " SET "
                strSQL = strSQL & "  [PostCodeToDeliveryAreaID] = " & .PostCodeToDeliveryAreaID
                strSQL = strSQL & ", [CustomerID] = " & .CustomerID
                strSQL = strSQL & ", [PickupDeliveryAreaID] = " & .PickupDeliveryAreaID
                strSQL = strSQL & ", [DateUpdated] = GetDate() "
                strSQL = strSQL & ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                strSQL = strSQL & ", [CustomerGroupID] = " & .CustomerGroupID
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [ID] "
                strSQL = strSQL & " = "
                strSQL = strSQL & .ID
                ' The row is only written when postcode, customer, area or group differs.
                strSQL = strSQL & " AND (PostCodeToDeliveryAreaID <> " & .PostCodeToDeliveryAreaID
                strSQL = strSQL & " OR CustomerID <> " & .CustomerID
                strSQL = strSQL & " OR CustomerGroupID <> " & .CustomerGroupID
                strSQL = strSQL & " OR PickupDeliveryAreaID <> " & .PickupDeliveryAreaID & ")"
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Removes a single row by its ID only. The row's other fields play no part.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PostCodeToDeliveryAreaCustomer(ByVal typPostCodeToDeliveryAreaCustomer As LANTAVIA.Entities.cls_PostCodeToDeliveryAreaCustomer, _
                     ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [PostCodeToDeliveryAreaCustomer] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] = " & typPostCodeToDeliveryAreaCustomer.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' All joins are LEFT JOINs, so a row with no customer, group or area still comes back, with
    ''' NULLs in those columns, which Populate skips. DFTAREA is the default area of the parent
    ''' postcode record, reached through PDA.
    ''' </summary>
    Public Shared Function GetSQL_PostCodeToDeliveryAreaCustomer(ByVal typConnection As IConnectionVars, Optional sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL = strSQL & "  PCC.[ID] "
            strSQL = strSQL & ", PCC.[PostCodeToDeliveryAreaID] "
            strSQL = strSQL & ", PCC.[CustomerID] "
            strSQL = strSQL & ", PCC.[PickupDeliveryAreaID] "
            strSQL = strSQL & ", PCC.[DateCreated] "
            strSQL = strSQL & ", PCC.[CreatedByID] "
            strSQL = strSQL & ", PCC.[DateUpdated] "
            strSQL = strSQL & ", PCC.[UpdatedByID] "
            strSQL = strSQL & ", PCC.[CustomerGroupID] "
            strSQL = strSQL & ", CUS.DebtorNo as CustomerCode "
            strSQL = strSQL & ", CUS.DebtorName as CustomerName "
            strSQL = strSQL & ", P_CustomerGroup.Code as CustomerGroupCode "
            strSQL = strSQL & ", P_CustomerGroup.Description as CustomerGroupDesc "
            strSQL = strSQL & ", AREA.Code as AreaCode "
            strSQL = strSQL & ", AREA.Description as AreaDescription "
            strSQL = strSQL & ", PDA.Active "
            strSQL = strSQL & ", PDA.Suburb "
            strSQL = strSQL & ", PDA.PostCode "
            strSQL = strSQL & ", DFTAREA.Code as DefaultAreaCode "
            strSQL = strSQL & ", DFTAREA.Description as DefaultAreaDescription "
            strSQL = strSQL & " FROM [PostCodeToDeliveryAreaCustomer] as PCC "
            strSQL = strSQL & " LEFT JOIN Debtor CUS on CUS.ID = PCC.CustomerID "
            strSQL = strSQL & " LEFT JOIN PickupDeliveryArea AREA ON AREA.ID = PCC.PickupDeliveryAreaID "
            strSQL = strSQL & " LEFT JOIN PostCodeToDeliveryArea PDA ON PDA.ID = PCC.PostCodeToDeliveryAreaID "
            strSQL = strSQL & " LEFT JOIN PickupDeliveryArea DFTAREA ON DFTAREA.ID = PDA.PickupDeliveryAreaID "
            strSQL = strSQL & " LEFT JOIN Param P_CustomerGroup ON P_CustomerGroup.ID = PCC.CustomerGroupID "
            ' sCondition is appended as it stands after the joins. It must therefore carry its own
            ' WHERE or ORDER BY keyword and use the PCC alias for this table's columns.
            strSQL = strSQL & sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

#End Region

#Region "Get PostCodeToDeliveryAreaCustomer"

    ''' <summary>
    ''' Wraps the ID in a search clause for the String overload. For example, ID 42 gives " WHERE
    ''' PCC.[ID] = 42". When no row matches, the blank entity from Populate comes back.
    ''' </summary>
    Public Shared Function GetPostCodeToDeliveryAreaCustomer(ByVal lPostCodeToDeliveryAreaCustomerID As Long, _
                        ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_PostCodeToDeliveryAreaCustomer
        Dim typPostCodeToDeliveryAreaCustomer As New LANTAVIA.Entities.cls_PostCodeToDeliveryAreaCustomer
        Try
            typPostCodeToDeliveryAreaCustomer = GetPostCodeToDeliveryAreaCustomer(" WHERE PCC.[ID] = " & lPostCodeToDeliveryAreaCustomerID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPostCodeToDeliveryAreaCustomer
    End Function

    ''' <summary>
    ''' Only the first row of the result is mapped, so a clause that matches several rows returns
    ''' the first one the database gives back.
    ''' </summary>
    Public Shared Function GetPostCodeToDeliveryAreaCustomer(ByVal sSearchClause As String, _
                        ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_PostCodeToDeliveryAreaCustomer
        Dim typPostCodeToDeliveryAreaCustomer As New LANTAVIA.Entities.cls_PostCodeToDeliveryAreaCustomer
        Dim dtsDataset As DataSet
        Dim strSQL As String = ""
        Try
            strSQL = GetSQL_PostCodeToDeliveryAreaCustomer(typConnection, sSearchClause)
            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
            typPostCodeToDeliveryAreaCustomer = Populate_PostCodeToDeliveryAreaCustomer(dtsDataset, typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPostCodeToDeliveryAreaCustomer
    End Function

    ''' <summary>
    ''' Returns every matching row with all joined columns, including the customer group code and
    ''' description that Populate does not read. On failure the new empty DataView is returned.
    ''' </summary>
    Public Shared Function GetPostCodeToDeliveryAreaCustomer_Dataview(ByVal sSearchClause As String, _
                    ByVal typConnection As IConnectionVars) As DataView
        Dim dtvPostCodeToDeliveryAreaCustomerList As New DataView
        Dim strSQL As String = ""
        Try
            strSQL = GetSQL_PostCodeToDeliveryAreaCustomer(typConnection, sSearchClause)
            dtvPostCodeToDeliveryAreaCustomerList = typConnection.dbcConnector.GetDataView(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvPostCodeToDeliveryAreaCustomerList
    End Function

#End Region

End Class
