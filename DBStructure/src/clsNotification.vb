' Maps rows of the [Notification] table to cls_Notification objects and back, building SELECT,
' INSERT, UPDATE and DELETE text by string concatenation and passing it to the connector carried
' on typConnection. Reads go from GetSQL_Notification, which appends a caller-supplied clause,
' through the connector's GetDataSet, to Populate_NotificationList, which turns each row into an
' object. Writes go through SaveNotification, which reloads the row by ID to choose between
' UpdateNotification and InsertNotification. Each of those runs its statement inside its own
' transaction unless the caller says one is already open. Failures are reported to the handler on
' typConnection and become default results: an empty list, a blank object, False, or a logging
' statement in place of SQL.
Imports System.Collections.Generic
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

''' <summary>
''' Every member is Shared and the class keeps no state between calls, so all database access and
''' error reporting depend on the connector and handler inside the IConnectionVars passed to each
''' method.
''' </summary>
Public Class clsNotification

#Region "Class Constants"
    Public Const TAG_ELEMENT_FIELD_OPEN As String = "["
    Public Const TAG_ELEMENT_FIELD_CLOSE As String = "]"
    Public Const TAG_DATA_FIELD_OPEN As String = "<<"
    Public Const TAG_DATA_FIELD_CLOSE As String = ">>"
#End Region

#Region "Populate Functions"

    ''' <summary>
    ''' Converts the first table of a dataset into notification objects, one per row, in row order.
    ''' Column names read here must match those selected by GetSQL_Notification. If a row throws
    ''' during conversion, the Catch reports it and the list is returned with only the rows added
    ''' before that one.
    ''' </summary>
    Public Shared Function Populate_NotificationList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_Notification)
        Dim lstNotificationList As New List(Of cls_Notification)

        Try
            ' DatasetIsEmpty gives a three-way answer. The True case, meaning no rows, has no
            ' branch, so an empty result returns an empty list without reporting anything.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typNotification As New cls_Notification
                        typNotification.ID = drwRow("ID")
                        typNotification.EventTypeID = drwRow("EventTypeID")
                        typNotification.EventID = drwRow("EventID")

                        ' A NULL NotificationDate leaves the property at its default rather than
                        ' failing the assignment.
                        If IsDBNull(drwRow("NotificationDate")) = False Then
                            typNotification.NotificationDate = drwRow("NotificationDate")
                        End If

                        typNotification.NotificationDataTypeID = drwRow("NotificationDataTypeID")
                        typNotification.NotificationDeliveryTypeID = drwRow("NotificationDeliveryTypeID")
                        typNotification.NotificationProcessed = drwRow("NotificationProcessed")

                        ' A NULL processed date leaves the property at Date.MinValue. The writers
                        ' treat any value not above Date.MinValue as NULL, so a NULL column stays
                        ' NULL after a load and save.
                        If IsDBNull(drwRow("NotificationProcessedDate")) = False Then
                            typNotification.NotificationProcessedDate = drwRow("NotificationProcessedDate")
                        End If

                        ' A NULL group value is left at the property default. The writers compare
                        ' it with Nothing to write NULL back, which keeps a NULL column NULL
                        ' across a load and save.
                        If IsDBNull(drwRow("EventGroupGuid")) = False Then
                            typNotification.EventGroupGuid = drwRow("EventGroupGuid")
                        End If

                        typNotification.NumberAttempts = drwRow("NumberAttempts")
                        typNotification.SuspendedFlag = drwRow("SuspendedFlag")

                        lstNotificationList.Add(typNotification)
                    Next
                ' A failed query reports the exception stored on the connector and leaves the Try
                ' early, so the caller gets an empty list that looks the same as no matches.
                Case TrueFalseErrorType.Err_Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstNotificationList
    End Function

#End Region

#Region "Write Functions"

    ''' <summary>
    ''' Runs the UPDATE built by GetSQL_Update_Notification. When bWithinTransaction is False, this
    ''' method owns the transaction: it begins it, commits on success and rolls back on failure.
    ''' When it is True, only the statement runs, and begin, commit and rollback are left to the
    ''' caller. The result is True only if the statement succeeded and, when this method owns the
    ''' transaction, the commit also succeeded.
    ''' </summary>
    Public Shared Function UpdateNotification(ByVal typNotifications As cls_Notification, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        Dim bSucceeded As Boolean = False

        Try
            'Start transaction
            If bWithinTransaction = False Then typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Update_Notification(typNotifications, typConnection)
            bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bSucceeded = True Then
                'Commit transaction
                If bWithinTransaction = False Then bSucceeded = typConnection.dbcConnector.CommitTransaction()
            End If

            ' This branch also handles a failed commit, because bSucceeded was overwritten by
            ' CommitTransaction's result. A commit that fails is therefore rolled back and
            ' reported like a failed statement.
            If bSucceeded = False Then
                'Rollback transaction
                If bWithinTransaction = False Then typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            'Rollback transaction
            If bWithinTransaction = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSucceeded
    End Function

    ''' <summary>
    ''' Follows the same transaction ownership rules as UpdateNotification. On the success path, it
    ''' also writes the connector's identity value into typNotifications.ID, so the caller's object
    ''' holds the new row's key afterwards.
    ''' </summary>
    Public Shared Function InsertNotification(ByVal typNotifications As cls_Notification, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        Dim bSucceeded As Boolean = False

        Try
            'Start transaction
            If bWithinTransaction = False Then typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Insert_Notification(typNotifications, typConnection)
            bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bSucceeded = True Then
                'Commit transaction
                If bWithinTransaction = False Then bSucceeded = typConnection.dbcConnector.CommitTransaction()
                typNotifications.ID = typConnection.dbcConnector.Identity()
            End If

            If bSucceeded = False Then
                'Rollback transaction
                If bWithinTransaction = False Then typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The stored connector error is cleared once it has been reported, so it does not
                ' remain on the connector for later calls to pick up.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            'Rollback transaction
            If bWithinTransaction = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSucceeded
    End Function

    ''' <summary>
    ''' The existence lookup runs before Update or Insert opens its own transaction. The caller's
    ''' bWithinTransaction flag is passed on unchanged, so the chosen write follows the same
    ''' ownership rule. Returns False when the lookup fails or the write fails.
    ''' </summary>
    Public Shared Function SaveNotification(ByVal typNotifications As cls_Notification, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        Dim bSucceeded As Boolean = False

        Try
            ' Insert or update is chosen by reloading the record. A lookup that finds no row means
            ' a new record, or one whose ID is no longer in the table, which is inserted and gets a
            ' fresh identity. A lookup that fails saves nothing and is reported.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_Notification(typConnection, " WHERE [ID] = " & typNotifications.ID))
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Err_Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    bSucceeded = UpdateNotification(typNotifications, typConnection, bWithinTransaction)
                Case Else
                    bSucceeded = InsertNotification(typNotifications, typConnection, bWithinTransaction)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSucceeded
    End Function

    ''' <summary>
    ''' ID is left out of the column list because the database assigns it and InsertNotification
    ''' reads it back through Identity. The value list must stay in the same order as the column
    ''' list. If building the text throws, the result becomes an EXEC LogCriticalError call carrying
    ''' this method's name, and InsertNotification executes that instead of the insert.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Notification(ByVal typNotifications As cls_Notification, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typNotifications
                sSQL = " INSERT INTO [Notification] "
                sSQL += " ( "

                sSQL += "  [EventTypeID] "
                sSQL += ", [EventID] "
                sSQL += ", [NotificationDate] "
                sSQL += ", [NotificationDataTypeID] "
                sSQL += ", [NotificationDeliveryTypeID] "
                sSQL += ", [NotificationProcessed] "
                sSQL += ", [NotificationProcessedDate] "
                sSQL += ", [EventGroupGuid] "
                sSQL += ", [NumberAttempts] "
                sSQL += ", [SuspendedFlag] "

                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "

                ' Numeric IDs are appended as their plain text. Dates and the group value go
                ' through the connector's Date2SQL and Str2SQL helpers, which produce their SQL
                ' literal form.
                sSQL += "  " & .EventTypeID
                sSQL += ", " & .EventID
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.NotificationDate)
                sSQL += ", " & .NotificationDataTypeID
                sSQL += ", " & .NotificationDeliveryTypeID
                ' The flag is written as an explicit bit cast. True becomes CAST(1 as bit) and
                ' False becomes CAST(0 as bit).
                sSQL += ", " & IIf(.NotificationProcessed = True, "CAST(1 as bit)", "CAST(0 as bit)")
                ' Date.MinValue means the date was never set. A notification loaded with a NULL
                ' processed date still holds MinValue, so this branch writes NULL again rather
                ' than a MinValue date.
                If .NotificationProcessedDate > Date.MinValue Then
                    sSQL += ", " & typConnection.dbcConnector.Date2SQL(.NotificationProcessedDate)
                Else
                    sSQL += ", NULL "
                End If
                ' A group value equal to Nothing is written as NULL. Any other value is converted
                ' with ToString and quoted by Str2SQL.
                If .EventGroupGuid = Nothing Then
                    sSQL += ", NULL "
                Else
                    sSQL += ", " & typConnection.dbcConnector.Str2SQL(.EventGroupGuid.ToString)
                End If
                sSQL += ", " & .NumberAttempts
                sSQL += ", " & .SuspendedFlag

                sSQL += " ) "
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Sets the same ten columns as the insert, in the same order, and picks the row by .ID, which
    ''' is never changed itself. On an exception it returns the same LogCriticalError fallback, and
    ''' UpdateNotification executes that text instead.
    ''' </summary>
    Public Shared Function GetSQL_Update_Notification(ByVal typNotifications As cls_Notification, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typNotifications

                sSQL = " UPDATE [Notification] "
                sSQL += " SET "

                sSQL += " [EventTypeID] = " & .EventTypeID
                sSQL += ", [EventID] = " & .EventID
                sSQL += ", [NotificationDate] = " & typConnection.dbcConnector.Date2SQL(.NotificationDate)
                sSQL += ", [NotificationDataTypeID] = " & .NotificationDataTypeID
                sSQL += ", [NotificationDeliveryTypeID] = " & .NotificationDeliveryTypeID
                sSQL += ", [NotificationProcessed] = " & IIf(.NotificationProcessed = True, "CAST(1 as bit)", "CAST(0 as bit)")
                If .NotificationProcessedDate > Date.MinValue Then
                    sSQL += ", [NotificationProcessedDate] =" & typConnection.dbcConnector.Date2SQL(.NotificationProcessedDate)
                Else
                    sSQL += ", [NotificationProcessedDate] = NULL "
                End If
                If .EventGroupGuid = Nothing Then
                    sSQL += ", [EventGroupGuid] = NULL "
                Else
                    sSQL += ", [EventGroupGuid] = " & typConnection.dbcConnector.Str2SQL(.EventGroupGuid.ToString)
                End If
                sSQL += ", [NumberAttempts] = " & .NumberAttempts
                sSQL += ", [SuspendedFlag] = " & .SuspendedFlag

                sSQL += " WHERE "
                ' An ID with no matching row updates nothing. SaveNotification avoids sending this
                ' for missing rows by checking existence first and inserting instead.
                sSQL += " [ID] = " & .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the statement; running it is left to the caller. For an ID of 42 the text is "
    ''' DELETE [Notification]  WHERE  [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_Notification(ByVal typNotifications As cls_Notification, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String

        Try
            sSQL = " DELETE [Notification] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typNotifications.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must start with a space and its
    ''' own keyword. For example, " WHERE [ID] = 5" gives "... FROM [Notification]  WHERE [ID] = 5".
    ''' An empty condition selects every row. The column list must keep the names that
    ''' Populate_NotificationList reads.
    ''' </summary>
    Public Shared Function GetSQL_Notification(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String

        Try
            sSQL = " SELECT "

            sSQL += "  [ID] "
            sSQL += ", [EventTypeID] "
            sSQL += ", [EventID] "
            sSQL += ", [NotificationDate] "
            sSQL += ", [NotificationDataTypeID] "
            sSQL += ", [NotificationDeliveryTypeID] "
            sSQL += ", [NotificationProcessed] "
            sSQL += ", [NotificationProcessedDate] "
            sSQL += ", [EventGroupGuid] "
            sSQL += ", [NumberAttempts] "
            sSQL += ", [SuspendedFlag] "

            sSQL += " FROM [Notification] "
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region "Read Functions"

    ''' <summary>
    ''' Builds a WHERE clause from the numeric ID and defers to the string overload. For an ID of
    ''' 17, the search clause is " WHERE [ID] = 17".
    ''' </summary>
    Public Shared Function GetNotification(ByVal lNotificationsID As Long, ByVal typConnection As IConnectionVars) As cls_Notification
        Dim typNotifications As New cls_Notification

        Try
            typNotifications = GetNotification(" WHERE [ID] = " & lNotificationsID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typNotifications
    End Function

    ''' <summary>
    ''' The clause is used verbatim, so which row comes first depends on any ORDER BY the caller
    ''' includes. An exception also ends in a blank notification, so callers cannot tell an error
    ''' from no match except by ID 0.
    ''' </summary>
    Public Shared Function GetNotification(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_Notification
        Try
            Dim sSQL As String = GetSQL_Notification(typConnection, sSearchClause)
            Dim lstNotificationList As List(Of cls_Notification) = Populate_NotificationList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            ' Only the first matching row is returned. When nothing matches, a new blank
            ' notification with ID 0 is returned instead of Nothing.
            If lstNotificationList.Count > 0 Then Return lstNotificationList(0)

            Return New cls_Notification()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return New cls_Notification()
    End Function

    ''' <summary>
    ''' Returns every row the clause matches, in the order the dataset gives them. It returns an
    ''' empty list both when nothing matches and when the query or conversion fails.
    ''' </summary>
    Public Shared Function GetNotificationList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_Notification)
        Dim lstNotificationList As New List(Of cls_Notification)

        Try
            Dim sSQL As String = GetSQL_Notification(typConnection, sSearchClause)
            lstNotificationList = Populate_NotificationList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstNotificationList
    End Function

#End Region

#Region "Logic Tests"

    ''' <summary>
    ''' Returns True only for the Notification values listed in the first Case and False for every
    ''' other value. A new notification type counts here only once it is added to that list.
    ''' </summary>
    Public Shared Function ExportAndMailingTypeIsNotificationType(ByVal enumExportType As LANTAVIA.Enums.EnumEmailAndExportType) As Boolean
        Select Case enumExportType
            Case EnumEmailAndExportType.Notification_AccountIsSetup, EnumEmailAndExportType.Notification_AccountIsSetup_Admin, EnumEmailAndExportType.Notification_AccountIsSetup_Ad_Hoc,
             EnumEmailAndExportType.Notification_AccountIsUpdated, EnumEmailAndExportType.Notification_AccountIsUpdated_Admin, EnumEmailAndExportType.Notification_AccountIsUpdated_Ad_Hoc,
             EnumEmailAndExportType.Notification_MedicalReview_Manager, EnumEmailAndExportType.Notification_MedicalReview_Manager_Admin,
             EnumEmailAndExportType.Notification_MedicalReview_NoManager, EnumEmailAndExportType.Notification_MedicalReview_NoManager_Admin,
             EnumEmailAndExportType.Notification_MedicalReview_Completed, EnumEmailAndExportType.Notification_MedicalReview_Completed_Admin, EnumEmailAndExportType.Notification_MedicalReview_Completed_ND,
             EnumEmailAndExportType.Notification_MedicalReview_NeedsScheduled, EnumEmailAndExportType.Notification_MedicalReview_NeedsScheduled_Admin, EnumEmailAndExportType.Notification_MedicalReview_NeedsScheduled_ND,
             EnumEmailAndExportType.Notification_MedicalReview_Ombudsman, EnumEmailAndExportType.Notification_MedicalReview_Ombudsman_Admin, EnumEmailAndExportType.Notification_MedicalReview_Ombudsman_ND,
             EnumEmailAndExportType.Notification_MedicalReview_Completed_DM_BEI, EnumEmailAndExportType.Notification_MedicalReview_Completed_DM_NBEI,
             EnumEmailAndExportType.Notification_Template_Completed_Manager, EnumEmailAndExportType.Notification_Template_Completed_NoManager,
             EnumEmailAndExportType.Notification_Template_Pending_Manager, EnumEmailAndExportType.Notification_Template_Pending_NoManager

                Return True
            Case Else : Return False
        End Select
    End Function

#End Region

End Class
