' Reads pending notifications, sends each one through the delivery channel its event setup names,
' and records the outcome. ProcessNotifications checks a client preference, runs the query from
' GetSQL_NotificationsToProcess and hands each row to ProcessNotification, adding the per-row
' clsProcessNotificationResult values into one total. ProcessNotification loads the notification,
' event and recipients and calls ExportNotification inside a database transaction. It then either
' marks the notification and recipients as sent, or writes back the attempt count, the last error
' and possibly a suspension. ExportNotification matches event setups per recipient and dispatches
' to file, email, SMS, API or FTP export, adding its messages to the caller's error list.
Imports System.Net
Imports System.Net.Security
Imports LANTAVIA.Entities

Public Class clsProcessNotification
    ''' <summary>
    ''' Guards the certificate callback set up at the start of ProcessNotifications; the callback is
    ''' installed whenever this flag is False.
    ''' </summary>
    Private Shared _bHaveInitialisedCertificate As Boolean
    ''' <summary>
    ''' Processes every notification returned by the pending query and adds the per-row counters,
    ''' exceptions and errors into one result. When the preference is off or no rows come back, the
    ''' default result from the constructor is returned.
    ''' </summary>
    Public Shared Function ProcessNotifications(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As clsProcessNotificationResult

        Dim typResult As New clsProcessNotificationResult
        typResult.Errors = New List(Of String)

        Try

            Dim bResult As Boolean = True
            Dim strSQL As String = ""

            If Not _bHaveInitialisedCertificate Then
                ' ServicePointManager applies this callback to the whole process, so every later
                ' HTTPS connection accepts a server certificate only when no SSL policy errors are
                ' reported.
                ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, policyErrors) policyErrors = SslPolicyErrors.None
            End If

            ' Get the client preference for processing notifications and if not set then exit early
            Dim iProcessNotification As LANTAVIA.Enums.YesNoType = clsClientPreferences.GetClientPrefYesNo("PROCESS_NOTIFICATIONS", typConnection, LANTAVIA.Enums.YesNoType.No)
            ' A preference equal to zero ends the run before any query is executed.
            If iProcessNotification = 0 Then Return typResult

            If bResult Then
                ' A null or empty query string is recorded as code 4 and clears bResult, so the
                ' row loop below is skipped.
                strSQL = GetSQL_NotificationsToProcess()
                If String.IsNullOrEmpty(strSQL) Then
                    typResult.Errors.Add("Error: could not find SQL to get notifications to process in GridInfo")
                    typResult.Result = 4
                    bResult = False
                End If
            End If

            ' At last read the table to begin with
            Dim dsResult As DataSet
            Dim bHaveRetrieved As Boolean = False
            dsResult = typConnection.dbcConnector.GetDataSet(strSQL)
            ' The label sits directly after this Select, so an empty dataset leaves bHaveRetrieved
            ' False and the method returns the result unchanged. A dataset error is logged and
            ' recorded as code 4.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsResult)
                Case LANTAVIA.Enums.TrueFalseErrorType.DatasetEmpty
                    GoTo NoRecords
                Case LANTAVIA.Enums.TrueFalseErrorType.Dataset_Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typResult.Errors.Add("Error: invalid sql to get notification data")
                    typResult.Result = 4
                    bResult = False
                Case LANTAVIA.Enums.TrueFalseErrorType.DatasetNotEmpty
                    bHaveRetrieved = True
            End Select
NoRecords:
            If bResult And bHaveRetrieved Then
                Dim tblNotifications As DataTable = dsResult.Tables(0)
                For Each rowNotification As DataRow In tblNotifications.Rows

                    ' Each row is handled in its own call, and that call opens and commits its own
                    ' transaction when none is active. A failure on one row does not stop the rows
                    ' after it.
                    Dim typResultRow As clsProcessNotificationResult = ProcessNotification(rowNotification, typConnection)
                    If typResultRow.NotificationsProcessed > 0 Then
                        typResult.NotificationsProcessed += typResultRow.NotificationsProcessed
                    End If
                    If typResultRow.NotificationsSkipped > 0 Then
                        typResult.NotificationsSkipped += typResultRow.NotificationsSkipped
                    End If

                    ' The overall code keeps the most severe per-row result code.
                    typResult.Result = Math.Max(typResult.Result, typResultRow.Result)
                    typResult.Exceptions += typResultRow.Exceptions
                    If Not typResultRow.Errors Is Nothing AndAlso typResultRow.Errors.Count > 0 Then
                        If typResult.Errors Is Nothing Then typResult.Errors = New List(Of String)
                        For Each strError As String In typResultRow.Errors
                            typResult.Errors.Add(strError)
                        Next
                    End If

                Next

            End If

            Return typResult
        Catch ex As Exception
            ' Rolls back whatever transaction is still open, then reports the exception as code 4
            ' with one exception counted.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            typResult.Result = 4
            typResult.Exceptions += 1
            Return typResult
        End Try

    End Function

    ''' <summary>
    ''' Handles one pending row. The in-memory NumberAttempts is increased, and the export result
    ''' decides between the sent path and the retry path. Both paths write through the same
    ''' transaction, which is committed only when every write reports success.
    ''' </summary>
    Public Shared Function ProcessNotification(ByVal rowNotification As DataRow, typConnection As clsConnectionVars) As clsProcessNotificationResult

        Dim typResult As New clsProcessNotificationResult
        typResult.Errors = New List(Of String)
        Dim bResult As Boolean = True

        Try

            ' If no active transaction
            If Not typConnection.dbcConnector.IsInTransaction Then
                ' A transaction is begun only when none is active; a failed BeginTransaction
                ' leaves bResult False, which leads to the rollback below.
                bResult = typConnection.dbcConnector.BeginTransaction
            Else
                bResult = True
            End If

            ' EventTypeEnum is the NumField1 alias selected in GetSQL_NotificationsToProcess.
            Dim enumEventType As eEventType = CType(rowNotification("EventTypeEnum"), eEventType)


            ' Get the notification
            Dim typNotification As cls_Notification = clsNotification.GetNotification(CLng(rowNotification("NotificationID")), typConnection)
            Dim typEvent As cls_Event = clsEvent.GetEvent(CLng(rowNotification("EventID")), typConnection)
            ' Recipients are filtered by the row's NotificationID, which the query aliases from
            ' Notification.ID.
            Dim lstRecipients As List(Of cls_NotificationRecipient) = clsNotificationRecipient.GetNotificationRecipientList(" WHERE NotificationID = " & rowNotification("NotificationID").ToString, typConnection)

            ' For now do not check for success here, we will try each notification once and pick up failures later by checking how many attempts have been made
            typNotification.NumberAttempts += 1

            ' ExportNotification appends messages to typResult.Errors, so the retry branch can
            ' store the latest one as LastError.
            If ExportNotification(typNotification, typEvent, enumEventType, lstRecipients, typConnection, typResult.Errors) Then

                '' set result completed
                typResult.NotificationsProcessed += 1

                typNotification.NotificationProcessed = True
                typNotification.NotificationProcessedDate = Date.Now

                ' Recipients are updated only while every earlier update has succeeded. After the
                ' first failure the rest are only flagged in memory, and bResult stays False so
                ' the transaction is rolled back.
                bResult = clsNotification.UpdateNotification(typNotification, typConnection, True)

                For Each typRecipient As cls_NotificationRecipient In lstRecipients
                    typRecipient.Sent = 1
                    If bResult Then bResult = clsNotificationRecipient.UpdateNotificationRecipient(typRecipient, typConnection, True)
                Next

            Else

                ' get the max number of retries from client pref, and default it if not set...
                Dim iMaxNumberAttempts As Integer = clsClientPreferences.GetClientPrefDefaultID("MAX_NUMBER_NOTIFICATION_RETRIES", typConnection)
                ' A preference value of zero counts as unset and falls back to three attempts.
                If iMaxNumberAttempts = 0 Then iMaxNumberAttempts = 3 ' default if not set

                Dim strSQL As String = "UPDATE Notification SET NumberAttempts = " & typNotification.NumberAttempts

                ' VB's And binds tighter than Or, so this reads (A And B) Or C. With the default
                ' of 3, a notification now on attempt 4 gives 4 - 1 = 3 >= 3 and is suspended,
                ' while attempt 3 gives 2 and is not. A notification that ExportNotification
                ' already flagged as suspended is suspended at once.
                If (typNotification.NumberAttempts - 1) >= iMaxNumberAttempts And typNotification.NumberAttempts > 1 Or typNotification.SuspendedFlag = LANTAVIA.Enums.YesNoType.Yes Then
                    strSQL &= ", SuspendedFlag = " & LANTAVIA.Enums.YesNoType.Yes
                End If

                If typResult.Errors.Count > 0 Then
                    ' The last entry in the list is the most recently added message from the
                    ' export.
                    strSQL &= ", LastError = " & typConnection.dbcConnector.Str2SQL(typResult.Errors(typResult.Errors.Count - 1))
                Else
                    Dim strErrorMessage As String = typConnection.chlHandler.GetMessageHistory
                    ' ControlChars.NewLine is two characters (CR LF), so this drops one leading
                    ' line break from the handler's history.
                    If strErrorMessage.StartsWith(ControlChars.NewLine) Then strErrorMessage = strErrorMessage.Substring(2)
                    strSQL &= ", LastError = " & typConnection.dbcConnector.Str2SQL(strErrorMessage)
                End If
                strSQL &= " WHERE ID  = " & typNotification.ID

                ' The retry path writes only the attempt count, the optional suspension and
                ' LastError. It leaves NotificationProcessed alone, so the row stays in the
                ' pending query unless it was suspended.
                bResult = typConnection.dbcConnector.ExecSQL(strSQL)

                typResult.NotificationsSkipped += 1
            End If


            ' The commit runs whether or not this method began the transaction.
            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()

            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                ' The error is reported only when the connector holds an exception. A failed write
                ' or commit without one is rolled back with no exception counted.
                If Not IsNothing(typConnection.dbcConnector.GetErrorException) Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typResult.Exceptions += 1
                End If
                Return typResult
            Else
                If bResult Then
                    ' A skipped notification that was still written successfully is reported as a
                    ' warning, not as success.
                    If typResult.NotificationsSkipped > 0 Then
                        typResult.Result = CommonLibrary.CTPResultErrorType.Warning
                    Else
                        typResult.Result = CommonLibrary.CTPResultErrorType.Success
                    End If
                End If
                Return typResult
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            typResult.Result = 4
            typResult.Exceptions += 1
            Return typResult
        End Try

    End Function

    ''' <summary>
    ''' Selects notifications that are unprocessed and unsuspended and whose event has notifications
    ''' enabled. Param is joined three times to expose the event type, data type and delivery type
    ''' codes together with their NumField1 enum values. Because these are inner joins, a
    ''' notification missing any of those Param rows is never picked up.
    ''' </summary>
    Public Shared Function GetSQL_NotificationsToProcess() As String

        Return "SELECT Notification.ID as NotificationID, " &
               " Notification.*, " &
               "E.*, " &
               "P_EventType.Code as EventTypeCode, " &
               "P_EventTYpe.NumField1 As EventTypeEnum, " &
               "P_DataType.Code as DataTypeCode, " &
               "P_DataType.NumField1 as DataTypeEnum, " &
               "P_DeliveryType.Code as DeliveryTypeCode, " &
               "P_DeliveryType.NumField1 as DeliveryTypeEnum " &
               " FROM Notification " &
               " INNER Join dbo.[Event] E ON Notification.EventID = E.ID " &
               " INNER Join [Param] P_EventType ON E.EventTypeID  = P_EventType.ID " &
               " INNER Join [Param] P_DataType ON Notification.NotificationDataTypeID = P_DataType.ID " &
               " INNER Join [Param] P_DeliveryType ON Notification.NotificationDeliveryTypeID = P_DeliveryType.ID " &
               " WHERE E.NotificationEnabled = CAST(1 As bit) " &
                  " AND Notification.NotificationProcessed = CAST(0 as bit) " &
                  " AND Notification.SuspendedFlag = 0 "

    End Function

    ''' <summary>
    ''' Returns the result of the last export attempted, so with several setups an earlier failure
    ''' can be hidden by a later success. With no recipients, or no matching setup or data, it
    ''' returns False. Messages go into lstErrors, and a case that cannot be retried flags
    ''' typNotification as suspended for the caller to persist.
    ''' </summary>
    Private Shared Function ExportNotification(ByVal typNotification As cls_Notification, ByVal typEvent As cls_Event, enumEventType As eEventType, lstRecipients As List(Of cls_NotificationRecipient), typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal lstErrors As List(Of String)) As Boolean

        ' Used as the country prefix in the mobile number pattern when SMS delivery is checked.
        Const cCHMobileNumberRegion As String = "61" ' Australia

        Dim bResult As Boolean = False
        Try

            ' These available fields depend only on the event type and are passed unchanged to the
            ' file, API and FTP exporters.
            Dim lstEventFields As List(Of cls_EventFieldAvailable) = clsEventFieldAvailable.GetEventFieldAvailableList(" WHERE EventTypeID = " & typEvent.EventTypeID, typConnection)

            If lstRecipients.Count = 0 Then
                lstErrors.Add("No recipients found")
                typNotification.SuspendedFlag = LANTAVIA.Enums.YesNoType.Yes
            End If

            ' use first event setup if there are multiple recipients (i.e. only if we cannot export by email)
            '   otherwise send to full recipient list via email
            ' if on the second setup, then exit after processing it (have managed to mail the recipient)
            Dim bSecondExportByEmail As Boolean = False

            For Each typNotificationRecipient As cls_NotificationRecipient In lstRecipients

                ' Set after the first email or SMS setup has been handled, so the remaining
                ' recipients are skipped.
                If bSecondExportByEmail Then Exit For

                ' filter by debtor and SR values
                Dim strCriteria As String = $" WHERE EventTypeID = {typEvent.EventTypeID} AND DataTypeID = {typNotification.NotificationDataTypeID} AND DeliveryTypeID = {typNotification.NotificationDeliveryTypeID} And [Active]=1 AND TemplateID = 0 "
                If typNotificationRecipient.DebtorID > 0 Then strCriteria &= $" AND DebtorID = {typNotificationRecipient.DebtorID}"
                If typNotificationRecipient.SenderReceiverID > 0 Then strCriteria &= $" AND SenderReceiverID = {typNotificationRecipient.SenderReceiverID}"
                Dim lstEventSetup As List(Of cls_EventSetup) = clsEventSetup.GetEventSetupList(strCriteria, typConnection)
                For Each typEventSetup As cls_EventSetup In lstEventSetup

                    Dim lstEventFieldSetups As List(Of cls_EventFieldSetup) = clsEventFieldSetup.GetEventFieldSetupList(" WHERE EventSetupID = " & typEventSetup.ID, typConnection)
                    ' The list is sorted so that exporters receive the fields in OrderPosition
                    ' order.
                    If Not lstEventFieldSetups Is Nothing AndAlso lstEventFieldSetups.Count > 0 Then lstEventFieldSetups = lstEventFieldSetups.OrderBy(Function(x) x.OrderPosition).ToList

                    ' The data depends only on the event, so each setup receives the same views.
                    Dim lstNotificationData As List(Of DataView) = clsEvent.GetNotificationDataForEvent(typEvent, typConnection)

                    If Not lstNotificationData Is Nothing AndAlso lstNotificationData.Count <> 0 Then

                        If typEventSetup.ID = 0 Then
                            lstErrors.Add("Unable to find active event setup for " & GetNotificationDescription(typNotification, typEvent, typNotificationRecipient, typConnection))
                            typNotification.SuspendedFlag = LANTAVIA.Enums.YesNoType.Yes
                        Else

                            ' Get the output file name if imaging
                            For Each dv As DataView In lstNotificationData
                                ' Only views with a FileName column and at least one row are
                                ' renamed.
                                If dv.Table.Columns.Contains("FileName") AndAlso dv.Count > 0 Then
                                    Dim strFilename As String = ""
                                    ' The three checks run in order and a later match overwrites
                                    ' an earlier one, so POPReport beats PODReport, which beats
                                    ' PODImageFileName. A PODReport name is "POD_", the
                                    ' consignment number, "_", a timestamp in yyyyMMddHHmmss form,
                                    ' then ".pdf".
                                    If lstEventFieldSetups.Where(Function(typField) typField._FieldName = "PODImageFileName").Count > 0 Then strFilename = System.IO.Path.GetFileName(dv(0).Item("PODImageFileName").ToString)
                                    If lstEventFieldSetups.Where(Function(typField) typField._FieldName = "PODReport").Count > 0 Then strFilename = String.Format("POD_{0}_{1}.pdf", dv(0).Item("Consignment_Number").ToString, Now.ToString("yyyyMMddHHmmss"))
                                    If lstEventFieldSetups.Where(Function(typField) typField._FieldName = "POPReport").Count > 0 Then strFilename = String.Format("POP_{0}_{1}.pdf", dv(0).Item("Consignment_Number").ToString, Now.ToString("yyyyMMddHHmmss"))
                                    If strFilename <> "" Then
                                        ' When the setup names an image format other than NONE,
                                        ' the enum member name is appended after a dot, even after
                                        ' ".pdf".
                                        If typEventSetup.ImageFormatID > 0 AndAlso clsParamVar.GetEnum(typConnection, "IMAGE_FORMAT", typEventSetup.ImageFormatID, LANTAVIA.Enums.ReturnTypes.NumField1, False) <> LANTAVIA.Enums.EImageFormat.NONE Then strFilename &= "." & (CType(clsParamVar.GetEnum(typConnection, "IMAGE_FORMAT", typEventSetup.ImageFormatID, LANTAVIA.Enums.ReturnTypes.NumField1, False), LANTAVIA.Enums.EImageFormat).ToString)
                                        For Each drv As DataRowView In dv
                                            ' The same file name is written into every row of the
                                            ' view.
                                            drv("FileName") = strFilename
                                        Next
                                    End If

                                End If
                            Next

                            ' get data type and delivery type
                            Dim enumDataType As eNotificationDataType = CType(clsParamVar.GetEnum(typConnection, "NOTIFICATION_DATATYPE", typNotification.NotificationDataTypeID, LANTAVIA.Enums.ReturnTypes.NumField1, False), eNotificationDataType)
                            Dim enumDeliveryType As eNotificationDeliveryType = CType(clsParamVar.GetEnum(typConnection, "NOTIFICATION_DELIVERYTYPE", typNotification.NotificationDeliveryTypeID, LANTAVIA.Enums.ReturnTypes.NumField1, False), eNotificationDeliveryType)
                            ' The event type is converted once here for the email, SMS, API and
                            ' FTP calls.
                            Dim enumExportAndMailEventType As LANTAVIA.Enums.EnumEmailAndExportType = clsEvent.EventTypeEnumToExportAndMailingTypeEnum(enumEventType)
                            Select Case enumDeliveryType
                                Case eNotificationDeliveryType.File : Select Case enumDataType
                                        Case eNotificationDataType.CSV : bResult = clsNotificationExport.ExportNotification_CSVFile(typEventSetup, lstEventFieldSetups, lstEventFields, lstNotificationData, typConnection)
                                        Case eNotificationDataType.XML : bResult = clsNotificationExport.ExportNotification_XMLFile(typEventSetup, lstEventFieldSetups, lstEventFields, lstNotificationData, typConnection)
                                        Case eNotificationDataType.JSON : bResult = clsNotificationExport.ExportNotification_JSONFile(typEventSetup, lstEventFieldSetups, lstEventFields, lstNotificationData, typConnection)
                                        Case eNotificationDataType.Image, eNotificationDataType.TIFF, eNotificationDataType.PNG, eNotificationDataType.PDF : bResult = clsNotificationExport.ExportNotification_Image(typEventSetup, lstEventFieldSetups, lstEventFields, lstNotificationData, typConnection, lstErrors)
                                    End Select

                                ' The email log is built for the whole recipient list in one call,
                                ' and Using disposes the log object afterwards.
                                Case eNotificationDeliveryType.Email : Using typEmailLog As New DBStructure.clsEmailLog.NotificationsEmailLog(typConnection)
                                        bResult = typEmailLog.CreateNotificationEmailLog(typNotification, lstRecipients, enumExportAndMailEventType, typConnection)
                                    End Using

                                ' SMS is attempted only when the data type is NA; any other data
                                ' type returns False.
                                Case eNotificationDeliveryType.SMS : If enumDataType = eNotificationDataType.NA Then
                                        ' Check if the mobile phone number is a valid Australian number
                                        If IsMobilePhoneNumber(typNotificationRecipient.Phone, cCHMobileNumberRegion) Then
                                            bResult = clsSMSLog.CreateSMSLog(enumExportAndMailEventType, typNotification.ID, typConnection, 0L, True)
                                        Else
                                            Dim strError As String = typConnection.chlHandler.GetMLMessage("clsProcessNotification_1", {typNotificationRecipient.Phone})
                                            lstErrors.Add(strError)
                                            typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, strError)
                                            ' Suspends only when this is the sole recipient, so a
                                            ' notification with other recipients can be retried.
                                            If lstRecipients.Count = 1 Then typNotification.SuspendedFlag = LANTAVIA.Enums.YesNoType.Yes
                                            bResult = False
                                        End If
                                    Else : bResult = False
                                    End If

                                Case eNotificationDeliveryType.API : bResult = clsNotificationExport.ExportNotification_API(typEventSetup, lstEventFieldSetups, lstEventFields, lstNotificationData, typConnection, typNotification, lstErrors, enumExportAndMailEventType)

                                Case eNotificationDeliveryType.FTP ' or SFTP
                                    Dim bSFTP As Boolean = (typEventSetup.UseSFTPFlag = LANTAVIA.Enums.YesNoType.Yes)
                                    ' The same exporter handles FTP and SFTP, chosen by the
                                    ' setup's UseSFTPFlag.
                                    bResult = clsNotificationExport.ExportNotification_FTP(typEventSetup, lstEventFieldSetups, lstEventFields, lstNotificationData, typConnection, typNotification, lstErrors, enumExportAndMailEventType, bSFTP)

                                ' A delivery type not listed here counts as a failed export.
                                Case Else : bResult = False
                            End Select

                            ' if email or SMS we have done all we can (as email will create email log for all recipients)
                            If enumDeliveryType = eNotificationDeliveryType.Email OrElse enumDeliveryType = eNotificationDeliveryType.SMS Then
                                ' Leaves the setup loop, and the flag then stops the recipient
                                ' loop on its next pass.
                                bSecondExportByEmail = True
                                Exit For
                            End If
                        End If
                    End If
                Next

            Next

            Return bResult
        Catch ex As Exception
            ' Any exception is logged and reported as a failed export, which sends the caller down
            ' the retry path.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a readable label from the event type, data type and delivery type values, with debtor
    ''' and sender/receiver details added when the recipient has them. It is used in the message for
    ''' a setup with ID 0.
    ''' </summary>
    Private Shared Function GetNotificationDescription(ByVal typNotification As cls_Notification, ByVal typEvent As cls_Event, ByVal typRecipient As cls_NotificationRecipient, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Try
            Dim strLog As String
            Dim strTemp As String = ""
            strLog = "Event  Type:" & clsParamVar.GetValue(typConnection, "EVENTTYPE", LANTAVIA.Enums.ReturnTypes.ID, typEvent.EventTypeID, LANTAVIA.Enums.ReturnTypes.NumField2, False, False)
            strLog &= ", Data Type:" & clsParamVar.GetValue(typConnection, "NOTIFICATION_DATATYPE", LANTAVIA.Enums.ReturnTypes.ID, typNotification.NotificationDataTypeID, LANTAVIA.Enums.ReturnTypes.Code, False, False)
            strLog &= ", Delivery Type:" & clsParamVar.GetValue(typConnection, "NOTIFICATION_DELIVERYTYPE", LANTAVIA.Enums.ReturnTypes.ID, typNotification.NotificationDeliveryTypeID, LANTAVIA.Enums.ReturnTypes.Code, False, False)
            ' In a single-line If, the statements after ":" are also conditional, so the debtor
            ' text is appended only when DebtorID is positive. GetDetail fills strTemp by
            ' reference.
            If typRecipient.DebtorID > 0 Then clsCommonFunctions.GetDetail(typRecipient.DebtorID, strTemp, "", AdvancedTextBox.eSearchField.ID, "Debtor", "DebtorNo", "DebtorName", False, "", typConnection.chlHandler, "") : strLog &= $", Debtor:{strTemp}"
            If typRecipient.SenderReceiverID > 0 Then clsCommonFunctions.GetDetail(typRecipient.SenderReceiverID, strTemp, "", AdvancedTextBox.eSearchField.ID, "SenderReceiver", "Code", "Name", False, "", typConnection.chlHandler, "") : strLog &= $", Sender Reciever:{strTemp}"

            Return strLog
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Matches an optional "+" or "00" international prefix with the given country code and an
    ''' optional "(0)", or a leading 0, followed by a three-digit block and two three-digit groups
    ''' with optional space or dash separators. For example, "0400 000 000" matches as 0, 400, 000
    ''' and 000.
    ''' </summary>
    Private Shared Function IsMobilePhoneNumber(sPhoneNumber As String, sCountryPhonePrefix As String) As Boolean
        Dim strPattern As String = "^(?:(?:\+|00)" & sCountryPhonePrefix & "[\s-]?(?:\(0\)[\s-]?)?|0)(?:4\d{2}|5[0-35-9]\d{1}|6[0-24-9]\d{1}|7\d{2}|8\d{2}|9[0-8]\d{1})[\s-]?\d{3}[\s-]?\d{3}$"
        Dim objRegex As New Text.RegularExpressions.Regex(strPattern)
        Return objRegex.IsMatch(sPhoneNumber)
    End Function

End Class

''' <summary>
''' Carries the counters, errors and result code that ProcessNotification returns and
''' ProcessNotifications adds together.
''' </summary>
Public Class clsProcessNotificationResult
    Public Sub New()
        ' Result starts as Success, and Errors is left unset, so each creator assigns its own
        ' list.
        Me.Result = CommonLibrary.CTPResultErrorType.Success
    End Sub
    ''' <summary>
    ''' ProcessNotifications keeps the highest value seen across rows, and both processing methods
    ''' use 4 on failure.
    ''' </summary>
    Public Property Result As Integer

    Public Property NotificationsProcessed As Integer
    Public Property NotificationsSkipped As Integer
    Public Property Errors As List(Of String)
    ''' <summary>
    ''' Counts the exceptions that were caught or reported while processing, and is added across
    ''' rows.
    ''' </summary>
    Public Property Exceptions As Integer
End Class
