' Maps rows of the CRM_Notes table to and from cls_CRM_Notes objects by building T-SQL text, runs
' inserts and updates inside connector transactions, and renders one note as paged print output.
' Reads flow from GetCRM_Notes through GetSQL_CRM_Notes and the connector's dataset into
' Populate_CRM_Notes. Writes build SQL with GetSQL_Insert_CRM_Notes or GetSQL_Update_CRM_Notes,
' and when a note is saved closed with its recurrence flag set, GetNewTask clones it into an open
' follow-up that is inserted in the same transaction. The open and closed status IDs are cached in
' shared fields after the first lookup. Failures go to the connection's handler, and the methods
' return default values instead of throwing.
Imports LANTAVIA.Enums
Imports AdvancedTextBox
Imports CommonLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsCRM_Notes
    Implements iGetDetails

    ''' <summary>
    ''' Shared caches for the open and closed status IDs. A value below 1 means "not looked up yet".
    ''' Being Shared, the first value found is kept for every later caller, whatever connection it
    ''' passes.
    ''' </summary>
    Private Shared _lStatusID_Open As Long
    Private Shared _lStatusID_Closed As Long
#Region "Define Values from Param Vars"
    Public Shared Property StatusID_Open(typConnection As IConnectionVars) As Long

        Get
            ' Any cached value below 1 triggers a lookup, so a lookup that yields 0 is retried on
            ' every access. Open uses entry 0 of the CRM_STATUS parameter and Closed uses entry 1.
            If _lStatusID_Open < 1 Then
                _lStatusID_Open = clsParamVar.GetID(typConnection, "CRM_STATUS", 0)
            End If
            Return _lStatusID_Open
        End Get
        Set(value As Long)
            ' The setter overwrites the cache directly and ignores the connection argument. A
            ' value below 1 set here is replaced on the next read.
            _lStatusID_Open = value
        End Set
    End Property

    Public Shared Property StatusID_Closed(typConnection As IConnectionVars) As Long

        Get
            If _lStatusID_Closed < 1 Then
                _lStatusID_Closed = clsParamVar.GetID(typConnection, "CRM_STATUS", 1)
            End If
            Return _lStatusID_Closed
        End Get
        Set(value As Long)
            _lStatusID_Closed = value
        End Set
    End Property

#End Region


    ''' <summary>
    '''   Populate cls_CRM_Notes from Dataset
    ''' </summary>
    ''' <param name="dtsDataset"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="lRow"></param>
    Public Shared Function Populate_CRM_Notes(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_CRM_Notes
        ' Returned as is when the dataset is empty or an error occurs, so callers always get an
        ' object, never Nothing.
        Dim typCRM_Notes As New cls_CRM_Notes
        Try

            With typCRM_Notes
                Dim enumTrueFalseError As TrueFalseErrorType
                ' Tri-state result. True (empty) leaves the object freshly constructed, False
                ' fills it from the row, and Err reports the connector's stored exception.
                enumTrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Select Case enumTrueFalseError
                    Case TrueFalseErrorType.True
                    Case TrueFalseErrorType.False
                        Dim drRow As DataRow
                        ' lRow picks the row, defaulting to the first. An index past the last row
                        ' throws and is caught below, and the caller gets an unfilled object.
                        drRow = dtsDataset.Tables(0).Rows(CInt(lRow))

                        ' Non-date columns are cast directly, so a DBNull in any of them throws.
                        ' The Catch below then returns the object with only the fields before that
                        ' column set. Date columns are guarded instead, and a NULL date leaves
                        ' that property at its constructed value.
                        .ID = CLng(drRow("ID"))
                        .TxnNo = drRow("TxnNo").ToString()
                        If Not IsDBNull(drRow("TxnDate")) Then
                            .TxnDate = CDate(drRow("TxnDate"))
                        End If
                        .IsProspect = CInt(drRow("IsProspect"))
                        .DebtorID = CLng(drRow("DebtorID"))
                        .CreditorID = CLng(drRow("CreditorID"))
                        .ManagerID = CLng(drRow("ManagerID"))
                        If Not IsDBNull(drRow("CompletionDate")) Then
                            .CompletionDate = CDate(drRow("CompletionDate"))
                        End If
                        .RecurrenceFlag = CInt(drRow("RecurrenceFlag"))
                        .RecurrenceInterval = CInt(drRow("RecurrenceInterval"))
                        .RecurrenceIntervalID = CLng(drRow("RecurrenceIntervalID"))
                        If Not IsDBNull(drRow("NextDueDate")) Then
                            .NextDueDate = CDate(drRow("NextDueDate"))
                        End If
                        .NotesTypeID = CLng(drRow("NotesTypeID"))
                        .PreviousTaskID = CLng(drRow("PreviousTaskID"))
                        .ProspectID = CLng(drRow("ProspectID"))
                        .Contact = drRow("Contact").ToString()
                        .Reference = drRow("Reference").ToString()
                        .DocReferenceType = CInt(drRow("DocReferenceType"))
                        .DocReferenceID = CLng(drRow("DocReferenceID"))
                        .CategoryID = CLng(drRow("CategoryID"))
                        .CodeID = CLng(drRow("CodeID"))
                        .Detail = drRow("Detail").ToString()
                        .StatusID = CLng(drRow("StatusID"))
                        If Not IsDBNull(drRow("FollowupDate")) Then
                            .FollowupDate = CDate(drRow("FollowupDate"))
                        End If
                        If Not IsDBNull(drRow("CreatedDateTime")) Then
                            .CreatedDateTime = CDate(drRow("CreatedDateTime"))
                        End If
                        If Not IsDBNull(drRow("LastUpdated")) Then
                            .LastUpdated = CDate(drRow("LastUpdated"))
                        End If
                        .CreatedByUserID = CLng(drRow("CreatedByUserID"))
                        .LastUpdatedByUserID = CLng(drRow("LastUpdatedByUserID"))
                        .AssignedToUserID = CLng(drRow("AssignedToUserID"))
                        .ProgressionStatusID = CLng(drRow("ProgressionStatusID"))
                        If Not IsDBNull(drRow("LastReminder")) Then
                            .LastReminder = CDate(drRow("LastReminder"))
                        End If
                        drRow = Nothing
                    ' The connector could not tell whether the dataset was empty, so its last
                    ' stored exception is reported under this method's name.
                    Case TrueFalseErrorType.Err
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        ' Returned even after an exception, possibly with only some fields filled.
        Return typCRM_Notes
    End Function

    ''' <summary>
    ''' Update CRM_Notes
    ''' </summary>
    ''' <param name="typCRM_Notes"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="bWithinTxn"></param>
    ''' <returns></returns>
    Public Shared Function UpdateCRM_Notes(ByVal typCRM_Notes As cls_CRM_Notes, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bUpdateCRM_Notes As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim bRetVal As Boolean
            Dim bCreateNewTask As Boolean = False
            ' A follow-up task is spawned only when the note is being saved with the closed status
            ' and recurrence on. DoesNewTaskExist, keyed on this note's ID, runs before any
            ' transaction starts. Re-saving an already closed recurring note therefore finds the
            ' follow-up it spawned earlier and does not create a second one.
            If (typCRM_Notes.StatusID = StatusID_Closed(typConnection) AndAlso typCRM_Notes.RecurrenceFlag = YesNoType.Yes) Then
                ' True means a follow-up already exists, or the note has no ID yet, so nothing is
                ' spawned. False means none exists, so one is needed.
                Select Case DoesNewTaskExist(typCRM_Notes.ID, typConnection)

                    Case TrueFalseErrorType.True
                    Case TrueFalseErrorType.False
                        bCreateNewTask = True
                    Case TrueFalseErrorType.Err
                        typConnection.chlHandler.MLMsg_Handler("frmCRMNotes_4", vbCritical)
                        ' Leaves before any transaction is opened, returning False after showing
                        ' the message.
                        Exit Function
                End Select
            End If

            ' When bWithinTxn is True, the caller owns the transaction, and this method neither
            ' begins, commits nor rolls back.
            If Not bWithinTxn AndAlso Not typConnection.dbcConnector.BeginTransaction Then Exit Function
            ' The update SQL is built from the object before it is executed, with the new Detail
            ' text prepended to the stored text (see GetSQL_Update_CRM_Notes).
            sSQL = GetSQL_Update_CRM_Notes(typCRM_Notes, typConnection)
            bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bRetVal Then
                If bCreateNewTask Then
                    ' GetNewTask returns a freshly constructed object, not the open-status clone,
                    ' when the interval kind is unknown or it fails. The status comparison is how
                    ' that failure is detected here, and it relies on the fresh object's StatusID
                    ' differing from the open ID.
                    Dim typNewTask As cls_CRM_Notes = GetNewTask(typCRM_Notes, typConnection)
                    If (typNewTask.StatusID = StatusID_Open(typConnection)) Then
                        ' Passes True so the insert joins this transaction. The new task is open,
                        ' so that insert's own recurrence check is false and the recursion stops
                        ' after one level.
                        bRetVal = clsCRM_Notes.InsertCRM_Notes(typNewTask, typConnection, True)
                    Else
                        ' Forcing False makes the block below roll back the already executed
                        ' update along with everything else.
                        bRetVal = False
                    End If
                End If
            End If

            ' Only the call that opened the transaction commits it. A failed update, follow-up
            ' insert or commit rolls back both statements together, so a closed recurring note is
            ' never saved without its follow-up.
            If Not bWithinTxn Then
                If bRetVal Then bRetVal = typConnection.dbcConnector.CommitTransaction()
                If Not bRetVal Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' Reports the connector's last exception even when the failure came from the
                    ' status check above rather than from the database.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                End If
            End If
            bUpdateCRM_Notes = bRetVal
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return bUpdateCRM_Notes
    End Function


    ''' <summary>
    '''   Insert a CRM_Notes
    ''' </summary>
    ''' <param name="typCRM_Notes"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function InsertCRM_Notes(ByVal typCRM_Notes As cls_CRM_Notes, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bInsertCRM_Notes As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim bRetVal As Boolean
            ' SQL is built before the transaction starts. If building fails, the returned text is
            ' the error-logging statement, and it is executed instead.
            sSQL = GetSQL_Insert_CRM_Notes(typCRM_Notes, typConnection)
            If Not bWithinTxn Then
                ' Only a standalone call opens its own transaction. Nested calls from
                ' UpdateCRM_Notes or from this method skip straight to execution.
                bRetVal = typConnection.dbcConnector.BeginTransaction
                If Not bRetVal Then Exit Function
            End If
            bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Identity is read straight after the insert in the same transaction, so the caller's
            ' object gets the new ID. GetNewTask then copies that ID into the follow-up's
            ' PreviousTaskID.
            If bRetVal Then typCRM_Notes.ID = typConnection.dbcConnector.Identity()
            ' No DoesNewTaskExist check is needed here, because a row just inserted cannot yet
            ' have a follow-up pointing at it.
            If bRetVal AndAlso typCRM_Notes.StatusID = StatusID_Closed(typConnection) AndAlso typCRM_Notes.RecurrenceFlag = YesNoType.Yes Then
                Dim typNewTask As cls_CRM_Notes = GetNewTask(typCRM_Notes, typConnection)
                If (typNewTask.StatusID = StatusID_Open(typConnection)) Then
                    ' The nested insert passes True to share this transaction. Its task is open,
                    ' so it does not recurse again.
                    bRetVal = clsCRM_Notes.InsertCRM_Notes(typNewTask, typConnection, True)
                Else
                    bRetVal = False
                End If
            End If
            ' Same ownership rule as in UpdateCRM_Notes: commit only if this call began the
            ' transaction, and roll back the note and any follow-up together on failure.
            If Not bWithinTxn Then
                If bRetVal Then bRetVal = typConnection.dbcConnector.CommitTransaction()
                If Not bRetVal Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                End If
            End If

            bInsertCRM_Notes = bRetVal
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return bInsertCRM_Notes
    End Function

    ''' <summary>
    '''   Get the SQL to insert the CRM_Notes
    ''' </summary>
    ''' <param name="typCRM_Notes"></param>
    ''' <param name="typConnection"></param>
    Friend Shared Function GetSQL_Insert_CRM_Notes(ByVal typCRM_Notes As cls_CRM_Notes, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' The transaction number is generated inside the same SQL batch. GenerateNumber
            ' returns an expression that is wrapped in parentheses, assigned to a variable, and
            ' used as the first inserted value, so it must evaluate to a single scalar.
            sSQL &= " DECLARE @CRM_NOTESNO AS NVARCHAR(50) "

            sSQL &= " SET @CRM_NOTESNO = (" & clsCommonFunctions.GenerateNumber(typConnection, "CRM_NOTES", "") & ") " & vbNewLine
            With typCRM_Notes

                ' The column list and the VALUES list below are positional and must stay in the
                ' same order. Adding a column means adding it at the matching place in both.
                sSQL &= " INSERT INTO [CRM_Notes] "
                sSQL &= " ( "
                sSQL &= "  [TxnNo] "
                sSQL &= ", [TxnDate] "
                sSQL &= ", [IsProspect] "
                sSQL &= ", [DebtorID] "
                sSQL &= ", [CreditorID] "
                sSQL &= ", [ManagerID] "
                sSQL &= ", [CompletionDate] "
                sSQL &= ", [RecurrenceFlag] "
                sSQL &= ", [RecurrenceInterval] "
                sSQL &= ", [RecurrenceIntervalID] "
                sSQL &= ", [NextDueDate] "
                sSQL &= ", [NotesTypeID] "
                sSQL &= ", [PreviousTaskID] "
                sSQL &= ", [ProspectID] "
                sSQL &= ", [Contact] "
                sSQL &= ", [Reference] "
                sSQL &= ", [DocReferenceType] "
                sSQL &= ", [DocReferenceID] "
                sSQL &= ", [CategoryID] "
                sSQL &= ", [CodeID] "
                sSQL &= ", [Detail] "
                sSQL &= ", [StatusID] "
                sSQL &= ", [FollowupDate] "
                sSQL &= ", [CreatedDateTime] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [CreatedByUserID] "
                sSQL &= ", [LastUpdatedByUserID] "
                sSQL &= ", [AssignedToUserID] "
                sSQL &= ", [ProgressionStatusID] "
                sSQL &= ", [LastReminder] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  @CRM_NOTESNO"
                ' Dates go through Date2SQL and strings through Str2SQL. Numeric fields are
                ' concatenated as their text form.
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TxnDate)
                sSQL &= ", " & CStr(.IsProspect)
                sSQL &= ", " & .DebtorID
                sSQL &= ", " & .CreditorID
                sSQL &= ", " & .ManagerID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.CompletionDate)
                sSQL &= ", " & CStr(.RecurrenceFlag)
                sSQL &= ", " & .RecurrenceInterval
                sSQL &= ", " & .RecurrenceIntervalID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.NextDueDate)
                sSQL &= ", " & .NotesTypeID
                sSQL &= ", " & .PreviousTaskID
                sSQL &= ", " & .ProspectID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Contact)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQL &= ", " & CStr(.DocReferenceType)
                sSQL &= ", " & .DocReferenceID
                sSQL &= ", " & .CategoryID
                sSQL &= ", " & .CodeID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Detail)
                sSQL &= ", " & .StatusID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.FollowupDate)
                ' Both timestamps come from the server clock, and both user columns come from the
                ' logged-in user. The object's own CreatedDateTime, LastUpdated and user fields,
                ' such as those set by GetNewTask, are not stored.
                sSQL &= ", getdate() "
                sSQL &= ", getdate() "
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", " & .AssignedToUserID
                sSQL &= ", " & .ProgressionStatusID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LastReminder)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure the SQL becomes a call to LogCriticalError. Executing it records the
            ' failure instead of running a partly built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    '''   Get the SQL to update the CRM_Notes
    ''' </summary>
    ''' <param name="typCRM_Notes"></param>
    ''' <param name="typConnection"></param>
    Friend Shared Function GetSQL_Update_CRM_Notes(ByVal typCRM_Notes As cls_CRM_Notes, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typCRM_Notes
                ' TxnNo, PreviousTaskID, CreatedDateTime and CreatedByUserID are absent from SET,
                ' so an update never changes them.
                sSQL &= " UPDATE [CRM_Notes] "
                sSQL &= " SET "
                sSQL &= "  [TxnDate] = " & typConnection.dbcConnector.Date2SQL(.TxnDate)
                sSQL &= ", [IsProspect] = " & CStr(.IsProspect)
                sSQL &= ", [DebtorID] = " & .DebtorID
                sSQL &= ", [CreditorID] = " & .CreditorID
                sSQL &= ", [ManagerID] = " & .ManagerID
                sSQL &= ", [CompletionDate] = " & typConnection.dbcConnector.Date2SQL(.CompletionDate)
                sSQL &= ", [RecurrenceFlag] = " & CStr(.RecurrenceFlag)
                sSQL &= ", [RecurrenceInterval] = " & .RecurrenceInterval
                sSQL &= ", [RecurrenceIntervalID] = " & .RecurrenceIntervalID
                sSQL &= ", [NextDueDate] = " & typConnection.dbcConnector.Date2SQL(.NextDueDate)
                sSQL &= ", [NotesTypeID] = " & .NotesTypeID
                sSQL &= ", [ProspectID] = " & .ProspectID
                sSQL &= ", [Contact] = " & typConnection.dbcConnector.Str2SQL(.Contact)
                sSQL &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQL &= ", [DocReferenceType] = " & CStr(.DocReferenceType)
                sSQL &= ", [DocReferenceID] = " & .DocReferenceID
                sSQL &= ", [CategoryID] = " & .CategoryID
                sSQL &= ", [CodeID] = " & .CodeID
                sSQL &= ", [StatusID] = " & .StatusID
                sSQL &= ", [FollowupDate] = " & typConnection.dbcConnector.Date2SQL(.FollowupDate)
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUpdatedByUserID] = " & typConnection.chlHandler.UserID
                sSQL &= ", [AssignedToUserID] = " & .AssignedToUserID
                sSQL &= ", [ProgressionStatusID] = " & .ProgressionStatusID
                sSQL &= ", [LastReminder] = " & typConnection.dbcConnector.Date2SQL(.LastReminder)
                ' Detail is prepended, not replaced. With "B" stored and "A" in the object, the
                ' row becomes "AB". The object's Detail must therefore hold only the new text; a
                ' note loaded and saved with its full Detail would have that text stored twice.
                ' The existing value is converted to nvarchar(max) before concatenation.
                sSQL &= ", [Detail] = " & typConnection.dbcConnector.Str2SQL(.Detail) & " + convert(nvarchar(max), [Detail])"
                sSQL &= " WHERE "
                ' Only the row with this ID is changed. An ID with no matching row updates
                ' nothing.
                sSQL &= " [ID] = " & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    '''   Get the SQL to delete the CRM_Notes
    ''' </summary>
    ''' <param name="typCRM_Notes"></param>
    ''' <param name="typConnection"></param>
    Friend Shared Function GetSQL_Delete_CRM_Notes(ByVal typCRM_Notes As cls_CRM_Notes, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Only built here, never executed. The row is chosen solely by the object's ID.
            sSQL = " DELETE [CRM_Notes] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typCRM_Notes.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    '''   Get the SELECT SQL for the CRM_Notes 
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <param name="sCondition"></param>
    Public Shared Function GetSQL_CRM_Notes(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            ' Populate_CRM_Notes reads columns by name, so the order here need not match the
            ' insert order. Every column it reads must still be selected, or it throws.
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [TxnNo] "
            sSQL &= ", [TxnDate] "
            sSQL &= ", [IsProspect] "
            sSQL &= ", [DebtorID] "
            sSQL &= ", [ProspectID] "
            sSQL &= ", [Contact] "
            sSQL &= ", [Reference] "
            sSQL &= ", [DocReferenceType] "
            sSQL &= ", [DocReferenceID] "
            sSQL &= ", [CategoryID] "
            sSQL &= ", [CodeID] "
            sSQL &= ", [Detail] "
            sSQL &= ", [StatusID] "
            sSQL &= ", [FollowupDate] "
            sSQL &= ", [CreatedDateTime] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [CreatedByUserID] "
            sSQL &= ", [LastUpdatedByUserID] "
            sSQL &= ", [AssignedToUserID] "
            sSQL &= ", [ProgressionStatusID] "
            sSQL &= ", [CreditorID] "
            sSQL &= ", [ManagerID] "
            sSQL &= ", [CompletionDate] "
            sSQL &= ", [RecurrenceFlag] "
            sSQL &= ", [RecurrenceInterval] "
            sSQL &= ", [RecurrenceIntervalID] "
            sSQL &= ", [NextDueDate] "
            sSQL &= ", [NotesTypeID] "
            sSQL &= ", [PreviousTaskID] "
            sSQL &= ", [LastReminder] "
            sSQL &= " FROM [CRM_Notes] "
            ' sCondition is appended verbatim after the FROM clause. It must begin with a space
            ' and a keyword such as WHERE or ORDER BY, and an empty string selects every row.
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    '''   Get CRM_Notes from the db
    ''' </summary>
    ''' <param name="lCRM_NotesID">pass by value as a long</param>
    ''' <param name="typConnection">pass by value as an IConnectionVars</param>
    Public Shared Function GetCRM_Notes(ByVal lCRM_NotesID As Long, ByVal typConnection As IConnectionVars) As cls_CRM_Notes
        Dim CRM_Notes As New cls_CRM_Notes
        Try
            ' Builds an ID filter and delegates to the string overload below, so it returns an
            ' unfilled object when no row has that ID.
            CRM_Notes = GetCRM_Notes(" WHERE [ID] = " & lCRM_NotesID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return CRM_Notes
    End Function

    ''' <summary>
    '''   Get CRM_Notes from the db
    ''' </summary>
    ''' <param name="sSearchClause">The clause to search for fields with</param>
    ''' <param name="typConnection">pass by value as an IConnectionVars</param>
    Public Shared Function GetCRM_Notes(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_CRM_Notes
        Dim CRM_Notes As New cls_CRM_Notes
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_CRM_Notes(typConnection, sSearchClause)
            ' Populate_CRM_Notes is called without a row index, so a clause matching several rows
            ' yields only the first row returned.
            CRM_Notes = Populate_CRM_Notes(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return CRM_Notes
    End Function

    ''' <summary>
    '''  Get Details from the db
    ''' </summary>
    ''' <param name="lID"></param>
    ''' <param name="sCode"></param>
    ''' <param name="sDescription"></param>
    ''' <param name="sSearch1"></param>
    ''' <param name="sSearch2"></param>
    ''' <param name="eSearch"></param>
    ''' <param name="chlHandler"></param>
    Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            ' Delegates the lookup to the common routine against CRM_Notes, using TxnNo as both
            ' the code and the description column.
            Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "CRM_Notes", "TxnNo", "TxnNo", False, "", chlHandler)
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return False
    End Function


    ''' <summary>
    '''   Print a report
    ''' </summary>
    ''' <param name="lNotesID">lNotesID as a long</param>
    ''' <param name="typConnection">typConnection as IConnectionVars</param>
    Public Shared Function Print(ByVal lNotesID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bPrint As Boolean = False
        Try

            Dim sMutableTemplate As String = ""
            Dim sizDetailTemplate As SizeF = Nothing
            Dim fntDetailTemplate As Font
            Dim lCurDetailWidth As Integer
            Dim lCurDetailHeight As Integer

            Dim lCurDetailChar As Long = 1
            Dim typNotes As New cls_CRM_Notes
            Dim sDetailText As String = ""
            Dim sDetailStaticText As String = ""
            Dim asDetail() As String
            Dim sngLineHeights As New Hashtable
            Dim lLengthOfTextPrinted As Long = 1

            Dim dtsPrintData As New DataSet
            Dim htblParamValues As New Hashtable

            ' The printing-system graphics object is used only to measure text. Millimetre units
            ' make the width and height below measure in millimetres.
            Dim objGrp As DevExpress.XtraPrinting.BrickGraphics = New DevExpress.XtraPrinting.PrintingSystem().Graph
            objGrp.PageUnit = DevExpress.Drawing.DXGraphicsUnit.Millimeter

            fntDetailTemplate = New Font("Arial", 8, FontStyle.Regular)
            ' The detail area of each page is 196 by 237 millimetres in 8-point Arial. GetWrapText
            ' fits text into this box.
            lCurDetailWidth = 196
            lCurDetailHeight = 237
            ' ReDim to -1 gives an empty array with Length 0, so the first ReDim Preserve in the
            ' loop creates exactly one slot.
            ReDim asDetail(-1)

            ' The note is loaded only for its Detail text. Every other printed field comes from
            ' the print dataset.
            typNotes = GetCRM_Notes(lNotesID, typConnection)

            htblParamValues("%NotesID%") = lNotesID

            ' Fills the print dataset, the page template and the line heights for the "CRM_Report"
            ' layout. On failure the method returns False without printing.
            If Not clsPrinting.GetPrintingData("CRM_Report", dtsPrintData, sMutableTemplate, sngLineHeights, typConnection, htblParamValues) Then Exit Function

            ' lCurDetailChar is a 1-based position in Detail for Mid, and each pass builds one
            ' page. For example, with 5000 characters and 3000 fitting on the first page, the next
            ' start is 3001. If the remaining 2000 fit, the start becomes 5001 and the loop ends
            ' with two pages. An empty Detail produces no pages, and the method returns False.
            Do While lCurDetailChar > 0 And lCurDetailChar <= typNotes.Detail.Length

                Dim sCurDetailText As String

                ReDim Preserve asDetail(asDetail.Length)
                ' Wraps the remaining text into the page box and passes lLengthOfTextPrinted,
                ' whose value then sets how far the start position moves.
                sCurDetailText = Print_Preview.PrintPreview_CommonFunction.GetWrapText(sizDetailTemplate, Mid(typNotes.Detail, lCurDetailChar), lCurDetailWidth, lCurDetailHeight, objGrp, fntDetailTemplate, lLengthOfTextPrinted)
                sDetailText = sCurDetailText
                ' The text is encoded after measuring, so wrapping counts raw characters rather
                ' than entity sequences.
                sDetailText = System.Web.HttpUtility.HtmlEncode(sDetailText)
                lCurDetailChar += lLengthOfTextPrinted

                With dtsPrintData.Tables(0)

                    ' Each page starts from a fresh copy of the template, so header fields are
                    ' repeated on every page.
                    sDetailStaticText = sMutableTemplate.Replace("%DETAIL%", sDetailText)

                    sDetailStaticText = sDetailStaticText.Replace("%TxnNo%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("TxnNo").ToString))
                    sDetailStaticText = sDetailStaticText.Replace("%TxnDate%", System.Web.HttpUtility.HtmlEncode((typConnection.mlpProcessor.FormatDate(CDate(.Rows(0).Item("TxnDate")), "DATE_AndTime"))))
                    ' Compares the column value with YesNoType.Yes to print "Yes" or "No".
                    sDetailStaticText = sDetailStaticText.Replace("%IsProspect%", System.Web.HttpUtility.HtmlEncode(IIf(.Rows(0).Item("IsProspect") = YesNoType.Yes, "Yes", "No")))
                    sDetailStaticText = sDetailStaticText.Replace("%Reference%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("Reference").ToString))
                    ' The DocReference columns are optional in the print data. When they are
                    ' absent, those placeholders stay in the page as literal text.
                    If .Columns("DocReference") IsNot Nothing Then
                        sDetailStaticText = sDetailStaticText.Replace("%DocReference%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("DocReference").ToString))
                        sDetailStaticText = sDetailStaticText.Replace("%DocReferenceCode%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("DocReferenceCode").ToString))
                    End If
                    sDetailStaticText = sDetailStaticText.Replace("%Contact%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("Contact").ToString))
                    sDetailStaticText = sDetailStaticText.Replace("%DebtorName%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("DebtorName").ToString))
                    sDetailStaticText = sDetailStaticText.Replace("%CategoryName%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("CategoryName").ToString))
                    sDetailStaticText = sDetailStaticText.Replace("%ProgStatus%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("ProgressionStatus").ToString))
                    sDetailStaticText = sDetailStaticText.Replace("%Status%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("Status").ToString))
                    sDetailStaticText = sDetailStaticText.Replace("%CodeDescription%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("CodeDescription").ToString))
                    sDetailStaticText = sDetailStaticText.Replace("%Username%", System.Web.HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))
                    ' The printed-on time is taken from the print dataset, not the local clock,
                    ' and is formatted like the transaction date.
                    sDetailStaticText = sDetailStaticText.Replace("%PrintedOn%", System.Web.HttpUtility.HtmlEncode((typConnection.mlpProcessor.FormatDate(CDate(.Rows(0).Item("PrintedOn")), "DATE_AndTime"))))
                End With

                ' Stores the finished page in the slot just added by ReDim Preserve.
                asDetail(asDetail.Length - 1) = sDetailStaticText

            Loop

            ' Page numbers are filled in only after all pages exist, because the total is needed.
            ' On the second of three pages, "%PageNo%" becomes "2 / 3".
            If asDetail.Length > 0 Then
                For lCount As Integer = 0 To asDetail.Length - 1
                    asDetail(lCount) = asDetail(lCount).Replace("%PageNo%", (lCount + 1).ToString & " / " & asDetail.Length)
                Next

                ' Hands the pages and line heights to the shared preview object. The trailing
                ' comma leaves its last optional argument at its default.
                clsPrinting.PrintPreviewObject.PrintPreview(asDetail, typConnection.chlHandler.ApplicationObject, sngLineHeights,)
                bPrint = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return bPrint
    End Function

    ''' <summary>
    '''   Checks whether any Notes exist with a particular DocReferenceType and DocReferenceID
    ''' </summary>
    Public Shared Function DoesCRMNoteExist(ByVal eReferenceType As ReferenceType, ByVal lReferenceID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bNoteExists As Boolean = False

        Try
            Dim sSQL As String = ""
            ' Any matching row makes the result True. An error is reported and returns False, so
            ' callers cannot tell an error from "no note".
            sSQL &= " SELECT ID FROM CRM_Notes "
            sSQL &= " WHERE DocReferenceType = " & eReferenceType
            sSQL &= " AND   DocReferenceID = " & lReferenceID

            Dim dstCRMNotes As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim bNotesEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstCRMNotes)

            Select Case bNotesEmpty
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    bNoteExists = True
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return bNoteExists
    End Function

    ''' <summary>
    ''' Returns True when a follow-up task already points to lPreviousTaskID, False when none does,
    ''' and Err on failure. UpdateCRM_Notes spawns a task only on False and aborts on Err.
    ''' </summary>
    Private Shared Function DoesNewTaskExist(ByVal lPreviousTaskID As Long, ByVal typConnection As IConnectionVars) As TrueFalseErrorType
        Dim eNewTaskExists As TrueFalseErrorType = TrueFalseErrorType.True
        Try
            ' An ID below 1 means the note was never saved. Returning True makes the caller skip
            ' spawning.
            If lPreviousTaskID < 1 Then Return eNewTaskExists

            Dim sSQL As String = ""
            sSQL = "SELECT ID FROM CRM_Notes WHERE PreviousTaskID = " & lPreviousTaskID
            Dim dsGrid As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim bEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsGrid)

            Select Case bEmpty
                Case TrueFalseErrorType.True
                    ' The mapping is inverted on purpose: an empty result ("empty is True") means
                    ' no follow-up exists, so False is returned.
                    eNewTaskExists = TrueFalseErrorType.False
                Case TrueFalseErrorType.False
                    'DO NOTHING
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                    eNewTaskExists = TrueFalseErrorType.Err
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            eNewTaskExists = TrueFalseErrorType.Err
        End Try
        Return eNewTaskExists
    End Function

    ''' <summary>
    ''' Builds the follow-up task from a clone, leaving the caller's note unchanged. It returns a
    ''' freshly constructed object when the interval kind is unknown or an error occurs, and callers
    ''' detect that case by checking for the open status.
    ''' </summary>
    Private Shared Function GetNewTask(ByVal typNotes As cls_CRM_Notes, ByVal typConnection As IConnectionVars) As cls_CRM_Notes
        Dim typNewTask As New cls_CRM_Notes
        Try
            Dim typClone As cls_CRM_Notes = typNotes.Clone
            With typClone
                .StatusID = StatusID_Open(typConnection)
                ' Links the follow-up to the note it continues. DoesNewTaskExist searches on this
                ' link.
                .PreviousTaskID = .ID
                ' The follow-up starts on the old note's next due date. Its own next due date is
                ' then one interval later.
                .TxnDate = .NextDueDate
                .CreatedByUserID = typConnection.chlHandler.UserID
                .CreatedDateTime = Now
                .LastUpdated = Now
                ' The new task starts with empty Detail text, since an update prepends to whatever
                ' is stored.
                .Detail = ""

                ' When the recurrence flag is on but no interval ID is set, this block is skipped.
                ' The new NextDueDate then stays equal to its TxnDate, both being the old
                ' NextDueDate.
                If typNotes.RecurrenceFlag = YesNoType.Yes AndAlso typNotes.RecurrenceIntervalID > 0 Then
                    Select Case clsParamVar.GetEnum(typConnection, "INTERVAL", typNotes.RecurrenceIntervalID)
                        Case EnumIntervalType.Day
                            ' If the old next due date is not a valid date, the start falls back
                            ' to today plus one interval. For a Month interval of 3, a valid due
                            ' day D gives a TxnDate of D and a NextDueDate of D plus three months.
                            If Not gcmlFunction.ValidDate(.TxnDate) Then .TxnDate = Now.Date.AddDays(typNotes.RecurrenceInterval)
                            .NextDueDate = .TxnDate.AddDays(typNotes.RecurrenceInterval)
                        Case EnumIntervalType.Month
                            If Not gcmlFunction.ValidDate(.TxnDate) Then .TxnDate = Now.Date.AddMonths(typNotes.RecurrenceInterval)
                            .NextDueDate = .TxnDate.AddMonths(typNotes.RecurrenceInterval)
                        Case EnumIntervalType.Week
                            ' Weeks are handled as days times seven, so an interval of 2 adds 14
                            ' days.
                            If Not gcmlFunction.ValidDate(.TxnDate) Then .TxnDate = Now.Date.AddDays(typNotes.RecurrenceInterval * 7)
                            .NextDueDate = .TxnDate.AddDays(typNotes.RecurrenceInterval * 7)
                        Case EnumIntervalType.Year
                            If Not gcmlFunction.ValidDate(.TxnDate) Then .TxnDate = Now.Date.AddYears(typNotes.RecurrenceInterval)
                            .NextDueDate = .TxnDate.AddYears(typNotes.RecurrenceInterval)
                        Case Else
                            ' An interval kind outside day, week, month and year shows a message
                            ' and returns the unfilled object. The caller's open-status check then
                            ' fails and rolls back.
                            typConnection.chlHandler.MLMsg_Handler("frmCRMNotes_3", vbCritical)
                            Return typNewTask
                    End Select
                End If


                ' The follow-up date is aligned with the new start date, and the completion date
                ' is cleared so the task begins uncompleted.
                .FollowupDate = .TxnDate
                .CompletionDate = Nothing
            End With

            ' Only a fully prepared clone replaces the blank default. An exception above leaves
            ' the blank object to be returned.
            typNewTask = typClone

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typNewTask
    End Function


End Class
