' Turns queued SMS log rows into sent text messages in two stages, and also creates or removes
' queue entries for consignment and next-job events. The first stage fills in each new log's text
' from its active template and mail-merge data, and writes one line row for each phone number that
' passes the prefix rules. The second stage reads pending lines from the last 12 hours, groups
' them into logs and sends each group through the Twilio or MessageMedia sender. ProcessSMSLog
' runs both stages in that order, so logs filled in by the first are sent by the second in the
' same run. The creation helpers call the same recipient lookup beforehand, so no log is queued
' when nobody can receive it.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Every public entry point takes the connection as an argument, and every helper receives the same
''' instance, so database access and error reporting share one handler for the whole run.
''' </summary>
Public Class clsSendSMS
    ''' <summary>
    ''' Raised by ProcessSMSLog once the run ends, whether or not an exception was caught.
    ''' </summary>
    Public Event SendingProcessCompleted(sender As Object, e As EventArgs)
    Private Shared _typConnection As IConnectionVars

    ''' <summary>
    ''' Drives one full run and then closes and disposes the caller's connection. The caller must
    ''' not reuse typConnection after this returns.
    ''' </summary>
    Public Sub ProcessSMSLog(typConnection As IConnectionVars)
        Try
            ' Called before any sending, because SendPendingMessages later reads
            ' clsTestingMode.TestingMode to decide whether every number is replaced by the test
            ' receiver.
            Call Mod_GlobalVariables.SetTestingModeInfo(typConnection, True)

            ' Must run before SendPendingMessages. Only logs whose message and line rows exist at
            ' this point are picked up by the send query.
            Call PopulateDetails(typConnection)
            Call SendPendingMessages(typConnection)

            ' When the connector is missing it cannot be closed, so the problem goes to the
            ' Windows event log instead of the handler.
            If typConnection.dbcConnector IsNot Nothing Then
                typConnection.dbcConnector.CloseDatabase()
                typConnection.Dispose()
            Else
                ' Creating an event source needs elevated rights, so this line can throw when the
                ' source is not yet registered. That exception lands in the Catch block below.
                If Not EventLog.SourceExists("LANTAVIA") Then EventLog.CreateEventSource("LANTAVIA", "Application")
                Using evlEventLog As New EventLog("Application", ".", "LANTAVIA")
                    evlEventLog.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod().Name & vbNewLine &
                                           My.Application.Info.DirectoryPath & vbNewLine &
                                           " Connection was already disposed", EventLogEntryType.Error)
                End Using
            End If
        Catch ex As Exception
            ' When no error handler is available, the error is written to the Windows Application
            ' event log under the LANTAVIA source instead.
            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then
                ' Builds the event log text from the method name, the application folder, whether
                ' the connection object exists, and the full exception text.
                Dim sInfo = ""
                sInfo = System.Reflection.MethodBase.GetCurrentMethod().Name & vbNewLine &
                        My.Application.Info.DirectoryPath & vbNewLine &
                        " Unable to use chlHandler, typConnection "
                If typConnection IsNot Nothing Then
                    sInfo &= " is not nothing "
                Else
                    sInfo &= " is nothing "
                End If
                sInfo &= String.Format(", error received is: {0}{1}", Environment.NewLine, ex)
                If Not EventLog.SourceExists("LANTAVIA") Then EventLog.CreateEventSource("LANTAVIA", "Application")
                Using evlEventLog As New EventLog("Application", ".", "LANTAVIA")
                    evlEventLog.WriteEntry(sInfo, EventLogEntryType.Error)
                End Using
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End If
        End Try
        ' Sits outside the Try, so listeners are notified even after a failure. They cannot tell
        ' success from failure through this event.
        RaiseEvent SendingProcessCompleted(Me, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Takes every log that has no message text yet, merges its template, resolves its recipients
    ''' and writes the status, message and line rows in one transaction for each log. When the merge
    ''' or the recipient lookup fails, the row is left unchanged and will be selected again on the
    ''' next run, unless GetSMSRecipients has already marked it Incomplete.
    ''' </summary>
    Private Shared Sub PopulateDetails(typConnection As IConnectionVars)
        Try
            Dim sSQL As String = ""
            Dim sMessage As String = ""

            Dim dtsMessage As DataSet
            Dim enuDataReturnStatus As TrueFalseErrorType

            Dim lstRecipients As New List(Of String)

            ' The inner join keeps only document types that have an active template. A log whose
            ' template is missing or inactive is never filled in.
            sSQL = "SELECT SMSLog.ID, SMSLog.DocumentID,  SMSLog.DocumentTypeID, SMSLog.DocumentID_2, SMSTemplate.Message, SMSTemplate.ReceiverTelephoneTypeID "
            sSQL &= " FROM SMSLog "
            sSQL &= " INNER JOIN SMSTemplate ON SMSTemplate.TemplateForID = SMSLog.DocumentTypeID AND SMSTemplate.Active = 1"
            ' An empty or null Message marks a log as not yet processed. Logs already marked
            ' Incomplete are excluded so that failed ones are not retried endlessly.
            sSQL &= " WHERE ISNULL(SMSLog.Message,'') = '' AND StatusID <> " & clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.Incomplete, ReturnTypes.NumField1, False)
            dtsMessage = typConnection.dbcConnector.GetDataSet(sSQL)

            enuDataReturnStatus = typConnection.dbcConnector.DatasetIsEmpty(dtsMessage)
            If enuDataReturnStatus = TrueFalseErrorType.Exception Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Exit Sub
            End If

            ' Each log is handled and committed separately, so an error in one row's SQL does not
            ' roll back the rows already done.
            For Each drwRow As DataRow In dtsMessage.Tables(0).Rows
                sMessage = drwRow("Message").ToString()
                ' sMessage is passed ByRef and holds the merged text afterwards. When the merge
                ' data has no rows it keeps the raw template text.
                If PopulateMessageVariables(sMessage, CLng(drwRow("DocumentTypeID")), CLng(drwRow("DocumentID")), typConnection, CLng(drwRow("DocumentID_2"))) Then
                    lstRecipients = New List(Of String)

                    ' The recipient list is rebuilt for each row and filled in place by
                    ' GetSMSRecipients. A False result means that function has already reported
                    ' the problem or updated the log.
                    If GetSMSRecipients(CLng(drwRow("ID")), CLng(drwRow("DocumentTypeID")), CLng(drwRow("DocumentID")), CLng(drwRow("ReceiverTelephoneTypeID")), CLng(drwRow("DocumentID_2")), lstRecipients, typConnection) Then

                        ' The list can be empty here even after a True result, when the prefix
                        ' rules removed every number. The log is then closed as Incomplete, but
                        ' the merged text is still saved.
                        If lstRecipients.Count = 0 Then
                            sSQL = "UPDATE SMSLog SET StatusID = " & clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.Incomplete, ReturnTypes.NumField1, False)
                            sSQL &= " , LastUpdated = GetDate(), ErrorMessage = 'No recipients found.', Message = " & typConnection.dbcConnector.Str2SQL(sMessage)
                            sSQL &= " WHERE ID = " & drwRow("ID")
                        Else
                            ' The status update and all line inserts go into one batch string, so
                            ' the log only becomes Pending together with its lines.
                            sSQL = "UPDATE SMSLog SET StatusID = " & clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.Pending, ReturnTypes.NumField1, False)
                            sSQL &= " , LastUpdated = GetDate(), Message = " & typConnection.dbcConnector.Str2SQL(sMessage)
                            sSQL &= " WHERE ID = " & drwRow("ID")

                            ' The IF NOT EXISTS guard makes the batch safe to repeat. Running it
                            ' twice for log 10 and the same number inserts only one SMSLogLine
                            ' row.
                            For Each sRecipient As String In lstRecipients
                                sSQL &= " IF NOT EXISTS (SELECT SMSLogID FROM SMSLogLine WHERE SMSLogID = " & drwRow("ID") & " AND TelephoneNo = " & typConnection.dbcConnector.Str2SQL(sRecipient) & ")"
                                sSQL &= " BEGIN "
                                sSQL &= " INSERT INTO SMSLogLine(SMSLogID, TelephoneNo, StatusID, LastUserID, LastUpdated) "
                                sSQL &= " VALUES(" & drwRow("ID") & ", " & typConnection.dbcConnector.Str2SQL(sRecipient)
                                sSQL &= ", " & clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending, ReturnTypes.NumField1, False)
                                sSQL &= ", " & typConnection.chlHandler.UserID & ", GetDate())"
                                sSQL &= " END "
                            Next
                        End If

                        ' Runs the whole combined batch for this one log.
                        Call clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
                    End If
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces every &lt;&lt;ColumnName&gt;&gt; placeholder with the matching column from the
    ''' first row of the mail-merge view. It returns False only when no data table could be obtained
    ''' or an exception occurred. Placeholders with no matching column stay in the text unchanged.
    ''' </summary>
    Private Shared Function PopulateMessageVariables(ByRef sMessage As String, lDocumentTypeID As Long, lDocumentID As Long, typConnection As IConnectionVars, Optional lDocumentID_2 As Long = 0) As Boolean
        Try
            Dim sbdMessage As System.Text.StringBuilder

            ' The SMS document type is mapped to an export/mailing type through the
            ' EXPORT_MAILING_TYPE parameter's TextField1, and that type selects the merge query.
            Dim dtvAllColumns As DataView = clsMailMerge.GetMailMergeData(CType(clsParamVar.GetEnum(typConnection, "EXPORT_MAILING_TYPE", lDocumentTypeID, ReturnTypes.TextField1, False), EnumEmailAndExportType), lDocumentID, typConnection, lDocumentID_2)
            ' A missing view or table means the merge query could not run, so the caller skips
            ' this log for now.
            If dtvAllColumns Is Nothing OrElse dtvAllColumns.Table Is Nothing Then
                Return False
            End If

            ' No data rows is treated as success, and the template text is returned with its
            ' placeholders intact.
            If dtvAllColumns.Count = 0 Then
                Return True
            End If

            sbdMessage = New System.Text.StringBuilder(sMessage)

            ' Uses only row 0. When the merge query returns several rows, every later row is
            ' ignored.
            For Each dcmColumn As DataColumn In dtvAllColumns.Table.Columns
                ' Any nonzero time of day is printed with the date. A value at exactly midnight
                ' prints as a short date without its time.
                If Not IsDBNull(dtvAllColumns(0)(dcmColumn.ColumnName)) AndAlso (dcmColumn.DataType.Name = "DateTime" Or dcmColumn.DataType.Name = "Date") Then
                    If CDate(dtvAllColumns(0)(dcmColumn.ColumnName)).TimeOfDay > TimeSpan.Zero Then
                        sbdMessage.Replace("<<" & dcmColumn.ColumnName & ">>", typConnection.mlpProcessor.FormatDate(CDate(dtvAllColumns(0)(dcmColumn.ColumnName)), "DATE_AndTime"))
                    Else
                        sbdMessage.Replace("<<" & dcmColumn.ColumnName & ">>", typConnection.mlpProcessor.FormatDate(CDate(dtvAllColumns(0)(dcmColumn.ColumnName)), "DATE_Short"))
                    End If
                Else
                    ' Null values become empty text, because ToString on DBNull gives an empty
                    ' string. For example, "Ref <<Ref>>" with a null Ref becomes "Ref ".
                    sbdMessage.Replace("<<" & dcmColumn.ColumnName & ">>", dtvAllColumns(0)(dcmColumn.ColumnName).ToString())
                End If
            Next

            sMessage = sbdMessage.ToString()

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fills lstRecipients in place and returns True when a recipient list was produced, even one
    ''' left empty after the prefix rules. On a configuration or lookup failure it marks the log
    ''' Incomplete and returns False. The creation helpers pass -1 as lSMSLogID, so their failure
    ''' updates target ID -1.
    ''' </summary>
    Private Shared Function GetSMSRecipients(lSMSLogID As Long, lDocumentTypeID As Long, lDocumentID As Long, lTelephoneTypeID As Long, lDocumentID_2 As Long, lstRecipients As List(Of String), typConnection As IConnectionVars) As Boolean
        Try
            Dim lngRecipientQueryID As Long
            Dim sSQL As String = ""
            Dim dtsRecipients As DataSet
            Dim enuDataReturnStatus As TrueFalseErrorType
            Dim sError As String = ""

            Dim lstToBeRemoved As New List(Of String)
            Dim lstToBeAdded As New List(Of String)
            Dim lstMobilesToBeReplaced As New List(Of cls_Param)
            Dim bMobileFormatFound As Boolean

            ' Notification-type documents take their numbers from the notification's recipients.
            ' Every other type runs a configurable query.
            If clsNotification.ExportAndMailingTypeIsNotificationType(Convert.ToInt64(clsParamVar.GetNumericValue(typConnection, "EXPORT_MAILING_TYPE", ReturnTypes.ID, lDocumentTypeID, ReturnTypes.TextField1, False, False))) Then
                ' For notification types, lDocumentID is used as the NotificationID.
                Dim lstRecipient As List(Of cls_NotificationRecipient) = clsNotificationRecipient.GetNotificationRecipientList($" WHERE NotificationID = {lDocumentID}", typConnection)
                If lstRecipient IsNot Nothing AndAlso lstRecipient.Count > 0 Then
                    For Each objRecipient As cls_NotificationRecipient In lstRecipient
                        If Not String.IsNullOrEmpty(objRecipient.Phone) Then
                            lstRecipients.Add(objRecipient.Phone)
                        End If
                    Next
                End If
                ' An empty phone list counts as a failure here, unlike the query path, where an
                ' empty result is handled by its own case.
                If lstRecipients.Count <= 0 Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "Unable to determine notification receivers, please ensure debtor and sender/receiver phone sms details are correctly setup.", MsgBoxStyle.Critical)
                    sSQL = "UPDATE SMSLog SET ErrorMessage = 'Unable to determine notification recipients', StatusID = " & clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.Incomplete, ReturnTypes.NumField1, False)
                    sSQL &= ", LastUpdated = GetDate() WHERE ID = " & lSMSLogID
                    typConnection.dbcConnector.ExecSQL(sSQL)

                    Return False
                End If
            Else
                'EXPORT_MAILING_TYPE TextField21 - allows a query to be selected to return a table of TelephoneNo
                lngRecipientQueryID = Convert.ToInt64(clsParamVar.GetNumericValue(typConnection, "EXPORT_MAILING_TYPE", ReturnTypes.ID, lDocumentTypeID, ReturnTypes.TextField21, False, False))

                ' A zero ID means no recipient query is configured for this document type in
                ' TextField21.
                If lngRecipientQueryID = 0 Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "Unable to determine receivers, please configure export_mailing_type with a receiver SQL", MsgBoxStyle.Critical)
                    sSQL = "UPDATE SMSLog SET ErrorMessage = 'Unable to determine recipients', StatusID = " & clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.Incomplete, ReturnTypes.NumField1, False)
                    sSQL &= ", LastUpdated = GetDate() WHERE ID = " & lSMSLogID
                    typConnection.dbcConnector.ExecSQL(sSQL)

                    Return False
                Else
                    ' The stored query may use %DocumentID%, %DocumentID_2% and %TelephoneTypeID%
                    ' placeholders, which are replaced with the numeric IDs. For example, "...
                    ' WHERE ConsignmentID = %DocumentID%" with document 55 becomes "... WHERE
                    ' ConsignmentID = 55".
                    sSQL = clsGridInfo.GetSQLStatement("WHERE ID = " & lngRecipientQueryID, typConnection).SQL_Statement
                    sSQL = sSQL.Replace("%DocumentID%", lDocumentID)
                    sSQL = sSQL.Replace("%DocumentID_2%", lDocumentID_2)
                    sSQL = sSQL.Replace("%TelephoneTypeID%", lTelephoneTypeID)
                    dtsRecipients = typConnection.dbcConnector.GetDataSet(sSQL)

                    enuDataReturnStatus = typConnection.dbcConnector.DatasetIsEmpty(dtsRecipients)
                    ' An Exception result reports the error without touching the log. An empty
                    ' result marks the log Incomplete. Only a populated result adds numbers.
                    Select Case enuDataReturnStatus
                        Case TrueFalseErrorType.Exception
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                            Return False

                        Case TrueFalseErrorType.True
                            sSQL = "UPDATE SMSLog SET ErrorMessage = 'Unable to determine recipients', StatusID = " & clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.Incomplete, ReturnTypes.NumField1, False)
                            sSQL &= ", LastUpdated = GetDate() WHERE ID = " & lSMSLogID
                            typConnection.dbcConnector.ExecSQL(sSQL)

                            Return False
                        Case TrueFalseErrorType.False
                            ' The query must return a TelephoneNo column. Blank values are
                            ' skipped, and the same number is never added twice.
                            For Each dtrRecipient As DataRow In dtsRecipients.Tables(0).Rows
                                If dtrRecipient("TelephoneNo").ToString() = "" Then Continue For
                                sError = dtrRecipient("TelephoneNo")
                                ' One cell may hold several numbers separated by commas or
                                ' semicolons. "111, 222;111" yields "111" and "222", each trimmed.
                                If sError.Contains(",") OrElse sError.Contains(";") Then
                                    Dim lstSplits = sError.Split(New Char() {","c, ";"c})
                                    If lstSplits.Length = 0 Then sError.Contains(";")

                                    For Each sSplitString As String In lstSplits
                                        sError = sSplitString
                                        If Not lstRecipients.Contains(sError.Trim()) Then
                                            lstRecipients.Add(sError.Trim())
                                        End If
                                    Next
                                Else
                                    sError = dtrRecipient("TelephoneNo").ToString().Trim()
                                    If Not lstRecipients.Contains(sError) Then
                                        lstRecipients.Add(sError)
                                    End If
                                End If
                            Next
                    End Select
                End If
            End If

            'lets have a look at the formatting of the telephone numbers and switch their prefixes as set up in MOBILE_FORMATS
            lstMobilesToBeReplaced = clsParamVar.GetParamList_Condition(typConnection, "MOBILE_FORMATS", "")
            ' Changes are collected in two side lists, because adding to or removing from
            ' lstRecipients while For Each walks it would throw.
            For Each sTelephoneNo As String In lstRecipients
                bMobileFormatFound = False

                ' Each MOBILE_FORMATS entry holds a prefix to convert in Description and the
                ' accepted target prefix in TextField1.
                For Each prmMobile As cls_Param In lstMobilesToBeReplaced
                    If sTelephoneNo.StartsWith(prmMobile.Description) Then
                        bMobileFormatFound = True
                        lstToBeRemoved.Add(sTelephoneNo)
                        ' Only the first occurrence of the prefix is swapped, using
                        ' case-insensitive text comparison. With Description "P" and TextField1
                        ' "Q", "P123" is queued for removal and "Q123" is queued for addition.
                        lstToBeAdded.Add(Replace(sTelephoneNo, prmMobile.Description, prmMobile.TextField1, 1, 1, CompareMethod.Text))
                    End If
                    ' A number that already starts with an accepted target prefix is kept as it
                    ' is.
                    If sTelephoneNo.StartsWith(prmMobile.TextField1) Then bMobileFormatFound = True
                Next

                'We are not going to send this SMS, so delete it.....
                If Not bMobileFormatFound Then
                    ' A number that matches neither prefix of any entry is dropped. With no
                    ' MOBILE_FORMATS entries at all, every number is dropped.
                    lstToBeRemoved.Add(sTelephoneNo)
                End If
            Next
            ' Removal runs before addition, so a converted number is replaced rather than deleted
            ' after being added.
            For Each sTelephoneNo As String In lstToBeRemoved
                lstRecipients.Remove(sTelephoneNo)
            Next
            For Each sTelephoneNo As String In lstToBeAdded
                lstRecipients.Add(sTelephoneNo)
            Next

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads every pending line of every pending log, rebuilds the log objects with their lines,
    ''' and hands them to a provider sender in batches that share one SMS setup.
    ''' </summary>
    Private Shared Sub SendPendingMessages(typConnection As IConnectionVars)
        Dim lngOldID As Long
        Try
            Dim sSQL As String = ""
            Dim dtsAllPending As DataSet
            Dim objSMSLog As New cls_SMSLog
            Dim objSMSLogLine As cls_SMSLogLine
            Dim lstSMSLog As New List(Of cls_SMSLog)
            Dim sTestingModeMobile As String

            ' The provider class name and code come from the Param row referenced by the setup's
            ' NumField1. The setup itself comes from the template's SMSSetupID.
            sSQL = "SELECT SMSLog.*, P_Provider.TextField1 AS ClassName, P_Setup.ID AS SMSSetupID, "
            sSQL &= " P_Provider.ID AS SMSProviderID, P_Provider.Code As SMSProviderCode, SMSLogLine.TelephoneNo, SMSLogLine.ID AS LineID  "
            sSQL &= " FROM SMSLog "
            sSQL &= " INNER JOIN SMSTemplate on SMSTemplate.TemplateForID = SMSLog.DocumentTypeID "
            sSQL &= " INNER JOIN SMSLogLine ON SMSLogLine.SMSLogID = SMSLog.ID "
            sSQL &= " INNER JOIN Param AS P_Setup ON P_Setup.ID = SMSTemplate.SMSSetupID "
            sSQL &= " INNER JOIN Param AS P_Provider ON P_Provider.ID = P_Setup.NumField1 "
            sSQL &= " WHERE SMSLog.StatusID = " & clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.Pending, ReturnTypes.NumField1, False)
            sSQL &= " AND SMSLogLine.StatusID = " & clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending, ReturnTypes.NumField1, False)
            ' Logs older than 12 hours by the database clock are left unsent, even when still
            ' Pending.
            sSQL &= " AND SMSLog.CreateDate >= DATEADD(hh,-12,GETDATE()) "
            ' The ordering keeps all lines of one log next to each other. The loop below relies on
            ' this to build one log object per run of rows.
            sSQL &= " ORDER BY P_Provider.Code, SMSLog.ID, SMSLogLine.ID "
            dtsAllPending = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsAllPending)
                Case TrueFalseErrorType.Exception
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit Sub
                Case TrueFalseErrorType.False
                    'Don't do anything 
                Case TrueFalseErrorType.True
                    'No records to process.
                    Exit Sub
            End Select

            ' The test receiver comes from TextField3 of the TEST_SMS_RECEIVER preference, falling
            ' back to its Description when that field is blank.
            sTestingModeMobile = clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ReturnTypes.Code, "TEST_SMS_RECEIVER", ReturnTypes.TextField3).Trim() 'use the temp field as the number that can be contacted to test SMS
            If String.IsNullOrEmpty(sTestingModeMobile) Then
                sTestingModeMobile = clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ReturnTypes.Code, "TEST_SMS_RECEIVER", ReturnTypes.Description).Trim()

            End If
            ' Both senders are created up front and chosen per batch by comparing their
            ' ProviderCode, ignoring case and surrounding spaces, with sProvider.
            Dim objMessageMedia As New clsSendSMS_MessageMedia()
            Dim objTwilio As New clsSendSMS_Twilio()

            Dim sProvider As String = ""

            ' For example, rows for log 5 (setup 10, two lines), log 6 (setup 10) and log 7 (setup
            ' 11) give one send of logs 5 and 6 when log 7 starts, then a final send of log 7.
            For Each drwResx As DataRow In dtsAllPending.Tables(0).Rows

                ' A change in log ID closes the previous log, which is added to the batch if it
                ' was a real one, and starts a new log object.
                If drwResx("ID") <> objSMSLog.ID Then
                    If objSMSLog.ID > 0 Then
                        lstSMSLog.Add(objSMSLog)
                    End If
                    objSMSLog = clsSMSLog.Populate_SMSLog(drwResx, typConnection)
                    objSMSLog._SMSSetupID = drwResx("SMSSetupID")

                    ' The batch is sent when the setup changes, using the provider saved from the
                    ' previous group. It is sent before sProvider is overwritten below.
                    If lngOldID > 0 And lngOldID <> drwResx("SMSSetupID") Then
                        ' Any provider code other than Twilio's falls through to the MessageMedia
                        ' sender.
                        If sProvider.ToUpper().Trim() = objTwilio.ProviderCode.ToUpper().Trim() Then
                            Call objTwilio.SendSMS(lstSMSLog, typConnection)
                        ElseIf sProvider.ToUpper().Trim() = objMessageMedia.ProviderCode.ToUpper().Trim() Then
                            Call objMessageMedia.SendSMS(lstSMSLog, typConnection)
                        Else
                            Call objMessageMedia.SendSMS(lstSMSLog, typConnection)
                        End If

                        ' A fresh list is started, so the logs just sent are not sent again with
                        ' the next group.
                        lstSMSLog = New List(Of cls_SMSLog)
                    End If
                    sProvider = drwResx("SMSProviderCode")
                    lngOldID = drwResx("SMSSetupID")
                End If

                ' Each row adds one line to the current log, identified by its SMSLogLine ID, so
                ' the sender can update that line's status.
                objSMSLogLine = New cls_SMSLogLine
                objSMSLog.SMSLogLines.Add(objSMSLogLine)

                'Just put in my number for testing purposes
                If clsTestingMode.TestingMode Then
                    ' In testing mode every line goes to the test receiver, but keeps its own line
                    ' ID.
                    objSMSLogLine.TelephoneNo = sTestingModeMobile
                Else
                    objSMSLogLine.TelephoneNo = drwResx("TelephoneNo").ToString()
                End If
                objSMSLogLine.ID = drwResx("LineID")
            Next

            'Add last one......
            If objSMSLog.ID > 0 Then
                ' The loop only sends when the setup changes, so the last log and the last group
                ' are handled here.
                lstSMSLog.Add(objSMSLog)
            End If

            ' Uses the provider of the final group. An empty sProvider is impossible here, because
            ' the early exits above return when there are no rows.
            If sProvider.ToUpper().Trim() = objTwilio.ProviderCode.ToUpper().Trim() Then
                Call objTwilio.SendSMS(lstSMSLog, typConnection)
            ElseIf sProvider.ToUpper().Trim() = objMessageMedia.ProviderCode.ToUpper().Trim() Then
                Call objMessageMedia.SendSMS(lstSMSLog, typConnection)
            Else
                Call objMessageMedia.SendSMS(lstSMSLog, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the consignment-created log for one consignment and party, but only while it is
    ''' still in the Created status, so logs already being processed are kept. It returns True only
    ''' when a log was found and the delete succeeded.
    ''' </summary>
    Public Shared Function RemoveConsignmentCreatedSMSLog(typConnection As IConnectionVars, lConsignmentID As Long, lSenderOrReceiver As Long, bUseTransaction As Boolean) As Boolean
        RemoveConsignmentCreatedSMSLog = False
        Try
            ' Does nothing and returns False unless the freight tracking module is installed.
            If Not clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.eFreightTrack, typConnection, False) Then Exit Function
            If lConsignmentID <= 0 Then Exit Function

            ' The status ID is looked up in EMAILLOG_STATUS using EnumEmailLogDetailStatus.Created
            ' matched on TextField1.
            Dim lCreatedStatusID As Long = clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogDetailStatus.Created, ReturnTypes.TextField1, False)
            Dim lCreatedDocTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.eExport_CTC, ReturnTypes.TextField1, False)

            Dim objSMSTemplate As cls_SMSTemplate = clsSMSTemplate.GetSMSTemplate("WHERE TemplateForID = " & lCreatedDocTypeID, typConnection)
            ' Without a template for this document type no log could have been created, so there
            ' is nothing to delete.
            If objSMSTemplate.ID = 0 Then Return False

            Dim lDocumentTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.eExport_CTC, ReturnTypes.TextField1, False)

            If lDocumentTypeID <= 0 Then Exit Function
            ' lSenderOrReceiver is matched against DocumentID_2, so the sender's log and the
            ' receiver's log are removed separately.
            Dim objSMSLog As cls_SMSLog = clsSMSLog.GetSMSLog($" WHERE DocumentID = {lConsignmentID.ToString()} AND DocumentTypeID = {lDocumentTypeID.ToString()} AND DocumentID_2 = {lSenderOrReceiver.ToString()} AND StatusID IN ({lCreatedStatusID.ToString()})", typConnection)

            If objSMSLog.ID > 0 Then
                RemoveConsignmentCreatedSMSLog = clsSMSLog.DeleteSMSLog(objSMSLog, typConnection, bUseTransaction)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Queues a consignment-created SMS for one party, but only when the template exists and is
    ''' active and at least one number survives the recipient rules. If a log already exists for the
    ''' same consignment, type and party, in any status, it returns True without creating another.
    ''' </summary>
    Public Shared Function CreateConsignmentCreatedSMSLog(typConnection As IConnectionVars, lConsignmentID As Long, lSenderOrReceiver As Long, bUseTransaction As Boolean) As Boolean
        CreateConsignmentCreatedSMSLog = False
        Try

            If Not clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.eFreightTrack, typConnection, False) Then Exit Function
            If lConsignmentID <= 0 Then Exit Function

            ' The document type is the EXPORT_MAILING_TYPE row whose TextField1 matches
            ' eExport_CTC.
            Dim lDocumentTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.eExport_CTC, ReturnTypes.TextField1, False)
            Dim objSMSTemplate As cls_SMSTemplate = clsSMSTemplate.GetSMSTemplate("WHERE TemplateForID = " & lDocumentTypeID, typConnection)
            If objSMSTemplate.ID = 0 Then Return False
            If objSMSTemplate.Active = YesNoType.No Then Return False

            ' Holds the same lookup as lDocumentTypeID. It is passed where GetSMSRecipients
            ' expects the document type, and used as DocumentTypeID in the duplicate check.
            Dim lDocumentID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.eExport_CTC, ReturnTypes.TextField1, False)

            Dim lstRecipients As New List(Of String)
            ' Runs the full recipient lookup, including the prefix rules, as a check only. The
            ' list is thrown away, and PopulateDetails rebuilds it later.
            If GetSMSRecipients(-1, lDocumentID, lConsignmentID, objSMSTemplate.ReceiverTelephoneTypeID, lSenderOrReceiver, lstRecipients, typConnection) AndAlso lstRecipients.Count > 0 Then
                ' Makes repeated calls idempotent: an existing log counts as success.
                If clsSMSLog.GetSMSLog($" WHERE DocumentID = {lConsignmentID.ToString()} AND DocumentTypeID = {lDocumentID.ToString()} AND DocumentID_2 = {lSenderOrReceiver.ToString()}", typConnection).ID > 0 Then
                    CreateConsignmentCreatedSMSLog = True
                Else
                    CreateConsignmentCreatedSMSLog = clsSMSLog.CreateSMSLog(EnumEmailAndExportType.eExport_CTC, lConsignmentID, typConnection, lSenderOrReceiver, bUseTransaction)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Queues a next-job SMS for a consignment, with the manifest ID stored as the second document
    ''' ID. It needs the same active template and at least one recipient, but, unlike the
    ''' consignment-created helper, it does not check for an existing log.
    ''' </summary>
    Public Shared Function CreateNextJobSMSLog(typConnection As IConnectionVars, lConsignmentID As Long, lManifestID As Long, bUseTransaction As Boolean) As Boolean
        CreateNextJobSMSLog = False
        Try

            If Not clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.eFreightTrack, typConnection, False) Then Exit Function
            If lConsignmentID <= 0 Then Exit Function

            ' The document type is the EXPORT_MAILING_TYPE row whose TextField1 matches
            ' eExport_NextJob.
            Dim lDocumentTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.eExport_NextJob, ReturnTypes.TextField1, False)
            Dim objSMSTemplate As cls_SMSTemplate = clsSMSTemplate.GetSMSTemplate("WHERE TemplateForID = " & lDocumentTypeID, typConnection)
            If objSMSTemplate.ID = 0 Then Return False
            If objSMSTemplate.Active = YesNoType.No Then Return False

            Dim lDocumentID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.eExport_NextJob, ReturnTypes.TextField1, False)

            Dim lstRecipients As New List(Of String)
            ' The manifest ID fills %DocumentID_2% in the recipient query, so the numbers can
            ' depend on the manifest as well as the consignment.
            If GetSMSRecipients(-1, lDocumentID, lConsignmentID, objSMSTemplate.ReceiverTelephoneTypeID, lManifestID, lstRecipients, typConnection) AndAlso lstRecipients.Count > 0 Then
                CreateNextJobSMSLog = clsSMSLog.CreateSMSLog(EnumEmailAndExportType.eExport_NextJob, lConsignmentID, typConnection, lManifestID, bUseTransaction)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


End Class
