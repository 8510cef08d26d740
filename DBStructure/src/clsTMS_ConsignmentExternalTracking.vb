' Maps rows of the TMS_ConsignmentExternalTracking table to cls_TMS_ConsignmentExternalTracking
' objects and back, through shared functions that build SQL text and run it over the connector
' held by an IConnectionVars. The GetSQL_ builders only return statements. Insert and Update take
' their builder's statement through a begin, execute and commit sequence, while the read functions
' pass the output of GetSQL_TMS_ConsignmentExternalTracking to GetDataSet and then to
' Populate_TMS_ConsignmentExternalTrackingList. Each function catches exceptions, passes them to
' chlHandler.Err_Handler and returns a fallback value: an empty list, False, a new empty object,
' or, for builders, a statement that runs LogCriticalError. For the read functions, a failure
' therefore looks the same to the caller as an empty result.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

''' <summary>
''' Contain all the functions to manage the TMS_ConsignmentExternalTracking 
''' </summary>
Public Class clsTMS_ConsignmentExternalTracking

#Region "Populate"

    ''' <summary>
    ''' Populate a list of cls_TMS_ConsignmentExternalTracking from DB
    ''' </summary>
    ''' <param name="dtsDataset"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="iRow"></param>
    ''' <returns></returns>
    Public Shared Function Populate_TMS_ConsignmentExternalTrackingList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_TMS_ConsignmentExternalTracking)

        ' The list is created before the Try and never reassigned, so the caller always gets a
        ' list back. It is empty on a DB error, an empty dataset or an early exception, and partly
        ' filled if an exception occurs mid-loop.
        Dim lstTMS_ConsignmentExternalTracking As New List(Of cls_TMS_ConsignmentExternalTracking)

        Try

            ' Retrieve the record from the DB
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' DatasetIsEmpty has three outcomes. ErrorOccured reports the connector's stored
                ' exception, and Exit Try skips to the return with the list still empty. The True
                ' (empty) outcome has no case and also ends with an empty list.
                Case TrueFalseErrorType.ErrorOccured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Exit Try
                Case TrueFalseErrorType.False

                    ' Return the list of record
                    For Each rwRow As DataRow In dtsDataset.Tables(0).Rows
                        ' A new object is made for each row, so list entries never share state,
                        ' and they keep the row order of Tables(0).
                        Dim TMS_ConsignmentExternalTracking As New cls_TMS_ConsignmentExternalTracking

                        ' ID, ConsignmentID and MilestoneDate are assigned without a DBNull check
                        ' and rely on implicit conversion. A DBNull in any of them throws to the
                        ' Catch, which leaves only the rows already added.
                        TMS_ConsignmentExternalTracking.ID = rwRow("ID")
                        TMS_ConsignmentExternalTracking.ConsignmentID = rwRow("ConsignmentID")
                        ' Barcode and Status go through ToString, so a DBNull there becomes an
                        ' empty string instead of throwing.
                        TMS_ConsignmentExternalTracking.Barcode = rwRow("Barcode").ToString
                        TMS_ConsignmentExternalTracking.Status = rwRow("Status").ToString
                        TMS_ConsignmentExternalTracking.MilestoneDate = rwRow("MilestoneDate")

                        ' ETA is the only column checked for DBNull. When it is null, the property
                        ' keeps whatever value a new cls_TMS_ConsignmentExternalTracking starts
                        ' with.
                        If IsDBNull(rwRow("ETA")) = False Then
                            TMS_ConsignmentExternalTracking.ETA = rwRow("ETA")
                        End If

                        lstTMS_ConsignmentExternalTracking.Add(TMS_ConsignmentExternalTracking)

                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return lstTMS_ConsignmentExternalTracking

    End Function


#End Region

#Region "Update"

    ''' <summary>
    ''' Update record on to DB.
    ''' </summary>
    ''' <param name="typTMS_ConsignmentExternalTracking"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function UpdateTMS_ConsignmentExternalTracking(ByVal typTMS_ConsignmentExternalTracking As cls_TMS_ConsignmentExternalTracking, ByVal typConnection As IConnectionVars) As Boolean
        ' Starts False so that an exception thrown before ExecTransaction returns False.
        Dim blnUpdated As Boolean = False

        Try

            ' The statement is built after BeginTransaction. If the builder fails, it returns its
            ' LogCriticalError statement, and that text is what this transaction executes and
            ' commits.
            Dim strSQL As String = ""
            ' Begin the transaction
            typConnection.dbcConnector.BeginTransaction()

            ' Get the update statement
            strSQL = GetSQL_Update_TMS_ConsignmentExternalTracking(typTMS_ConsignmentExternalTracking, typConnection)

            ' Execute the transaction
            blnUpdated = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' The commit is attempted only if the statement ran, and its result replaces
            ' blnUpdated, so a failed commit also yields False.
            If blnUpdated Then
                blnUpdated = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Any failure at execute or commit ends here: the transaction is rolled back and the
            ' connector's last stored exception goes to Err_Handler.
            If blnUpdated = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            ' Rollback the transaction
            typConnection.dbcConnector.RollbackTransaction()
            ' An exception also rolls back the open transaction before reporting.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' True only when both execute and commit returned True.
        Return blnUpdated
    End Function


