' Builds and runs the SQL for e-mail log line rows: insert, update, status changes, resends, reads
' by status, and turning a row back into a line object with its addresses.
' SaveOrUpdateEmailLogLines drives the write path. For each line it picks the parameterized update
' or the literal insert, takes the new identity, then saves the line's addresses through
' clsEmailLogLineAddress, all in one transaction on dbcConnector. Status enums become table IDs
' through StatusID before they reach any SQL. The resend builders only return SQL, and the caller
' runs it. On the read path, GetEmailLogLinesByStatus returns a DataSet and Populate_EmailLogLines
' turns one row per call into a line, using NzLong so NULL or non-numeric cells become 0.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The lines of the e-mail log ([EmailLogLines], one mail per line under an [EmailLogHeader],
''' its receivers in [EmailLogLineAddress]). Statuses are EMAILLOGDETAIL_STATUS entries
''' (clsEmailLogLineStatusVar).
''' </summary>
Public Class clsEmailLogLines

    ''' <summary>
    ''' Val turns a missing or non-numeric lookup result into 0 instead of throwing, so "12" gives
    ''' 12 and "" gives 0.
    ''' </summary>
    Private Shared Function StatusID(ByVal eStatus As EnumEmailLogDetailStatus, ByVal typConnection As IConnectionVars) As Long
        Return CLng(Val(clsEmailLogLineStatusVar.GetValue(eStatus, typConnection, ReturnTypes.ID)))
    End Function

    ''' <summary>
    ''' The INSERT of one line. sSQLLogHeaderID names a T-SQL variable holding the header's ID
    ''' (same batch as the header insert); when empty the line's HeaderID is used.
    ''' </summary>
    Public Shared Function GetSQL_Insert_EmailLogLines(ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As IConnectionVars, Optional ByVal sSQLLogHeaderID As String = "") As String
        Dim sSQL As String = ""
        Try
            With typEmailLogLines
                sSQL = " INSERT INTO [EmailLogLines] "
                sSQL &= " ( [HeaderID], [RefID], [Subject], [Sender], [CC], [BCC], [TypeID], [ReplyTo], [RefNo], [LastUpdated], [LastUserID], [StatusID], [Emailbody] "
                sSQL &= ", [NumField1], [NumField2], [NumField3], [TextField1], [TextField2], [TextField3], [GroupID], [GroupStatusID], [ScheduleTime], [SendAsOneEmail] ) "
                sSQL &= " VALUES ( "
                ' sSQLLogHeaderID is pasted in raw, so it must be a variable name declared earlier
                ' in the same batch, such as "@HeaderID". Any text given here becomes part of the
                ' VALUES list verbatim.
                If sSQLLogHeaderID <> "" Then sSQL &= sSQLLogHeaderID Else sSQL &= CStr(.HeaderID)
                ' The numeric IDs are concatenated directly, while every text column goes through
                ' Str2SQL.
                sSQL &= ", " & .RefID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Subject)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Sender)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CC)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BCC)
                sSQL &= ", " & .TypeID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ReplyTo)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.RefNo)
                ' LastUpdated comes from the server clock, never from the object.
                sSQL &= ", GETDATE() "
                sSQL &= ", " & .LastUserID
                sSQL &= ", " & .StatusID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Emailbody)
                ' Str always uses a period as the decimal separator whatever the regional setting,
                ' so 1.5 is written as " 1.5". The leading space that Str reserves for the sign
                ' does not affect the SQL.
                sSQL &= ", " & Str(.NumField1)
                sSQL &= ", " & Str(.NumField2)
                sSQL &= ", " & Str(.NumField3)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField1)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField2)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField3)
                sSQL &= ", " & .GroupID
                sSQL &= ", " & .GroupStatusID
                ' Date.MinValue means no schedule and is stored as NULL.
                If .ScheduleTime = Date.MinValue Then sSQL &= ", NULL" Else sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ScheduleTime)
                sSQL &= ", " & CInt(.SendAsOneEmail)
                ' The trailing line break lets the caller join this statement with others, such as
                ' the header insert, into one batch.
                sSQL &= " ) " & vbCrLf
            End With
        Catch ex As Exception
            ' On any exception the caller still gets runnable SQL that executes LogCriticalError
            ' with this method's name, instead of a partly built INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Unlike the insert, every value travels as a parameter in htParameters, which is replaced on
    ''' each successful call. LastUserID is taken from the connection's current user, not from the
    ''' line. Text fields that are Nothing are sent as "". If .ID matches no row, the statement
    ''' changes nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_EmailLogLines(ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As IConnectionVars, ByRef htParameters As Hashtable) As String
        Dim sSQL As String = ""
        Try
            With typEmailLogLines
                sSQL = " UPDATE [EmailLogLines] SET "
                sSQL &= "  [HeaderID] = @HeaderID"
                sSQL &= ", [RefID] = @RefID"
                sSQL &= ", [Subject] = @Subject"
                sSQL &= ", [Sender] = @Sender"
                sSQL &= ", [CC] = @CC"
                sSQL &= ", [BCC] = @BCC"
                sSQL &= ", [TypeID] = @TypeID"
                sSQL &= ", [ReplyTo] = @ReplyTo"
                sSQL &= ", [RefNo] = @RefNo"
                sSQL &= ", [LastUpdated] = GETDATE() "
                sSQL &= ", [LastUserID] = @LastUserID"
                sSQL &= ", [StatusID] = @StatusID"
                sSQL &= ", [Emailbody] = @Emailbody"
                sSQL &= ", [NumField1] = @NumField1"
                sSQL &= ", [NumField2] = @NumField2"
                sSQL &= ", [NumField3] = @NumField3"
                sSQL &= ", [TextField1] = @TextField1"
                sSQL &= ", [TextField2] = @TextField2"
                sSQL &= ", [TextField3] = @TextField3"
                sSQL &= ", [GroupID] = @GroupID"
                sSQL &= ", [GroupStatusID] = @GroupStatusID"
                If .ScheduleTime = Date.MinValue Then sSQL &= ", [ScheduleTime] = NULL" Else sSQL &= ", [ScheduleTime] = @ScheduleTime"
                sSQL &= ", [SendAsOneEmail] = @SendAsOneEmail"
                sSQL &= " WHERE [ID] = @ID" & vbCrLf
                ' @ScheduleTime carries DBNull for any date in year 1900 or earlier, so an unset
                ' date is never sent as a real value.
                htParameters = New Hashtable From {{"@HeaderID", .HeaderID}, {"@RefID", .RefID}, {"@Subject", If(.Subject, "")}, {"@Sender", If(.Sender, "")}, {"@CC", If(.CC, "")},
                    {"@BCC", If(.BCC, "")}, {"@TypeID", .TypeID}, {"@ReplyTo", If(.ReplyTo, "")}, {"@RefNo", If(.RefNo, "")}, {"@LastUserID", typConnection.chlHandler.UserID},
                    {"@StatusID", .StatusID}, {"@Emailbody", If(.Emailbody, "")}, {"@NumField1", .NumField1}, {"@NumField2", .NumField2}, {"@NumField3", .NumField3},
                    {"@TextField1", If(.TextField1, "")}, {"@TextField2", If(.TextField2, "")}, {"@TextField3", If(.TextField3, "")}, {"@GroupID", .GroupID},
                    {"@GroupStatusID", .GroupStatusID}, {"@ScheduleTime", If(.ScheduleTime.Year > 1900, CObj(.ScheduleTime), DBNull.Value)},
                    {"@SendAsOneEmail", CInt(.SendAsOneEmail)}, {"@ID", .ID}}
            End With
        Catch ex As Exception
            ' If the exception happens before htParameters is assigned, the ByRef argument keeps
            ' the caller's value, which is Nothing in SaveOrUpdateEmailLogLines.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Saves the lines (update when they have an ID, else insert) with their addresses, all in one
    ''' transaction. An empty list saves nothing and returns False.
    ''' </summary>
    Public Shared Function SaveOrUpdateEmailLogLines(ByVal lstEmailLogLines As List(Of cls_EmailLogLines), ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' This check runs before any transaction is opened, so an empty call leaves the
            ' connection untouched.
            If lstEmailLogLines Is Nothing OrElse lstEmailLogLines.Count = 0 Then Return False
            If Not typConnection.dbcConnector.BeginTransaction() Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
            ' bReturn starts True, so a loop where every line succeeds reaches the commit.
            bReturn = True
            For Each typLine As cls_EmailLogLines In lstEmailLogLines
                ' An ID above 0 marks an existing row. Zero or negative means the line is new.
                If typLine.ID > 0 Then
                    Dim htParameters As Hashtable = Nothing
                    ' VB evaluates arguments left to right, so GetSQL_Update fills htParameters
                    ' through ByRef before the second argument reads it.
                    bReturn = typConnection.dbcConnector.ExecTransaction(GetSQL_Update_EmailLogLines(typLine, typConnection, htParameters), htParameters)
                Else
                    ' The default user is applied only to inserts, because the update always takes
                    ' the current user itself.
                    If typLine.LastUserID = 0 Then typLine.LastUserID = typConnection.chlHandler.UserID
                    bReturn = typConnection.dbcConnector.ExecTransaction(GetSQL_Insert_EmailLogLines(typLine, typConnection, ""))
                    ' The identity is read immediately after the insert, so the addresses saved
                    ' next can be linked to the new line ID.
                    If bReturn Then typLine.ID = typConnection.dbcConnector.Identity
                End If
                ' Addresses are saved only for a line that was itself written.
                If bReturn Then bReturn = clsEmailLogLineAddress.SaveEmailLogLineAddress(typLine, typConnection)
                ' The first failure stops the loop, and the remaining lines are not attempted.
                If Not bReturn Then Exit For
            Next
            ' The commit runs only when every line and address succeeded. A failed commit is
            ' rolled back and reported like any other failure.
            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception also rolls the whole batch back, so no line of the list is kept.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>Sets the line's status, and the group status of the line and of the lines of its group (GroupID > 0).</summary>
    Public Shared Function UpdateEmailLogLine_StatusAndGroupStatus(ByVal lEmailLogLineID As Long, ByVal eStatus As EnumEmailLogDetailStatus, ByVal typConnection As IConnectionVars) As Boolean
        Dim lStatusID As Long = StatusID(eStatus, typConnection)
        Dim sSQL As String = ""
        sSQL = " UPDATE [EmailLogLines] SET [StatusID] = @StatusID, [LastUpdated] = GETDATE(), [LastUserID] = @LastUserID WHERE [ID] = @ID" & vbCrLf
        sSQL &= " UPDATE [EmailLogLines] SET [GroupStatusID] = @StatusID WHERE [ID] = @ID"
        sSQL &= " OR ([GroupID] > 0 AND [GroupID] = (SELECT [GroupID] FROM [EmailLogLines] WHERE [ID] = @ID)) " & vbCrLf
        Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL, New Hashtable From {{"@StatusID", lStatusID}, {"@LastUserID", typConnection.chlHandler.UserID}, {"@ID", lEmailLogLineID}})
    End Function

    ''' <summary>The SQL that puts lines (sLineCondition selects them) and their addresses back to Waiting, so they are sent again.</summary>
    Private Shared Function GetSQL_Resend(ByVal sLineCondition As String, ByVal typConnection As IConnectionVars) As String
        ' The Waiting ID is written as a literal. Both statements use sLineCondition, so it must
        ' be a WHERE fragment that is valid against [EmailLogLines] alone. For example, "
        ' [HeaderID] = 5" resets every line of header 5 and every address of those lines.
        Dim lWaitingID As Long = StatusID(EnumEmailLogDetailStatus.Waiting, typConnection)
        Dim sSQL As String = ""
        sSQL = " UPDATE [EmailLogLineAddress] SET [StatusID] = " & lWaitingID & " WHERE [EmailLogLineID] IN (SELECT [ID] FROM [EmailLogLines] WHERE " & sLineCondition & ") " & vbCrLf
        sSQL &= " UPDATE [EmailLogLines] SET [StatusID] = " & lWaitingID & ", [GroupStatusID] = " & lWaitingID & ", [LastUpdated] = GETDATE(), [LastUserID] = " & typConnection.chlHandler.UserID & " WHERE " & sLineCondition & vbCrLf
        Return sSQL
    End Function

    Public Shared Function GetSQL_Resend_EmailLogLines(ByVal lEmailLogLineID As Long, ByVal typConnection As IConnectionVars) As String
        Return GetSQL_Resend(" [ID] = " & lEmailLogLineID, typConnection)
    End Function

    Public Shared Function GetSQL_Resend_EmailLogLines_ByLogHeaderID(ByVal lEmailLogHeaderID As Long, ByVal typConnection As IConnectionVars) As String
        Return GetSQL_Resend(" [HeaderID] = " & lEmailLogHeaderID, typConnection)
    End Function

    ''' <summary>Only the listed addresses go back to Waiting, with their lines.</summary>
    Public Shared Function GetSQL_Resend_EmailLogLines_ByLogLineAddressID(ByVal lstEmailLogAddressID As List(Of Long), ByVal typConnection As IConnectionVars) As String
        ' An empty or missing list returns "" instead of SQL with an empty IN list.
        If lstEmailLogAddressID Is Nothing OrElse lstEmailLogAddressID.Count = 0 Then Return ""
        Dim lWaitingID As Long = StatusID(EnumEmailLogDetailStatus.Waiting, typConnection)
        ' For the IDs {3, 7, 9} this produces "3, 7, 9", which both IN lists reuse. Only lines
        ' owning a listed address are reset, and their other addresses keep their status. Unlike
        ' GetSQL_Resend, LastUserID is left as it was.
        Dim sIDs As String = String.Join(", ", lstEmailLogAddressID)
        Dim sSQL As String = ""
        sSQL = " UPDATE [EmailLogLineAddress] SET [StatusID] = " & lWaitingID & " WHERE [ID] IN (" & sIDs & ") " & vbCrLf
        sSQL &= " UPDATE [EmailLogLines] SET [StatusID] = " & lWaitingID & ", [GroupStatusID] = " & lWaitingID & ", [LastUpdated] = GETDATE() WHERE [ID] IN (SELECT [EmailLogLineID] FROM [EmailLogLineAddress] WHERE [ID] IN (" & sIDs & ")) " & vbCrLf
        Return sSQL
    End Function

    ''' <summary>The lines in the status, oldest first, with their header's EmailAndExportType as HeaderEmailAndExportType.</summary>
    Public Shared Function GetEmailLogLinesByStatus(ByVal eStatus As EnumEmailLogDetailStatus, ByVal typConnection As IConnectionVars) As DataSet
        ' The INNER JOIN drops lines whose HeaderID has no header row. The result table is named
        ' "Table".
        Dim sSQL As String = ""
        sSQL = " SELECT [EmailLogLines].*, [EmailLogHeader].[EmailAndExportType] AS [HeaderEmailAndExportType] "
        sSQL &= " FROM [EmailLogLines] "
        sSQL &= " INNER JOIN [EmailLogHeader] ON [EmailLogHeader].[ID] = [EmailLogLines].[HeaderID] "
        sSQL &= " WHERE [EmailLogLines].[StatusID] = @StatusID"
        sSQL &= " ORDER BY [EmailLogLines].[ID] "
        Return typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@StatusID", StatusID(eStatus, typConnection)}})
    End Function

    ''' <summary>The line of row iRow of the dataset's first table, with its addresses.</summary>
    Public Shared Function Populate_EmailLogLines(ByVal dtsData As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_EmailLogLines
        ' A line object is always returned. After an error, including iRow being out of range, it
        ' holds whatever was filled before the failure, so callers can only tell by its ID.
        Dim typLine As New cls_EmailLogLines
        Try
            Dim drwRow As DataRow = dtsData.Tables(0).Rows(iRow)
            With typLine
                ' ID uses CLng directly, so a NULL ID throws and reaches the catch. The other
                ' columns go through NzLong or ToString, so NULL becomes 0 or "".
                .ID = CLng(drwRow("ID"))
                .HeaderID = NzLong(drwRow("HeaderID"))
                .RefID = NzLong(drwRow("RefID"))
                .Subject = drwRow("Subject").ToString
                .Sender = drwRow("Sender").ToString
                .CC = drwRow("CC").ToString
                .BCC = drwRow("BCC").ToString
                .TypeID = NzLong(drwRow("TypeID"))
                .ReplyTo = drwRow("ReplyTo").ToString
                .RefNo = drwRow("RefNo").ToString
                ' When the column is NULL, LastUpdated keeps the object's default value, and
                ' ScheduleTime does the same below.
                If Not IsDBNull(drwRow("LastUpdated")) Then .LastUpdated = CDate(drwRow("LastUpdated"))
                .LastUserID = NzLong(drwRow("LastUserID"))
                .StatusID = NzLong(drwRow("StatusID"))
                .Emailbody = drwRow("Emailbody").ToString
                ' Val reads the leading number of the text. A NULL cell gives "", which becomes 0.
                .NumField1 = Val(drwRow("NumField1").ToString)
                .NumField2 = Val(drwRow("NumField2").ToString)
                .NumField3 = Val(drwRow("NumField3").ToString)
                .TextField1 = drwRow("TextField1").ToString
                .TextField2 = drwRow("TextField2").ToString
                .TextField3 = drwRow("TextField3").ToString
                .GroupID = NzLong(drwRow("GroupID"))
                .GroupStatusID = NzLong(drwRow("GroupStatusID"))
                If Not IsDBNull(drwRow("ScheduleTime")) Then .ScheduleTime = CDate(drwRow("ScheduleTime"))
                .SendAsOneEmail = CType(CInt(NzLong(drwRow("SendAsOneEmail"))), YesNoType)
                ' This column exists only when the query aliased it, as GetEmailLogLinesByStatus
                ' does. Other datasets leave the field untouched.
                If dtsData.Tables(0).Columns.Contains("HeaderEmailAndExportType") Then ._HeaderEmailAndExportType = CInt(NzLong(drwRow("HeaderEmailAndExportType")))
            End With
            ' Each populated line runs its own address query, so filling N lines costs N extra
            ' queries.
            Dim dtsAddress As DataSet = typConnection.dbcConnector.GetDataSet(clsEmailLogLineAddress.GetSQL_EmailLogLineAddress(typConnection, " WHERE [EmailLogLineID] = @EmailLogLineID"), "Table", New Hashtable From {{"@EmailLogLineID", typLine.ID}})
            ' Addresses are added only when the query returned rows without error (_False).
            ' Otherwise the list stays as the new object built it.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsAddress) = TrueFalseErrorType._False Then
                For Each drwAddress As DataRow In dtsAddress.Tables(0).Rows
                    typLine.Addresses.Add(clsEmailLogLineAddress.Populate_EmailLogLineAddress(drwAddress, typConnection))
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLine
    End Function

    ''' <summary>
    ''' DBNull and Nothing give 0, "12abc" gives 12, and "2.5" gives 2, because CLng rounds halves
    ''' to the even number.
    ''' </summary>
    Private Shared Function NzLong(ByVal oValue As Object) As Long
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
        Return CLng(Val(oValue.ToString))
    End Function

End Class
