Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports DBStructure.clsDefaults
Imports CommonLibrary
Imports CommonLibrary.LogSystem.LogSystem

Partial Public Class clsServerQueue
    Shared _typStockOrderDefaults As clsDefaultValueVar
#Region "Function Populate_ServerQueue - 2 Signatures"
    ''' <summary>
    ''' Always returns an object, never Nothing: an empty or unreadable dataset, or an iRow past
    ''' the last row, gives a new cls_ServerQueue with unset fields.
    ''' </summary>
    Public Shared Function Populate_ServerQueue(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_ServerQueue
        'Summary:   Uses a dataset and a row number within the dataset to fill the cls_ServerQueue variable which it returns.
        'Returns:   cls_ServerQueue
        Populate_ServerQueue = New cls_ServerQueue
        Try
            Dim tfetReturn As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case tfetReturn
                ' The numeric cases stand for TrueFalseErrorType.False and .True.
                Case 0 'False Dataset is not Empty.
                    Populate_ServerQueue = Populate_ServerQueue(dtsDataset.Tables(0).Rows(iRow), typConnection)
                Case 1 'True Dataset is Empty

                    Exit Function
                Case TrueFalseErrorType.Invalid 'Error whilst Checking Dataset.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit Function

            End Select
        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function Populate_ServerQueue(ByVal rowServerQueue As DataRow, ByVal typConnection As IConnectionVars) As cls_ServerQueue
        'Summary:   Uses a datarow from a DataSet to fill the required fields writes clsServerQueue (cls_ServerQueue) variable which it returns.
        'Returns:   cls_ServerQueue
        Populate_ServerQueue = New cls_ServerQueue
        Try
            With rowServerQueue
                Populate_ServerQueue.ID = CLng(.Item("ID"))
                Populate_ServerQueue.ReferenceTypeEnum = CType(CInt(.Item("ReferenceTypeEnum")), eServerQueueReferenceType)
                Populate_ServerQueue.ReferenceID = CLng(.Item("ReferenceID"))
                Populate_ServerQueue.UserID = CLng(.Item("UserID"))
                ' LogWhen is the only column checked for DBNull. A null in any other column
                ' throws, and the object returned is filled only up to that column.
                If Not IsDBNull(.Item("LogWhen")) Then
                    Populate_ServerQueue.LogWhen = CDate(.Item("LogWhen"))
                End If
                ' ActionEnum is kept as an Integer, not cast to an enum, because its meaning
                ' depends on ReferenceTypeEnum.
                Populate_ServerQueue.ActionEnum = CInt(.Item("ActionEnum"))
                Populate_ServerQueue.CurrentlyProcessing = CType(CInt(.Item("CurrentlyProcessing")), YesNoType)
                Populate_ServerQueue.NumberAttempts = CInt(.Item("NumberAttempts"))
                Populate_ServerQueue.SuspendedFlag = CType(CInt(.Item("SuspendedFlag")), YesNoType)
                Populate_ServerQueue.PrinterAreaID = CLng(.Item("PrinterAreaID"))
            End With
        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Function GetSQL_Delete_ServerQueue - 1 Signatures"
    Public Shared Function GetSQL_Delete_ServerQueue(ByVal typServerQueue As cls_ServerQueue, ByVal typConnection As IConnectionVars) As String
        'Summary: Builds the SQL Required to Delete an entry from the ServerQueue table.
        'Returns: String containing SQL.
        GetSQL_Delete_ServerQueue = ""
        Try
            GetSQL_Delete_ServerQueue = " DELETE [ServerQueue] "
            GetSQL_Delete_ServerQueue &= " WHERE "
            GetSQL_Delete_ServerQueue &= " [ID] = " & typServerQueue.ID

        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            ' An empty string is returned on error, so callers must check for it before
            ' executing the SQL.
            GetSQL_Delete_ServerQueue = ""
        End Try
    End Function
#End Region

#Region "Function GetSQL_ServerQueue - 1 Signatures"
    ''' <summary>
    ''' sCondition is appended as given, so it must begin with its own WHERE (or ORDER BY)
    ''' clause.
    ''' </summary>
    Public Shared Function GetSQL_ServerQueue(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        'Summary:   This function returns the select statement to get the entries from the ServerQueue table.
        'Returns:   String containing starter SQL.
        GetSQL_ServerQueue = ""
        Try
            GetSQL_ServerQueue = " SELECT "
            GetSQL_ServerQueue &= "  [ID] "
            GetSQL_ServerQueue &= ", [ReferenceTypeEnum] "
            GetSQL_ServerQueue &= ", [ReferenceID] "
            GetSQL_ServerQueue &= ", [UserID] "
            GetSQL_ServerQueue &= ", [LogWhen] "
            GetSQL_ServerQueue &= ", [ActionEnum] "
            GetSQL_ServerQueue &= ", [CurrentlyProcessing] "
            GetSQL_ServerQueue &= ", [NumberAttempts] "
            GetSQL_ServerQueue &= ", [SuspendedFlag] "
            GetSQL_ServerQueue &= ", [PrinterAreaID] "
            GetSQL_ServerQueue &= " FROM [ServerQueue] "
            GetSQL_ServerQueue &= sCondition
        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            GetSQL_ServerQueue = ""
        End Try
    End Function
#End Region

#Region "Function GetServerQueue - 2 Signatures"
    Public Shared Function GetServerQueue(ByVal lServerQueueID As Long, ByVal typConnection As IConnectionVars) As cls_ServerQueue
        'Summary: Populate a ServerQueue record
        GetServerQueue = New cls_ServerQueue
        Try
            GetServerQueue = GetServerQueue(" WHERE [ID] = " & lServerQueueID, typConnection)
        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only the first matching row is read; any further matches are ignored.
    ''' </summary>
    Public Shared Function GetServerQueue(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_ServerQueue
        'Summary: Populate a ServerQueue record
        GetServerQueue = New cls_ServerQueue
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_ServerQueue(typConnection, sSearchClause)
            GetServerQueue = Populate_ServerQueue(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Function IsDocumentInQueue - 1 Signature"
    Public Shared Function IsDocumentInQueue(eDocumentType As eServerQueueReferenceType, lDocumentID As Long, ByVal typConnection As IConnectionVars) As Boolean
        'Summary:   Returns true is specified document is in the Queue.
        '           Early version only returned true if document is currently being processed, this was unlikely within
        '           Server App and causes issues within client app.
        Try
            Dim sSQL As String = ""
            ' There is no SuspendedFlag filter, so a suspended entry still counts as being in
            ' the queue.
            sSQL = "SELECT ID FROM ServerQueue WHERE ReferenceTypeEnum = " & CInt(eDocumentType) & " AND ReferenceID = " & lDocumentID
            Dim dsSet As DataSet
            dsSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Any outcome other than "no rows" returns True, so an unreadable result blocks
            ' the caller rather than allowing duplicate processing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsSet)
                Case TrueFalseErrorType.Invalid
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True 'If in doubt assume is being processed

                Case TrueFalseErrorType.False
                    Return True 'Cant really check so better to say yes

                Case TrueFalseErrorType.True
                    Return False  'No Rows Found

                Case Else
                    Return True 'If in doubt assume is being processed
            End Select
        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            Return True 'if in doubt assume is being processed
        End Try
    End Function
#End Region

#Region "Function ProcessQueue - 2 Signatures"
    ''' <summary>
    ''' Returns the entries the handlers added for repricing. bFromServer is passed on only to
    ''' receipt processing.
    ''' </summary>
    Public Shared Function ProcessQueue(ByVal typConnection As IConnectionVars, typRePriceConsignment As IRepriceConsignment, Optional ByVal bFromServer As Boolean = False) As List(Of cls_ServerQueue)
        'Summary:   This function is to be called by the auto processing service.
        '           It assumes all the required components are to be processed regardless of current status.

        Dim lstRePriceConsignments As New List(Of cls_ServerQueue)

        Try
            Dim strSQL As String = ""
            ' Suspended entries are excluded and the oldest run first. CurrentlyProcessing is
            ' not filtered, so entries still flagged from an earlier run are processed again.
            strSQL = "SELECT * FROM ServerQueue WHERE SuspendedFlag = 0 ORDER BY LogWhen ASC "

            Dim dstConsignment As DataSet
            dstConsignment = typConnection.dbcConnector.GetDataSet(strSQL)

            ' An empty queue matches no case and an unreadable one is only logged; both return
            ' an empty list.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstConsignment)
                Case TrueFalseErrorType.Invalid
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    ' Entries are processed one at a time. ProcessEntry catches its own
                    ' errors, so one failing entry does not stop the rest.
                    For Each Row As DataRow In dstConsignment.Tables(0).Rows
                        ProcessEntry(Populate_ServerQueue(Row, typConnection), typConnection, lstRePriceConsignments, typRePriceConsignment, bFromServer)
                    Next
            End Select
        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return lstRePriceConsignments
    End Function

    Private Shared Sub ProcessEntry(ByVal typServerQueue As cls_ServerQueue, ByVal typConnection As IConnectionVars, ByVal lstRePriceList As List(Of cls_ServerQueue), typRePriceConsignment As IRepriceConsignment, Optional ByVal bFromServer As Boolean = False)
        'Summary:   Subroutine assumes everything needs to be processed regardless of current status.

        Try
            Dim sSQL As String = ""

            'Flag the record as being processed
            typConnection.dbcConnector.ExecSQL("UPDATE ServerQueue SET CurrentlyProcessing = " & CInt(YesNoType.Yes) _
                                        & " WHERE ID  = " & typServerQueue.ID)

            'Now try and process the record 
            Dim bReturn As Boolean
            ' There is no Case Else, so an unknown reference type leaves bReturn False; it
            ' counts as a failed attempt and is eventually suspended.
            Select Case typServerQueue.ReferenceTypeEnum

                Case eServerQueueReferenceType.CustomerOrder
                    bReturn = ProcessCustomerOrder(typServerQueue, typConnection, lstRePriceList, typRePriceConsignment)

                Case eServerQueueReferenceType.Receipt
                    bReturn = ProcessReceipt(typServerQueue, typConnection, lstRePriceList, typRePriceConsignment, bFromServer)

                Case eServerQueueReferenceType.CustomerOrderBulkPick
                    bReturn = ProcessCustomerOrderBulkPick(typServerQueue, typConnection, lstRePriceList, typRePriceConsignment)

                Case eServerQueueReferenceType.LabelVerification
                    bReturn = ProcessLabelVerification(typServerQueue, typConnection)

                Case eServerQueueReferenceType.ReAllocateReservations
                    bReturn = ProcessReAllocateReservations(typServerQueue, typConnection, lstRePriceList, typRePriceConsignment)

                Case eServerQueueReferenceType.PurchaseOrder
                    bReturn = ProcessPurchaseOrder(typServerQueue, typConnection)

                Case eServerQueueReferenceType.StockMovement
                    bReturn = ProcessStockMovementJob(typServerQueue, typConnection)

                Case eServerQueueReferenceType.SalesOrderBulkSlip
                    bReturn = ProcessSalesOrderBulkSlip(typServerQueue, typConnection, lstRePriceList)

                Case eServerQueueReferenceType.ConsignmentID
                    bReturn = ProcessConsignment(typServerQueue, typConnection, lstRePriceList)

            End Select

            ' A successful entry is deleted. If the delete fails the row keeps
            ' CurrentlyProcessing = Yes and no attempt is counted, so the next run picks it up
            ' again.
            If bReturn Then
                'Delete Entry from ServerQueue
                bReturn = typConnection.dbcConnector.ExecSQL("DELETE FROM ServerQueue WHERE ID  = " & typServerQueue.ID)
                If Not bReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                ' The count is raised before the limit check, so the checks below compare the
                ' number of attempts including this one.
                typServerQueue.NumberAttempts += 1
                sSQL = "UPDATE ServerQueue SET CurrentlyProcessing = " & CInt(YesNoType.No) & ", NumberAttempts = " & typServerQueue.NumberAttempts
                'if more then one attempt Get the number of attempts before giving up
                Dim numAttemptsPref As Integer = 0
                ' The preference is only read from the second failure on; a first failure can
                ' never suspend, because the check below also needs more than one attempt.
                If typServerQueue.NumberAttempts > 1 Then
                    numAttemptsPref = CInt(clsClientPreferences.GetClientPrefDefaultID("MAX_NUMBER_SERVER_RETRIES", typConnection)) '3

                End If


                If numAttemptsPref < 1 Then
                    numAttemptsPref = 3
                End If

                ' numAttemptsPref is 0 unless read above, so it becomes 3; a missing or
                ' non-positive preference also falls back to 3.
                If (typServerQueue.NumberAttempts - 1) >= numAttemptsPref And typServerQueue.NumberAttempts > 1 Then
                    sSQL &= ", SuspendedFlag = " & CInt(YesNoType.Yes)
                End If

                ' The handler's message history is stored as LastError so the cause of the
                ' failure can be seen on the queue row.
                sSQL &= ", LastError = " & typConnection.dbcConnector.Str2SQL(typConnection.chlHandler.GetMessageHistory)

                sSQL &= "WHERE ID  = " & typServerQueue.ID
                bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
                If Not bReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch excError As System.Exception
            ' This path clears the processing flag but does not raise NumberAttempts, so an
            ' entry failing here never moves towards suspension.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            'Assume error
            typConnection.dbcConnector.ExecSQL("UPDATE ServerQueue SET CurrentlyProcessing = " & CInt(YesNoType.No) _
                                        & " WHERE ID  = " & typServerQueue.ID)
        End Try
    End Sub
#End Region

#Region "Function ProcessCustomerOrder - 1 Signature"
    Private Shared Function ProcessCustomerOrder(ByVal typServerQueue As cls_ServerQueue, ByVal typConnection As IConnectionVars, ByVal lstRePriceList As List(Of cls_ServerQueue), typRePriceConsignment As IRepriceConsignment) As Boolean
        'Return false if unable to complete action so can be tried again

        'Switch on the action required, if unable to process still delete if returning true then increment the Number attempts column
        'If more than preference then suspend from queue
        Dim bReturn As Boolean
        Dim bRemoveFromServerQueue As Boolean
        Try
            ' ActionEnum is stored as a plain Integer and is compared here against
            ' eStockOrderAction values.
            Select Case typServerQueue.ActionEnum
                'Pick Action
                Case eServerQueueAction.Pick, eServerQueueAction.AutoPick
                    bReturn = ProcessCustomerOrderPick(typServerQueue, typConnection, bRemoveFromServerQueue)
                    ' The entry is added for repricing only when the pick succeeded and also
                    ' reported that it should be removed.
                    If bRemoveFromServerQueue And bReturn Then
                        lstRePriceList.Add(typServerQueue)
                    End If

                    'Despatch any currently pending and having print types of Autoprint for the printer
                Case eServerQueueAction.Despatch
                    bReturn = DespatchCustOrder(typServerQueue, typConnection, typRePriceConsignment)

                ' An unhandled action returns False, so the entry is retried and counted
                ' towards suspension.
                Case Else
                    'Return false (not handled so will be put back onto queue with increased Num Requests)
                    Return False
            End Select


        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            Return False
        End Try

        Return bReturn
    End Function
#End Region

End Class