#End Region

#Region "Insert"

    ''' <summary>
    ''' Insert record into DB
    ''' </summary>
    ''' <param name="typTMS_ConsignmentExternalTracking"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function InsertTMS_ConsignmentExternalTracking(ByVal typTMS_ConsignmentExternalTracking As cls_TMS_ConsignmentExternalTracking, ByVal typConnection As IConnectionVars) As Boolean
        ' Follows the same begin, build, execute, commit sequence as
        ' UpdateTMS_ConsignmentExternalTracking.
        Dim blnAddNew As Boolean = False

        Try
            Dim strSQL As String = ""


            ' Begin the transaction
            typConnection.dbcConnector.BeginTransaction()

            ' Get the insert statement
            strSQL = GetSQL_Insert_TMS_ConsignmentExternalTracking(typTMS_ConsignmentExternalTracking, typConnection)

            ' Execute the SQL statement
            blnAddNew = typConnection.dbcConnector.ExecTransaction(strSQL)

            If blnAddNew Then
                blnAddNew = typConnection.dbcConnector.CommitTransaction()
            End If

            If blnAddNew = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' Unlike the update path, the connector's stored exception is cleared after
                ' reporting, so a later GetErrorException does not return this insert's error.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            ' Rollback the transaction
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' The ID column is left out of the statement and no new key is read back, so the object's
        ' ID is unchanged after an insert.
        Return blnAddNew

    End Function

    ''' <summary>
    ''' Get the SQL statement used to insert the ConsignmentExternalTracking into the DB
    ''' </summary>
    ''' <param name="typTMS_ConsignmentExternalTracking"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentExternalTracking(ByVal typTMS_ConsignmentExternalTracking As cls_TMS_ConsignmentExternalTracking, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try
            With typTMS_ConsignmentExternalTracking

                strSQL = " INSERT INTO [TMS_ConsignmentExternalTracking] "
                strSQL += " ( "

                ' The column list and the VALUES list must stay in the same order; a new column
                ' has to be added at the same position in both.
                strSQL += "  [ConsignmentID] "
                strSQL += ", [Barcode] "
                strSQL += ", [Status] "
                strSQL += ", [MilestoneDate] "
                strSQL += ", [ETA] "
                strSQL += " ) "

                strSQL += " VALUES "
                strSQL += " ( "

                ' ConsignmentID is concatenated unquoted as a number, while strings and dates go
                ' through Str2SQL and Date2SQL. For example, ConsignmentID 7 opens the values as "
                ' (   7, " followed by the Str2SQL output for Barcode.
                strSQL += "  " & .ConsignmentID
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Barcode)
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Status)
                strSQL += ", " & typConnection.dbcConnector.Date2SQL(.MilestoneDate)
                strSQL += ", " & typConnection.dbcConnector.Date2SQL(.ETA)
                strSQL += " ) "

            End With

        Catch ex As Exception
            ' On any exception, the returned text becomes an EXEC of LogCriticalError naming this
            ' method. A caller that executes the result then runs that procedure instead of the
            ' insert.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Get the SQL statement for the Update query, if an error occurs, an error logging statement is returned
    ''' </summary>
    ''' <param name="typTMS_ConsignmentExternalTracking"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetSQL_Update_TMS_ConsignmentExternalTracking(ByVal typTMS_ConsignmentExternalTracking As cls_TMS_ConsignmentExternalTracking, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try

            With typTMS_ConsignmentExternalTracking

                ' Every column except ID is written, so the object must already hold current
                ' values for fields the caller does not mean to change. With ID 42 and
                ' ConsignmentID 7, the text begins " UPDATE [TMS_ConsignmentExternalTracking]  SET
                ' [ConsignmentID] = 7" and ends " WHERE  [ID]  = 42".
                strSQL = " UPDATE [TMS_ConsignmentExternalTracking] "
                strSQL += " SET "

                strSQL += "  [ConsignmentID] = " & .ConsignmentID
                strSQL += ", [Barcode] = " & typConnection.dbcConnector.Str2SQL(.Barcode)
                strSQL += ", [Status] = " & typConnection.dbcConnector.Str2SQL(.Status)
                strSQL += ", [MilestoneDate] = " & typConnection.dbcConnector.Date2SQL(.MilestoneDate)
                strSQL += ", [ETA] = " & typConnection.dbcConnector.Date2SQL(.ETA)

                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                ' The row is matched on ID alone; an ID that matches no row gives a statement that
                ' changes nothing.
                strSQL &= .ID

            End With

        Catch ex As Exception
            ' As in the insert builder, a failure swaps the update text for the LogCriticalError
            ' call.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Get the SQL statement to update the ETA for a TMS_ConsignmentExternalTracking record.
    ''' </summary>
    ''' <param name="typTMS_ConsignmentExternalTracking"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetSQL_Update_TMS_ConsignmentExternalTracking_ETA(ByVal typTMS_ConsignmentExternalTracking As cls_TMS_ConsignmentExternalTracking, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try

            With typTMS_ConsignmentExternalTracking

                strSQL = " UPDATE [TMS_ConsignmentExternalTracking] "
                strSQL += " SET "

                ' Only ETA is written. The rows are located by ConsignmentID, Status and
                ' MilestoneDate instead of ID, the same three values
                ' DoesExist_TMS_ConsignmentExternalTracking checks, so every row sharing that
                ' combination gets the new ETA.
                strSQL += " [ETA] = " & typConnection.dbcConnector.Date2SQL(.ETA)

                strSQL += " WHERE "
                strSQL += " [ConsignmentID] = " & .ConsignmentID
                strSQL += " AND [Status] = " & typConnection.dbcConnector.Str2SQL(.Status)
                strSQL += " AND [MilestoneDate] = " & typConnection.dbcConnector.Date2SQL(.MilestoneDate)

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL

    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Get the SQL statement for the Delete query, if an error occurs, an error logging statement is returned
    ''' </summary>
    ''' <param name="typTMS_ConsignmentExternalTracking"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentExternalTracking(ByVal typTMS_ConsignmentExternalTracking As cls_TMS_ConsignmentExternalTracking, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try

            ' The statement is only built here; the caller executes it. ID 42 gives " DELETE
            ' [TMS_ConsignmentExternalTracking]  WHERE  [ID] = 42", and T-SQL accepts DELETE
            ' without FROM.
            strSQL = " DELETE [TMS_ConsignmentExternalTracking] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & typTMS_ConsignmentExternalTracking.ID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL
    End Function

#End Region

#Region "Get"

    ''' <summary>
    ''' Get the SQL statement for all the ConsignmentExternalTracking
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <param name="sCondition"></param>
    ''' <returns></returns>
    Public Shared Function GetSQL_TMS_ConsignmentExternalTracking(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try

            ' These column names must match the names Populate_TMS_ConsignmentExternalTrackingList
            ' reads from each row.
            strSQL = " SELECT "
            strSQL += "  [ID] "
            strSQL += ", [ConsignmentID] "
            strSQL += ", [Barcode] "
            strSQL += ", [Status] "
            strSQL += ", [MilestoneDate] "
            strSQL += ", [ETA] "
            strSQL += " FROM [TMS_ConsignmentExternalTracking] "
            ' sCondition is appended verbatim after FROM, so it must bring its own leading space
            ' and keyword, as in " WHERE [ID] = 5". The default empty string selects every row.
            strSQL = strSQL & sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Get a cls_TMS_ConsignmentExternalTracking by lTMS_ConsignmentExternalTrackingID
    ''' </summary>
    ''' <param name="lTMS_ConsignmentExternalTrackingID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetTMS_ConsignmentExternalTracking(ByVal lTMS_ConsignmentExternalTrackingID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentExternalTracking

        ' This object is replaced by the overload's result and is returned as is only if that call
        ' throws back here.
        Dim typTMS_ConsignmentExternalTracking As New cls_TMS_ConsignmentExternalTracking

        Try

            ' Passing a String picks the search-clause overload, so the Long ID is first turned
            ' into a WHERE clause.
            typTMS_ConsignmentExternalTracking = GetTMS_ConsignmentExternalTracking(" WHERE [ID] = " & lTMS_ConsignmentExternalTrackingID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typTMS_ConsignmentExternalTracking
    End Function

    ''' <summary>
    ''' Get a ConsignmentExternalTracking object using a search condition specified in the where clause
    ''' </summary>
    ''' <param name="sSearchClause"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetTMS_ConsignmentExternalTracking(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentExternalTracking

        ' Nothing remains the result only if an exception is caught before a row is picked.
        Dim typTMS_ConsignmentExternalTracking As cls_TMS_ConsignmentExternalTracking = Nothing
        Dim lstTMS_ConsignmentExternalTracking As New List(Of cls_TMS_ConsignmentExternalTracking)

        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_TMS_ConsignmentExternalTracking(typConnection, sSearchClause)
            lstTMS_ConsignmentExternalTracking = Populate_TMS_ConsignmentExternalTrackingList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

            ' No match returns a new empty object, not Nothing, so callers must inspect its fields
            ' to tell. Several matches return the first row in query order.
            If lstTMS_ConsignmentExternalTracking.Count > 0 Then typTMS_ConsignmentExternalTracking = lstTMS_ConsignmentExternalTracking.Item(0) Else typTMS_ConsignmentExternalTracking = New cls_TMS_ConsignmentExternalTracking

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typTMS_ConsignmentExternalTracking
    End Function

    ''' <summary>
    ''' Get a list of cls_TMS_ConsignmentExternalTracking for the search condition
    ''' </summary>
    ''' <param name="sSearchClause"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetTMS_ConsignmentExternalTrackingList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_ConsignmentExternalTracking)

        ' As in Populate_TMS_ConsignmentExternalTrackingList, the caller always receives a list,
        ' empty on failure.
        Dim lstTMS_ConsignmentExternalTracking As New List(Of cls_TMS_ConsignmentExternalTracking)

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_TMS_ConsignmentExternalTracking(typConnection, sSearchClause)
            lstTMS_ConsignmentExternalTracking = Populate_TMS_ConsignmentExternalTrackingList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return lstTMS_ConsignmentExternalTracking
    End Function

#End Region

#Region "Exist"

    ''' <summary>
    ''' Check if the TMS_ConsignmentExternalTracking already exists
    ''' </summary>
    ''' <param name="lConsignmentID"></param>
    ''' <param name="sStatus"></param>
    ''' <param name="dtMilestoneDate"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function DoesExist_TMS_ConsignmentExternalTracking(ByVal lConsignmentID As Long, ByVal sStatus As String, ByVal dtMilestoneDate As Date, ByVal typConnection As IConnectionVars) As Boolean

        Dim blnExist As Boolean = False

        Try

            Dim strSQL As String = ""
            Dim dtsRecord As DataSet

            ' get the matching record
            strSQL = GetSQL_TMS_ConsignmentExternalTracking(typConnection, $" WHERE [ConsignmentID] = {lConsignmentID} AND [Status] = {typConnection.dbcConnector.Str2SQL(sStatus)} AND [MILESTONEDATE] = {typConnection.dbcConnector.Date2SQL(dtMilestoneDate)}")
            ' The lookup needs an exact match on all three values: consignment, status text and
            ' milestone date as rendered by Date2SQL.
            dtsRecord = typConnection.dbcConnector.GetDataSet(strSQL)

            ' Check if a record were found
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRecord)
                ' A query error is logged and gives False, the same answer as no match.
                Case TrueFalseErrorType.ErrorOccured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                ' A non-empty dataset means at least one row has this combination; the row count
                ' is not checked.
                Case TrueFalseErrorType.False
                    ' the dataset is not empty, the record already exists
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' blnExist is never changed, so this line returns False, and it is reached only after an
        ' exception.
        Return blnExist

    End Function

    ''' <summary>
    ''' Check if there is a tracking record for the Consignment
    ''' </summary>
    ''' <param name="lConsignmentID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function DoesConsignmentHaveExternalTracking(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars) As Boolean

        Try
            Dim blnExist As Boolean

            Dim strSQL As String = ""
            ' TOP 1 is used because only presence matters; a single row is enough to make the
            ' dataset non-empty.
            strSQL = $"SELECT TOP 1 ID FROM TMS_ConsignmentExternalTracking WHERE ConsignmentID = {lConsignmentID}"

            Dim dtsRecord = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRecord)
                Case TrueFalseErrorType.ErrorOccured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                Case TrueFalseErrorType.False
                    blnExist = True
                Case TrueFalseErrorType.True
                    blnExist = False

            End Select

            ' True only for the non-empty outcome; errors and exceptions both return False.
            Return blnExist
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try

    End Function

#End Region

End Class
