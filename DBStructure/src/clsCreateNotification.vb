' Turns unprocessed event rows into notification records with recipients, but only when the
' CREATE_NOTIFICATIONS client preference allows it. CreateNotifications runs the query from
' GetSQL_EventsToCreateNotificationsFrom and passes each row to CreateNotification.
' CreateNotification waits out the event type's reporting delay and skips events whose group
' already has a notification. It then collects debtor, sender and receiver IDs from the event's
' notification data and matches them against active event setups. For each distinct data-type and
' delivery-type pair it saves a notification and calls AddRecipient to build and save recipients.
' Per-event failures go into one ByRef counter that the caller copies into
' clsCreateNotificationResult.Exceptions.
Imports System.IO
Imports LANTAVIA
Imports LANTAVIA.Entities.TaskSystem
Imports Microsoft.VisualBasic.CompilerServices
Imports DBTasks
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

''' <summary>
''' Holds only shared functions and keeps no state between calls; the connection object passed in
''' carries both database access and error handling.
''' </summary>
Public Class clsCreateNotification
    ''' <summary>
    ''' Builds a fresh result for each run. If the preference stops the run, it is returned with
    ''' zero counts, an empty Errors list and the Successful default from the property initializer.
    ''' </summary>
    Public Shared Function CreateNotifications(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As clsCreateNotificationResult
        Dim typResult As clsCreateNotificationResult = New clsCreateNotificationResult
        typResult.Errors = New List(Of String)
        Try
            Dim bSuccess As Boolean
            Dim bSQLOK As Boolean
            Dim iLoopCount As Integer
            Dim strCreateNotificationSQL As String = ""

            ' Only an explicit No stops the run here; any other preference value lets events be
            ' processed.
            Dim typClientPreferences = clsClientPreferences.GetClientPrefYesNo("CREATE_NOTIFICATIONS", typConnection, YesNoType.No)
            If typClientPreferences = YesNoType.No Then
                Return typResult
            End If

            bSuccess = True
            If bSuccess Then
                strCreateNotificationSQL = GetSQL_EventsToCreateNotificationsFrom()

                ' The SQL builder returns a fixed string, so this guards against an empty query
                ' before it reaches the connector.
                If String.IsNullOrEmpty(strCreateNotificationSQL) Then
                    typResult.Errors.Add("Error: could not find create notification SQL")
                    typResult.Result = eEventExportResultType.Failure
                    bSuccess = False
                End If
            End If

            '------------------------------------------------------------
            'Database access
            '------------------------------------------------------------
            Dim dstExportData As DataSet
            bSQLOK = False
            dstExportData = typConnection.dbcConnector.GetDataSet(strCreateNotificationSQL)

            ' DatasetIsEmpty is tri-state. Error logs the connector's exception and fails the run.
            ' False means rows exist, so the loop runs. True (no unprocessed events) leaves bSQLOK
            ' False, so nothing is processed and the run still ends Successful.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstExportData)
                Case TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    typResult.Errors.Add("Error: invalid sql to get event data")
                    typResult.Result = eEventExportResultType.Failure
                    bSuccess = False
                Case TrueFalseErrorType.False
                    bSQLOK = True
                Case Else ' = TrueFalseError.True
            End Select

            ' Despite its name, this counts failed events: it is passed ByRef into every
            ' CreateNotification call and incremented there.
            iLoopCount = 0

            If bSuccess And bSQLOK Then
                With dstExportData.Tables(0)

                    For Each dr As DataRow In .Rows

                        ' bSuccess is overwritten for each row, so the outcome below follows only
                        ' the last row. For example, rows that fail, fail, then succeed give
                        ' Result Successful with Exceptions = 2. Rows returning True include
                        ' events deferred by their delay and events whose group already had a
                        ' notification, so NotificationsCreated counts handled events rather than
                        ' saved notifications.
                        bSuccess = CreateNotification(dr, typConnection, iLoopCount)
                        If bSuccess Then
                            typResult.NotificationsCreated += 1
                        End If

                    Next dr
                End With
            End If

            typResult.Exceptions = iLoopCount

            ' When bSuccess is False, Result keeps its earlier value: Failure from the checks
            ' above, or the Successful initializer default if only a row failed.
            If bSuccess Then
                If typResult.EventsSkipped > 0 Then
                    typResult.Result = eEventExportResultType.Warning
                Else
                    typResult.Result = eEventExportResultType.Successful
                End If
            End If

            Return typResult
        Catch ex As Exception
            ' An exception can escape in the middle of an event's transaction, so any open
            ' transaction is rolled back before the error is logged. This adds one more to
            ' Exceptions on top of the per-row count.
            If typConnection.dbcConnector.IsInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            typResult.Result = eEventExportResultType.Failure
            typResult.Exceptions += 1

            Return typResult
        End Try

    End Function

    ''' <summary>
    ''' Handles one event row. Returning True means the event was handled or deliberately deferred;
    ''' False means its work was rolled back. Each failure also adds one to the caller's shared
    ''' iExceptionCount.
    ''' </summary>
    Private Shared Function CreateNotification(ByVal dr As DataRow, _
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                         ByRef iExceptionCount As Integer) As Boolean

        Dim bSuccess As Boolean = True
        Try
            ' EventID is the alias the query gives E.ID, and it is used to reload the full event
            ' entity.
            Dim typEvent = clsEvent.GetEvent(CType(dr("EventID"), Long), typConnection)

            ' The delay comes from the event type's Param NumField3 and is treated as 0 when null.
            ' Example: EventDate 10:00:00 with a delay of 300 is only processed once Now is after
            ' 10:05:00. Before that the event stays unprocessed and a later run picks it up.
            Dim dblReportingDelaySeconds As Double = If(IsDBNull(dr("ReportingDelaySeconds")), 0, CDbl(dr("ReportingDelaySeconds")))


            If Not typEvent.EventDate.AddSeconds(dblReportingDelaySeconds) < Date.Now Then
                Return True  ' not yet time to process this event
            End If

            ' An event with a group GUID gets no second notification. If any notification already
            ' carries the same EventGroupGuid, the event is only marked processed. That update
            ' runs outside a transaction (False), and a failed update is counted as an exception.
            If Not typEvent.EventGroupGuid = Guid.Empty Then
                If typEvent.EventGroupGuid.ToString <> "00000000-0000-0000-0000-000000000000" Then
                    Dim typNotificationAlreadyExists As LANTAVIA.Entities.cls_Notification
                    ' Str2SQL turns the GUID text into a SQL literal for the WHERE clause passed
                    ' to GetNotification.
                    typNotificationAlreadyExists = clsNotification.GetNotification(String.Format(" WHERE EventGroupGuid = {0}", typConnection.dbcConnector.Str2SQL(typEvent.EventGroupGuid.ToString)), typConnection)
                    If typNotificationAlreadyExists IsNot Nothing AndAlso typNotificationAlreadyExists.ID > 0 Then
                        typEvent.EventProcessed = True
                        bSuccess = clsEvent.UpdateEvent(typEvent, typConnection, False)
                        If Not bSuccess Then
                            iExceptionCount += 1
                        End If
                        Return bSuccess
                    End If
                End If
            End If

            ' Three separate lists are kept because debtor IDs and sender or receiver IDs are
            ' matched against different event setup columns; each list stays free of duplicates.
            Dim lstPotentialDebtorIDs As New List(Of Long)
            Dim lstPotentialSenderIDs As New List(Of Long)
            Dim lstPotentialReceiverIDs As New List(Of Long)

            ' A view may lack any of the three ID columns, and null values are ignored. Example:
            ' views whose rows have DebtorID 5, 5 and 7 give lstPotentialDebtorIDs = {5, 7}.
            Dim lstDataViews As List(Of DataView) = clsEvent.GetNotificationDataForEvent(typEvent, typConnection)

            If lstDataViews IsNot Nothing AndAlso lstDataViews.Count > 0 Then

                For Each dv As DataView In lstDataViews
                    If lstDataViews.Count > 0 Then
                        For Each drv As DataRowView In dv
                            If dv.Table.Columns.Contains("SenderID") AndAlso Not IsDBNull(drv("SenderID")) Then
                                If Not lstPotentialSenderIDs.Contains(CType(drv("SenderID"), Long)) Then
                                    lstPotentialSenderIDs.Add(CType(drv("SenderID"), Long))
                                End If
                            End If
                            If dv.Table.Columns.Contains("ReceiverID") AndAlso Not IsDBNull(drv("ReceiverID")) Then
                                If Not lstPotentialReceiverIDs.Contains(CType(drv("ReceiverID"), Long)) Then
                                    lstPotentialReceiverIDs.Add(CType(drv("ReceiverID"), Long))
                                End If
                            End If
                            If dv.Table.Columns.Contains("DebtorID") AndAlso Not IsDBNull(drv("DebtorID")) Then
                                If Not lstPotentialDebtorIDs.Contains(CType(drv("DebtorID"), Long)) Then
                                    lstPotentialDebtorIDs.Add(CType(drv("DebtorID"), Long))
                                End If
                            End If
                        Next
                    End If
                Next

            End If

            ' Everything from here to the commit shares one transaction: notifications, recipients
            ' and the processed flag. A failed recipient save therefore also removes this event's
            ' notification rows. When no IDs were found, only the processed flag is written.
            bSuccess = typConnection.dbcConnector.BeginTransaction

            If (lstPotentialDebtorIDs.Count > 0 Or lstPotentialReceiverIDs.Count > 0 Or lstPotentialSenderIDs.Count > 0) Then
                ' Only active setups with TemplateID = 0 for this event type are considered, and
                ' they must match at least one collected ID. Example: debtors {5}, receivers {9},
                ' senders {9} add " AND ( DebtorID IN (5) OR SenderReceiverID IN (9) OR
                ' SenderReceiverID IN (9))". Sender and receiver IDs are both tested against
                ' SenderReceiverID.
                Dim sCriteria As String = String.Format(" WHERE EventTypeID = {0} AND [Active]=1 AND TemplateID = 0 ", typEvent.EventTypeID)
                Dim sCriteria2 As String = ""

                If lstPotentialDebtorIDs.Count > 0 Then
                    sCriteria2 &= " DebtorID IN (" & String.Join(",", lstPotentialDebtorIDs) & ")"
                End If

                If lstPotentialReceiverIDs.Count > 0 Then
                    If sCriteria2 <> "" Then
                        sCriteria2 &= " OR "
                    End If
                    sCriteria2 &= " SenderReceiverID IN (" & String.Join(",", lstPotentialReceiverIDs) & ")"
                End If


                If lstPotentialSenderIDs.Count > 0 Then
                    If sCriteria2 <> "" Then
                        sCriteria2 &= " OR "
                    End If
                    sCriteria2 &= " SenderReceiverID IN (" & String.Join(",", lstPotentialSenderIDs) & ")"
                End If

                If sCriteria2 <> "" Then
                    sCriteria &= " AND  (" & sCriteria2 & ")"
                End If

                ' The duplicate check below compares each setup only with the last pair that
                ' produced a notification. This ordering is what puts equal pairs next to each
                ' other.
                sCriteria &= " ORDER BY DataTypeID, DeliveryTypeID"

                Dim lstEventSetups As List(Of cls_EventSetup) = clsEventSetup.GetEventSetupList(sCriteria, typConnection)

                Dim lDataTypeID As Long = 0
                Dim lDeliveryTypeID As Long = 0

                ' Example: setups ordered (1,2), (1,2), (1,3) give notifications for (1,2) and
                ' (1,3) only. The remembered pair starts at 0/0 and changes only after a
                ' notification is created, so a non-matching setup does not block the next setup
                ' with the same pair.
                For Each typEventSetup As cls_EventSetup In lstEventSetups

                    'Only create a notification once for datatype and deliverytype combination
                    If typEventSetup.DataTypeID = lDataTypeID And typEventSetup.DeliveryTypeID = lDeliveryTypeID Then
                        Continue For
                    End If

                    Dim bDebtorMatch As Boolean = False
                    Dim bSenderReceiverMatch As Boolean = False

                    ' A setup qualifies if its DebtorID is among the collected debtors, or if its
                    ' SenderReceiverID is among either the collected receivers or the collected
                    ' senders.
                    If typEventSetup.DebtorID > 0 Then
                        If lstPotentialDebtorIDs.Contains(typEventSetup.DebtorID) Then
                            bDebtorMatch = True
                        End If
                    End If

                    If typEventSetup.SenderReceiverID > 0 Then
                        If lstPotentialReceiverIDs.Contains(typEventSetup.SenderReceiverID) Then
                            bSenderReceiverMatch = True
                        End If
                    End If

                    If typEventSetup.SenderReceiverID > 0 Then
                        If lstPotentialSenderIDs.Contains(typEventSetup.SenderReceiverID) Then
                            bSenderReceiverMatch = True
                        End If
                    End If

                    If bSenderReceiverMatch OrElse bDebtorMatch Then

                        ' This list goes only to the debtor AddRecipient call. The sender/receiver
                        ' call gets a new list, because AddRecipient saves every entry in the list
                        ' it receives and reusing this one would save debtor recipients twice.
                        Dim lstRecipients As New List(Of cls_NotificationRecipient)

                        'Create the notification
                        Dim typNotification As New LANTAVIA.Entities.cls_Notification With {.EventID = typEvent.ID,
                                                                                       .EventTypeID = typEvent.EventTypeID,
                                                                                       .NotificationDate = Date.Now,
                                                                                       .NotificationDataTypeID = typEventSetup.DataTypeID,
                                                                                       .NotificationDeliveryTypeID = typEventSetup.DeliveryTypeID,
                                                                                       .NotificationProcessed = False,
                                                                                       .EventGroupGuid = typEvent.EventGroupGuid}

                        ' Both enums are looked up from Param rows by the setup's IDs. The
                        ' delivery type decides which branch AddRecipient takes.
                        Dim enumDeliveryType As eNotificationDeliveryType = clsParamVar.GetEnum(typConnection, "NOTIFICATION_DELIVERYTYPE", typEventSetup.DeliveryTypeID)
                        Dim enumDataType As eNotificationDataType = clsParamVar.GetEnum(typConnection, "NOTIFICATION_DATATYPE", typEventSetup.DataTypeID)

                        'Save the notification

                        Dim lNotificationID As Long
                        ' True saves inside the open transaction. The notification's ID is read
                        ' back afterwards and used as the foreign key for its recipients.
                        bSuccess = clsNotification.SaveNotification(typNotification, typConnection, True)

                        lNotificationID = typNotification.ID
                        'Create the recipient
                        If bSuccess AndAlso typEventSetup.DebtorID > 0 Then
                            ' A setup with both a DebtorID and a SenderReceiverID gets two
                            ' recipient sets under the same notification.
                            bSuccess = AddRecipient(lNotificationID, typEventSetup, typEventSetup.DebtorID, 0, enumDeliveryType, lstRecipients, typConnection, True)
                        End If

                        If bSuccess AndAlso typEventSetup.SenderReceiverID > 0 Then
                            bSuccess = AddRecipient(lNotificationID, typEventSetup, 0, typEventSetup.SenderReceiverID, enumDeliveryType, New List(Of cls_NotificationRecipient), typConnection, True)
                        End If

                        ' Leaving the loop on failure skips the processed flag and commit, so the
                        ' whole event is rolled back below.
                        If Not bSuccess Then
                            Exit For
                        End If


                        lDataTypeID = typEventSetup.DataTypeID
                        lDeliveryTypeID = typEventSetup.DeliveryTypeID

                    End If

                Next

            End If

            'Update the event as Processed

            If bSuccess Then
                ' Marking the event processed excludes it from the next run's query, which selects
                ' only EventProcessed = 0. The update passes True so it joins the same
                ' transaction.
                typEvent.EventProcessed = 1

                'Now save the event
                bSuccess = clsEvent.UpdateEvent(typEvent, typConnection, True)
            End If

            If bSuccess Then
                If bSuccess Then
                    ' The commit runs only if every earlier step succeeded, and its own result can
                    ' still turn bSuccess False.
                    bSuccess = typConnection.dbcConnector.CommitTransaction
                End If
            End If

            ' Each failed event counts once and is rolled back. The connector's stored exception
            ' is logged only when one exists, because some failures set none.
            If Not bSuccess Then
                iExceptionCount += 1
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

            End If

        Catch ex As Exception
            ' An unexpected exception is counted like any other failure, and the transaction is
            ' rolled back only if one is actually open.
            bSuccess = False
            iExceptionCount += 1
            If typConnection.dbcConnector.IsInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds recipients for one notification according to the delivery type, stamps them with the
    ''' owner and notification ID, and saves them. Only one of lDebtorID and lSenderReceiverID is
    ''' meant to be non-zero; for Email and SMS the debtor branch wins if both are.
    ''' </summary>
    Private Shared Function AddRecipient(ByVal lNotificationID As Long,
                                         ByVal typEventSetup As cls_EventSetup,
                                         ByVal lDebtorID As Long,
                                         ByVal lSenderReceiverID As Long,
                                         ByVal enumDeliveryType As eNotificationDeliveryType,
                                         ByVal lstRecipients As List(Of cls_NotificationRecipient),
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                         Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        Try
            ' SQL should order the list by datatype and deliverytype
            Select Case enumDeliveryType

                ' File and LiveImaging give a single recipient carrying the setup's FileLocation,
                ' and LiveWebservices a single recipient carrying its Url. A delivery type not
                ' listed adds nothing, and the passed list is saved as it is.
                Case eNotificationDeliveryType.File
                    lstRecipients.Add(New cls_NotificationRecipient)
                    lstRecipients(lstRecipients.Count - 1).FileLocation = typEventSetup.FileLocation

                Case eNotificationDeliveryType.Email

                    Dim typEmailTemplate As LANTAVIA.Entities.cls_EmailDocumentTemplate

                    Dim lstDefaultEmails As New List(Of cls_Email)
                    Dim lstReceiverEmails As New List(Of cls_Email)
                    'Populate the Email Template

                    If typEventSetup.EmailTemplateID > 0 Then
                        ' With no template ID on the setup, the template is found through the
                        ' event type's mapped export/mailing type. If none exists (ID 0), an error
                        ' is logged and False is returned, which rolls back the whole event.
                        typEmailTemplate = clsEmailDocumentTemplate.GetEmailTemplate(typEventSetup.EmailTemplateID(), typConnection)
                    Else
                        'Shouldn't really get here as it is validated that a template is selected
                        'If a template isn't selected and one doesn't exist with a templatefororid < > 0, 
                        'the source document will not be populated and we wouldn't know what kind of notification to create
                        'anyway
                        Dim eEmailAndExportType As EnumEmailAndExportType = clsEvent.EventTypeEnumToExportAndMailingTypeEnum(clsParamVar.GetEnum(typConnection, "EVENTTYPE", typEventSetup.EventTypeID))
                        typEmailTemplate = clsEmailDocumentTemplate.GetEmailTemplate(eEmailAndExportType, typConnection, True)

                        If typEmailTemplate.ID = 0 Then
                            typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.chlHandler.GetMLMessage("clsCreateNotification_1",
                                                                       clsParamVar.GetValue(typConnection,
                                                                                            "EXPORT_MAILING_TYPE",
                                                                                            ReturnTypes.NumField1,
                                                                                            CInt(eEmailAndExportType), ReturnTypes.Description)))
                            Return False
                        End If
                    End If

                    'debtor
                    If lDebtorID > 0 Then

                        Dim typRecipient As cls_NotificationRecipient
                        ' An email is chosen if its type matches the template's
                        ' ReceiverEmailTypeID. If none matches, every default email is used
                        ' instead. Example: a matching work address and a default personal address
                        ' give only the work address; with no match, the personal one. With
                        ' neither, the list stays empty.
                        Dim typDebtorEmails As cls_Email() = clsEmail.Populate_Email(typConnection, ReferenceType.Debtor, lDebtorID)

                        For Each typDebtorEmail As cls_Email In typDebtorEmails
                            If typDebtorEmail.EmailTypeID = typEmailTemplate.ReceiverEmailTypeID() Then
                                lstReceiverEmails.Add(typDebtorEmail)
                            End If
                            If typDebtorEmail.IsDefault = 1 Then
                                lstDefaultEmails.Add(typDebtorEmail)
                            End If
                        Next
                        If lstReceiverEmails.Count = 0 AndAlso lstDefaultEmails.Count > 0 Then
                            lstReceiverEmails.AddRange(lstDefaultEmails)
                        End If
                        For Each typDebtorEmail As cls_Email In lstReceiverEmails
                            typRecipient = New cls_NotificationRecipient
                            typRecipient.Email = typDebtorEmail.EmailAddress
                            lstRecipients.Add(typRecipient)
                        Next
                    ElseIf lSenderReceiverID > 0 Then
                        ' This follows the same rule as the debtor branch, matched type first and
                        ' defaults as the fallback, applied to the sender or receiver's emails.
                        Dim typSenderReceiverEmails As cls_Email() = clsEmail.Populate_Email(typConnection, ReferenceType.SenderReceiver, lSenderReceiverID)

                        Dim typRecipient As cls_NotificationRecipient
                        For Each typSenderReceiverEmail As cls_Email In typSenderReceiverEmails
                            If typSenderReceiverEmail.EmailTypeID = typEmailTemplate.ReceiverEmailTypeID() Then
                                lstReceiverEmails.Add(typSenderReceiverEmail)
                            End If
                            If typSenderReceiverEmail.IsDefault = 1 Then
                                lstDefaultEmails.Add(typSenderReceiverEmail)
                            End If
                        Next

                        If lstReceiverEmails.Count = 0 AndAlso lstDefaultEmails.Count > 0 Then
                            lstReceiverEmails.AddRange(lstDefaultEmails)
                        End If

                        For Each typReceiverEmail As cls_Email In lstReceiverEmails
                            typRecipient = New cls_NotificationRecipient
                            typRecipient.Email = typReceiverEmail.EmailAddress
                            lstRecipients.Add(typRecipient)
                        Next
                    End If


                Case eNotificationDeliveryType.SMS
                    Dim typSMSTemplate As cls_SMSTemplate

                    Dim lstReceiverTelephones As New List(Of cls_Telephone)
                    'Populate the SMS Template
                    If typEventSetup.SMSTemplateID > 0 Then
                        typSMSTemplate = clsSMSTemplate.GetSMSTemplate(typEventSetup.SMSTemplateID(), typConnection)

                    Else

                        'Shouldn't really get here as it is validated that a template is selected
                        'If a template isn't selected and one doesn't exist with a templatefororid < > 0, 
                        'the source document will not be populated and we wouldn't know what kind of notification to create
                        'anyway

                        Dim ExportAndMailingType As EnumEmailAndExportType = clsEvent.EventTypeEnumToExportAndMailingTypeEnum(clsParamVar.GetEnum(typConnection, "EVENTTYPE", typEventSetup.EventTypeID))
                        Dim ExportAndMailingTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", ExportAndMailingType)

                        ' The fallback SMS template is looked up by the Param ID of the mapped
                        ' export/mailing type and must be active. Unlike the email path, no check
                        ' for a missing template follows.
                        typSMSTemplate = clsSMSTemplate.GetSMSTemplate(" WHERE [TemplateForID] = " & ExportAndMailingTypeID & " AND Active = " & 1, typConnection)


                    End If

                    If lDebtorID > 0 Then
                        Dim typRecipient As cls_NotificationRecipient
                        Dim typDebtorTelephone As cls_Telephone() =
                            clsTelephone.Populate_Telephone(typConnection, ReferenceType.Debtor, lDebtorID)

                        For Each typTelephoneDebtor As cls_Telephone In typDebtorTelephone
                            ' Phones are chosen only by the template's ReceiverTelephoneTypeID;
                            ' there is no default-number fallback as there is for email.
                            If typTelephoneDebtor.TelephoneTypeID = typSMSTemplate.ReceiverTelephoneTypeID Then
                                lstReceiverTelephones.Add(typTelephoneDebtor)
                            End If
                        Next

                        For Each typTelephone As cls_Telephone In lstReceiverTelephones
                            typRecipient = New cls_NotificationRecipient
                            typRecipient.Phone = typTelephone.TelephoneNo
                            lstRecipients.Add(typRecipient)
                        Next

                    ElseIf lSenderReceiverID > 0 Then
                        Dim typSenderReceiverTelephone As cls_Telephone() =
                             clsTelephone.Populate_Telephone(typConnection, ReferenceType.SenderReceiver, lSenderReceiverID)
                        Dim typRecipient As cls_NotificationRecipient

                        For Each typSenderReceiverTelephone1 As cls_Telephone In typSenderReceiverTelephone
                            If typSenderReceiverTelephone1.TelephoneTypeID = typSMSTemplate.ReceiverTelephoneTypeID Then
                                lstReceiverTelephones.Add(typSenderReceiverTelephone1)
                            End If
                        Next

                        For Each typTelephone As cls_Telephone In lstReceiverTelephones
                            typRecipient = New cls_NotificationRecipient
                            typRecipient.Phone = typTelephone.TelephoneNo
                            lstRecipients.Add(typRecipient)
                        Next
                    End If


                Case eNotificationDeliveryType.LiveImaging
                    lstRecipients.Add(New cls_NotificationRecipient)
                    lstRecipients(lstRecipients.Count - 1).FileLocation = typEventSetup.FileLocation

                Case eNotificationDeliveryType.LiveWebservices
                    lstRecipients.Add(New cls_NotificationRecipient)
                    lstRecipients(lstRecipients.Count - 1).Url = typEventSetup.Url


            End Select

            ' Every recipient in the list is stamped, including entries the caller put there. Sent
            ' = No leaves them pending for delivery.
            For Each typRecipient As cls_NotificationRecipient In lstRecipients
                typRecipient.DebtorID = lDebtorID
                typRecipient.SenderReceiverID = lSenderReceiverID
                typRecipient.Sent = YesNoType.No
                typRecipient.NotificationID = lNotificationID
            Next

            ' bWithinTransaction is True from CreateNotification, so the save joins that event's
            ' open transaction.
            Return clsNotificationRecipient.SaveNotificationRecipients(lstRecipients, typConnection, bWithinTransaction)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Selects unprocessed events with their event type's Param row. It exposes NumField3 as the
    ''' reporting delay in seconds and aliases E.ID as EventID. The INNER JOIN drops any event whose
    ''' EventTypeID has no Param row.
    ''' </summary>
    Public Shared Function GetSQL_EventsToCreateNotificationsFrom() As String
        Dim str As String = ""

        str = " SELECT E.*, " &
              " E.ID as EventID, " &
              " P_EventType.Code as EventTypeCode, " &
              " P_EventTYpe.NumField1 as EventTypeEnum, " &
              " P_EventType.NumField3 as ReportingDelaySeconds " &
              " From [Event] E " &
              " INNER Join [Param] P_EventType ON E.EventTypeID  = P_EventType.ID " &
              " WHERE EventProcessed = CAST(0 As bit) "

        Return str
    End Function


End Class

''' <summary>
''' Returned by CreateNotifications. Errors has no initializer, so the creator must assign a list
''' before adding to it, as CreateNotifications does.
''' </summary>
Public Class clsCreateNotificationResult
    ''' <summary>
    ''' Stored as an Integer holding an eEventExportResultType value; it starts as Successful, so it
    ''' must be set explicitly to report anything else.
    ''' </summary>
    Public Property Result As Integer = eEventExportResultType.Successful
    Public Property NotificationsCreated As Integer
    Public Property EventsSkipped As Integer
    Public Property Errors As List(Of String)
    Public Property Exceptions As Integer

End Class
