Imports System.Reflection
Imports LANTAVIA.Enums

''' <summary>
''' Class for accessing and modifying data for the [TMS_ConsignmentDeliveryRun] database table
''' </summary>
Public Class clsConsignmentDeliveryRun

#Region "Standard Functions generated for each table - DO NOT MODIFY"

    ''' <summary>Uses a provided dataset to populate a list of [TMS_ConsignmentDeliveryRun] objects.</summary>
    ''' <param name="dtsDataset">The dataset containing the relevent [TMS_ConsignmentDeliveryRun] records</param>
    ''' <param name="typConnection">A valid connection structure</param>
    ''' <returns>A list of populated [TMS_ConsignmentDeliveryRun] objects</returns>
    Public Shared Function Populate_TMS_ConsignmentDeliveryRunList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_TMS_ConsignmentDeliveryRun)

        ' The list comes back empty in two cases: the dataset has no rows, or it could not be
        ' read. Only the unreadable case is logged, so the count alone cannot tell the two apart.
        Dim lstReturnList As New List(Of LANTAVIA.Entities.cls_TMS_ConsignmentDeliveryRun)
        Dim eIsEmpty As TrueFalseErrorType

        Try
            eIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If eIsEmpty <> TrueFalseErrorType.Error Then
                If eIsEmpty = TrueFalseErrorType.False Then
                    ' Only the first table of the dataset is read. Each row must have columns
                    ' named ID, ConsignmentID, DeliveryRunID, IsPickup and Sequence. A missing
                    ' column throws, the error is logged, and only the rows read before it are
                    ' returned.
                    For Each objDataRow As DataRow In dtsDataset.Tables(0).Rows
                        'Populate a [TMS_ConsignmentDeliveryRun] object from the current data row and add the object to the return list
                        lstReturnList.Add(New LANTAVIA.Entities.cls_TMS_ConsignmentDeliveryRun With {
                                            .ID = objDataRow("ID"),
                                            .ConsignmentID = objDataRow("ConsignmentID"),
                                            .DeliveryRunID = objDataRow("DeliveryRunID"),
                                            .IsPickup = objDataRow("IsPickup"),
                                            .Sequence = objDataRow("Sequence")
})
                    Next
                End If
            Else
                'An error occurred, write to the error log
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            'Write the error to the log and display to the user
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        'Return the populated list to the user
        Return lstReturnList

    End Function

    ''' <summary>Update the database record for the passed [TMS_ConsignmentDeliveryRun] object.</summary>
    ''' <param name="typTMS_ConsignmentDeliveryRun">A [TMS_ConsignmentDeliveryRun] object</param>
    ''' <param name="typConnection">A valid connection structure</param>
    ''' <returns>True if the update was successful</returns>
    Public Shared Function UpdateTMS_ConsignmentDeliveryRun(ByVal typTMS_ConsignmentDeliveryRun As LANTAVIA.Entities.cls_TMS_ConsignmentDeliveryRun, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False
        Dim sSQLString As String

        Try
            'Begin the transaction
            typConnection.dbcConnector.BeginTransaction()

            'Get the SQL to update the [TMS_ConsignmentDeliveryRun] database table
            sSQLString = GetSQL_Update_TMS_ConsignmentDeliveryRun(typTMS_ConsignmentDeliveryRun, typConnection)

            'Execute the sql, if we were successful then commit the transaction
            bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQLString)
            ' The commit is attempted only after the statement succeeds. A failed commit also
            ' counts as failure, so the rollback below runs in that case too.
            If bReturnValue Then
                bReturnValue = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bReturnValue Then
                'Something went wrong, undo the transaction and write the error to the log
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            'Undo the transaction, write the error to the log and display to the user
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bReturnValue

    End Function

    ''' <summary>Insert the database record for the passed [TMS_ConsignmentDeliveryRun] object.</summary>
    ''' <param name="typTMS_ConsignmentDeliveryRun">A [TMS_ConsignmentDeliveryRun] object</param>
    ''' <param name="typConnection">A valid connection structure</param>
    ''' <returns>True if the Insert was successful</returns>
    Public Shared Function InsertTMS_ConsignmentDeliveryRun(ByVal typTMS_ConsignmentDeliveryRun As LANTAVIA.Entities.cls_TMS_ConsignmentDeliveryRun, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False
        Dim sSQLString As String

        Try
            'Begin the transaction
            typConnection.dbcConnector.BeginTransaction()

            'Get the SQL to insert into the [TMS_ConsignmentDeliveryRun] database table
            sSQLString = GetSQL_Insert_TMS_ConsignmentDeliveryRun(typTMS_ConsignmentDeliveryRun, typConnection)

            'Execute the sql, if we were successful then commit the transaction
            bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQLString)
            If bReturnValue Then
                bReturnValue = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bReturnValue Then
                'Something went wrong, undo the transaction and write the error to the log
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' The connector's stored error is cleared once it is logged, so a later call to
                ' GetErrorException will not return this failure.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            'Undo the transaction, write the error to the log and display to the user
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bReturnValue

    End Function

    ''' <summary>Return the SQL required to Insert a database record for the passed [TMS_ConsignmentDeliveryRun] object.</summary>
    ''' <param name="typTMS_ConsignmentDeliveryRun">A [TMS_ConsignmentDeliveryRun] object</param>
    ''' <param name="typConnection">A valid connection structure</param>
    ''' <returns>A string containing the SQL required to Insert the [TMS_ConsignmentDeliveryRun] record</returns>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentDeliveryRun(ByVal typTMS_ConsignmentDeliveryRun As LANTAVIA.Entities.cls_TMS_ConsignmentDeliveryRun, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sReturnValue As String = ""

        Try
            With typTMS_ConsignmentDeliveryRun
                ' [ID] is not in the column list, so the database has to supply it. Values are
                ' concatenated unquoted, so each field must render as a bare SQL literal.
                sReturnValue = " INSERT INTO [TMS_ConsignmentDeliveryRun] "
                sReturnValue &= " ( "
                sReturnValue &= "  [ConsignmentID] "
                sReturnValue &= ", [DeliveryRunID] "
                sReturnValue &= ", [IsPickup] "
                sReturnValue &= ", [Sequence] "
                sReturnValue &= " ) "
                sReturnValue &= " VALUES "
                sReturnValue &= " ( "
                sReturnValue &= "  " & .ConsignmentID
                sReturnValue &= ", " & .DeliveryRunID
                sReturnValue &= ", " & .IsPickup
                sReturnValue &= ", " & .Sequence
                sReturnValue &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets a call to LogCriticalError instead of a statement.
            ' Executing the returned string then runs that procedure rather than a half-built
            ' INSERT.
            sReturnValue = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sReturnValue

    End Function

    ''' <summary>Return the SQL required to update a database record for the passed [TMS_ConsignmentDeliveryRun] object.</summary>
    ''' <param name="typTMS_ConsignmentDeliveryRun">A [TMS_ConsignmentDeliveryRun] object</param>
    ''' <param name="typConnection">A valid connection structure</param>
    ''' <returns>A string containing the SQL required to update the [TMS_ConsignmentDeliveryRun] record</returns>
    Public Shared Function GetSQL_Update_TMS_ConsignmentDeliveryRun(ByVal typTMS_ConsignmentDeliveryRun As LANTAVIA.Entities.cls_TMS_ConsignmentDeliveryRun, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sReturnValue As String = ""

        Try
            With typTMS_ConsignmentDeliveryRun
                sReturnValue = " UPDATE [TMS_ConsignmentDeliveryRun] "
                sReturnValue &= " SET "
                sReturnValue &= " [ConsignmentID] = " & .ConsignmentID
                sReturnValue &= ", [DeliveryRunID] = " & .DeliveryRunID
                sReturnValue &= ", [IsPickup] = " & .IsPickup
                sReturnValue &= ", [Sequence] = " & .Sequence
                sReturnValue &= " WHERE "
                ' The row is matched on [ID] alone, so the object's ID must be set. All four other
                ' columns are overwritten from the object.
                sReturnValue &= " [ID] = " & .ID
            End With
        Catch ex As Exception
            ' As with the insert, a failure returns a LogCriticalError call in place of the
            ' UPDATE.
            sReturnValue = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sReturnValue

    End Function

    ''' <summary>Return the SQL required to Delete a database record for the passed [TMS_ConsignmentDeliveryRun] object.</summary>
    ''' <param name="typTMS_ConsignmentDeliveryRun">A [TMS_ConsignmentDeliveryRun] object</param>
    ''' <param name="typConnection">A valid connection structure</param>
    ''' <returns>A string containing the SQL required to Delete the [TMS_ConsignmentDeliveryRun] record</returns>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentDeliveryRun(ByVal typTMS_ConsignmentDeliveryRun As LANTAVIA.Entities.cls_TMS_ConsignmentDeliveryRun, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sReturnValue As String

        Try
            sReturnValue = " DELETE [TMS_ConsignmentDeliveryRun] "
            sReturnValue &= " WHERE "
            sReturnValue &= " [ID] = " & typTMS_ConsignmentDeliveryRun.ID
        Catch ex As Exception
            sReturnValue = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sReturnValue

    End Function

    ''' <summary>Returns the SQL required to select all relevent records from the [TMS_ConsignmentDeliveryRun] table, defaulting to all records.</summary>
    ''' <param name="typConnection">A valid connection structure</param>
    ''' <param name="sCondition">A string containing the conditional or sort clauses of the SQL</param>
    ''' <returns>A string containing the required SQL select statement</returns>
    Public Shared Function GetSQL_TMS_ConsignmentDeliveryRun(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        'Returns SQL for the [TMS_ConsignmentDeliveryRun] table based on the passed condition string (or blank to return all [TMS_ConsignmentDeliveryRun] records).
        Dim sReturnString As String

        Try
            sReturnString = " SELECT "
            sReturnString &= "  [ID] "
            sReturnString &= ", [ConsignmentID] "
            sReturnString &= ", [DeliveryRunID] "
            sReturnString &= ", [IsPickup] "
            sReturnString &= ", [Sequence] "
            sReturnString &= " FROM [TMS_ConsignmentDeliveryRun] "
            ' sCondition is appended verbatim after "FROM [TMS_ConsignmentDeliveryRun] ", which
            ' already ends in a space. Pass the whole clause, e.g. " WHERE [ConsignmentID] = 500
            ' ORDER BY [Sequence]". An empty string selects every row.
            sReturnString &= sCondition
        Catch ex As Exception
            sReturnString = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sReturnString

    End Function

    ''' <summary>Returns a [TMS_ConsignmentDeliveryRun] object populated with the provided lTMS_ConsignmentDeliveryRunID ID.</summary>
    ''' <param name="lTMS_ConsignmentDeliveryRunID">The requested [TMS_ConsignmentDeliveryRun] Code</param>
    ''' <param name="typConnection">A valid connection structure</param>
    ''' <returns>A populated [TMS_ConsignmentDeliveryRun] object</returns>
    Public Shared Function GetTMS_ConsignmentDeliveryRun(ByVal lTMS_ConsignmentDeliveryRunID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_ConsignmentDeliveryRun

        Dim objReturn As New LANTAVIA.Entities.cls_TMS_ConsignmentDeliveryRun

        ' An ID of 42 becomes " WHERE [ID] = 42" and is passed to the search-clause overload. An
        ' ID with no matching row gives a blank object.
        Try
            'Get an populated [TMS_ConsignmentDeliveryRun] object based on the passed ID
            objReturn = GetTMS_ConsignmentDeliveryRun(" WHERE [ID] = " & lTMS_ConsignmentDeliveryRunID, typConnection)
        Catch ex As Exception
            'Write the error to the log and display to the user
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return objReturn

    End Function

    ''' <summary>Returns the first populated [TMS_ConsignmentDeliveryRun] object based on the search clause provided.</summary>
    ''' <param name="sSearchClause">A valid conditional select string</param>
    ''' <param name="typConnection">A valid connection structure</param>
    ''' <returns>A populated [TMS_ConsignmentDeliveryRun] object</returns>
    Public Shared Function GetTMS_ConsignmentDeliveryRun(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_ConsignmentDeliveryRun

        Dim sSQL As String
        Dim lstTMS_ConsignmentDeliveryRun As List(Of LANTAVIA.Entities.cls_TMS_ConsignmentDeliveryRun)

        ' Only the first row is kept. Unless the clause has an ORDER BY, SQL does not fix which
        ' matching row comes first.
        Try
            'Get the required SQL
            sSQL = GetSQL_TMS_ConsignmentDeliveryRun(typConnection, sSearchClause)

            'Populate a list
            lstTMS_ConsignmentDeliveryRun = Populate_TMS_ConsignmentDeliveryRunList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)


            'If the list has a member, return that member
            If lstTMS_ConsignmentDeliveryRun.Count > 0 Then Return lstTMS_ConsignmentDeliveryRun(0)
            'Else return a blank object
            Return New LANTAVIA.Entities.cls_TMS_ConsignmentDeliveryRun
        Catch ex As Exception
            'Write the error to the log and display to the user
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return New LANTAVIA.Entities.cls_TMS_ConsignmentDeliveryRun
        End Try

    End Function

    ''' <summary>Returns a list of [TMS_ConsignmentDeliveryRun] objects based on the search clause provided.</summary>
    ''' <param name="sSearchClause">A valid conditional select string</param>
    ''' <param name="typConnection">A valid connection structure</param>
    ''' <returns>A list of populated [TMS_ConsignmentDeliveryRun] objects</returns>
    Public Shared Function GetTMS_ConsignmentDeliveryRunList(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_TMS_ConsignmentDeliveryRun)

        Dim sSQL As String
        ' The list starts empty, so an exception returns an empty list.
        Dim lstTMS_ConsignmentDeliveryRun As New List(Of LANTAVIA.Entities.cls_TMS_ConsignmentDeliveryRun)

        Try
            'Get the required SQL
            sSQL = GetSQL_TMS_ConsignmentDeliveryRun(typConnection, sSearchClause)

            'Populate a list and return it
            lstTMS_ConsignmentDeliveryRun = Populate_TMS_ConsignmentDeliveryRunList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            'Write the error to the log and display to the user
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return lstTMS_ConsignmentDeliveryRun

    End Function

#End Region

#Region "User defined functions - modifications from here on are OK"

    ''' <summary>
    ''' Rebuilds the TMS_ConsignmentDeliveryRun rows for one consignment. Pickup rows (IsPickup 1)
    ''' come from the sender and delivery rows (IsPickup 0) from the receiver. Sequence records
    ''' where the match came from: 1 is the chosen person's own run, 2 the area, 3 the suburb and
    ''' postcode. A run matched by more than one source gets one row per source.
    ''' </summary>
    Public Shared Function SaveConsignmentDeliveryRuns(ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Try
            ' When this client preference is anything other than Yes, True is returned and the
            ' table is not touched, so any existing rows for the consignment stay as they are.
            If clsClientPreferences.GetClientPrefDefaultID("USE_MULTIPLE_DELIVERY_RUNS", typConnection) <> clsYesNoVar.Yes(typConnection) Then Return True

            ' Deleting first means each save replaces the consignment's rows rather than adding to
            ' them. The statements are separated by vbCrLf and sent as one batch.
            Dim mDelSQL As String = "DELETE FROM TMS_ConsignmentDeliveryRun WHERE ConsignmentID = " & typConsignment.ID & vbCrLf

            ' The person's own run is added only when a sender record is chosen. Rows with
            ' DeliveryRunID 0, or whose run is inactive, are skipped.
            If typConsignment.SenderID > 0 Then
                'Add the runs for the sender person
                mDelSQL &= " INSERT INTO TMS_ConsignmentDeliveryRun(ConsignmentID, DeliveryRunID, IsPickup, Sequence) "
                ' For consignment 500 and sender 12 this gives "SELECT 500,
                ' SenderReceiver.DeliveryRunID, 1 AS IsPickup, 1 ... WHERE SenderReceiver.ID =
                ' 12".
                mDelSQL &= " SELECT " & typConsignment.ID & ", SenderReceiver.DeliveryRunID, 1 AS IsPickup, 1"
                mDelSQL &= " FROM SenderReceiver "
                mDelSQL &= " INNER JOIN DeliveryRun ON DeliveryRun.ID = SenderReceiver.DeliveryRunID "
                mDelSQL &= " WHERE SenderReceiver.ID = " & typConsignment.SenderID & vbCrLf
                mDelSQL &= " AND SenderReceiver.DeliveryRunID > 0 AND DeliveryRun.Active = " & 1 & vbCrLf
            End If

            'Add the runs for the senders area (do this even if there is no senderID for a person - we still want the area runs to show even if a specific person has not been selected
            mDelSQL &= " INSERT INTO TMS_ConsignmentDeliveryRun(ConsignmentID, DeliveryRunID, IsPickup, Sequence) "
            mDelSQL &= " SELECT " & typConsignment.ID & ", DeliveryRunArea.DeliveryRunID, 1 AS IsPickup, 2"
            mDelSQL &= " FROM DeliveryRunArea "
            mDelSQL &= " INNER JOIN DeliveryRun ON DeliveryRun.ID = DeliveryRunArea.DeliveryRunID "
            mDelSQL &= " WHERE DeliveryRunArea.PickupDeliveryAreaID = " & typConsignment.SenderAreaID & " AND DeliveryRun.Active = " & 1 & vbCrLf

            'Add the runs for the senders postcode (do this even if there is no senderID for a person - we still want the area runs to show even if a specific person has not been selected
            mDelSQL &= " INSERT INTO TMS_ConsignmentDeliveryRun(ConsignmentID, DeliveryRunID, IsPickup, Sequence) "
            mDelSQL &= " SELECT " & typConsignment.ID & ", DeliveryRunPostCode.DeliveryRunID, 1 AS IsPickup, 3"
            mDelSQL &= " FROM DeliveryRunPostCode "
            mDelSQL &= " INNER JOIN DeliveryRun ON DeliveryRun.ID = DeliveryRunPostCode.DeliveryRunID "
            ' Suburb and postcode are text, so they go through Str2SQL, and both must match for a
            ' row to be added. The numeric IDs elsewhere are concatenated directly.
            mDelSQL &= " WHERE DeliveryRunPostCode.Suburb = " & typConnection.dbcConnector.Str2SQL(typConsignment.SenderAddress.Suburb) & " AND DeliveryRunPostCode.PostCode = " & typConnection.dbcConnector.Str2SQL(typConsignment.SenderAddress.Postcode) & vbCrLf
            mDelSQL &= " AND DeliveryRun.Active = " & 1 & vbCrLf
            ' Nothing here begins, commits or rolls back a transaction. The caller owns it,
            ' including undoing the DELETE if a later batch fails or an exception is caught.
            Dim bResult = typConnection.dbcConnector.ExecTransaction(mDelSQL)
            ' If the sender batch fails, the receiver batch never runs and False is returned.
            If Not bResult Then Return bResult

            ' The string is reset so the sender batch, including its DELETE, is not executed a
            ' second time.
            mDelSQL = ""
            ' Same three sources as the sender side, written with IsPickup 0.
            If typConsignment.ReceiverID > 0 Then
                'Add the runs for the receiver person
                mDelSQL &= " INSERT INTO TMS_ConsignmentDeliveryRun(ConsignmentID, DeliveryRunID, IsPickup, Sequence) "
                mDelSQL &= " SELECT " & typConsignment.ID & ", SenderReceiver.DeliveryRunID, 0 AS IsPickup, 1"
                mDelSQL &= " FROM SenderReceiver "
                mDelSQL &= " INNER JOIN DeliveryRun ON DeliveryRun.ID = SenderReceiver.DeliveryRunID "
                mDelSQL &= " WHERE SenderReceiver.ID = " & typConsignment.ReceiverID & vbCrLf
                mDelSQL &= " AND SenderReceiver.DeliveryRunID > 0 AND DeliveryRun.Active = " & 1 & vbCrLf
            End If

            'Add the runs for the receivers area (do this even if there is no receiverID for a person - we still want the area runs to show even if a specific person has not been selected
            mDelSQL &= " INSERT INTO TMS_ConsignmentDeliveryRun(ConsignmentID, DeliveryRunID, IsPickup, Sequence) "
            mDelSQL &= " SELECT " & typConsignment.ID & ", DeliveryRunArea.DeliveryRunID, 0 AS IsPickup, 2"
            mDelSQL &= " FROM DeliveryRunArea "
            mDelSQL &= " INNER JOIN DeliveryRun ON DeliveryRun.ID = DeliveryRunArea.DeliveryRunID "
            mDelSQL &= " WHERE DeliveryRunArea.PickupDeliveryAreaID = " & typConsignment.ReceiverAreaID & " AND DeliveryRun.Active = " & 1 & vbCrLf

            'Add the runs for the receivers postcode (do this even if there is no receiverID for a person - we still want the area runs to show even if a specific person has not been selected
            mDelSQL &= " INSERT INTO TMS_ConsignmentDeliveryRun(ConsignmentID, DeliveryRunID, IsPickup, Sequence) "
            mDelSQL &= " SELECT " & typConsignment.ID & ", DeliveryRunPostCode.DeliveryRunID, 0 AS IsPickup, 3"
            mDelSQL &= " FROM DeliveryRunPostCode "
            mDelSQL &= " INNER JOIN DeliveryRun ON DeliveryRun.ID = DeliveryRunPostCode.DeliveryRunID "
            mDelSQL &= " WHERE Suburb = " & typConnection.dbcConnector.Str2SQL(typConsignment.ReceiverAddress.Suburb) & " AND PostCode = " & typConnection.dbcConnector.Str2SQL(typConsignment.ReceiverAddress.Postcode) & vbCrLf
            mDelSQL &= " AND DeliveryRun.Active = " & 1 & vbCrLf
            bResult = typConnection.dbcConnector.ExecTransaction(mDelSQL)

            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try

    End Function

#End Region


End Class
