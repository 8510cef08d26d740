' Writes one row to the NotificationLog table for each notification request, holding the request
' and response text, the HTTP status code and a message. All values go in as named parameters, not
' as text inside the SQL. The document type ID is looked up through clsParamVar before the insert.
' Any failure is passed to chlHandler.Err_Handler, and the method reports it by returning False.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The log of notification exports ([NotificationLog], columns as cls_NotificationLog names
''' them): one row per request sent, with the answer.
''' </summary>
Public Class clsNotificationLog

    ''' <summary>
    ''' Writes one log row; the document type is the EXPORT_MAILING_TYPE entry of eExportType.
    ''' </summary>
    Public Shared Function CreateNotificationLog(ByVal eExportType As EnumEmailAndExportType,
                                                 ByVal lNotificationID As Long,
                                                 ByVal lDocumentID As Long,
                                                 ByVal iHTTPStatusCode As Integer,
                                                 ByVal sRequest As String,
                                                 ByVal sResponse As String,
                                                 ByVal sMessage As String,
                                                 ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' The column names come from cls_NotificationLog constants, and the VALUES list must
            ' stay in the same order. GETDATE() fills both LastUpdated and CreateDate on the
            ' server, and the one @UserID value fills both LastUserID and CreateByID.
            Dim sSQL As String = " INSERT INTO [NotificationLog] ([" & cls_NotificationLog.C_DB_COL_NOTIFICATION_LOG_NOTIFICATION_ID & "], [" & cls_NotificationLog.C_DB_COL_NOTIFICATION_LOG_DOCUMENT_TYPE_ID & "], [" & cls_NotificationLog.C_DB_COL_NOTIFICATION_LOG_DOCUMENT_ID & "]" &
                                 ", [" & cls_NotificationLog.C_DB_COL_NOTIFICATION_LOG_HTTP_STATUS_CODE & "], [" & cls_NotificationLog.C_DB_COL_NOTIFICATION_LOG_REQUEST & "], [" & cls_NotificationLog.C_DB_COL_NOTIFICATION_LOG_RESPONSE & "], [" & cls_NotificationLog.C_DB_COL_NOTIFICATION_LOG_MESSAGE & "]" &
                                 ", [LastUpdated], [LastUserID], [CreateByID], [CreateDate]) " &
                                 " VALUES (@NotificationID, @DocumentTypeID, @DocumentID, @HTTPStatusCode, @Request, @Response, @Message, GETDATE(), @UserID, @UserID, GETDATE()) "
            ' The document type is the NumField1 value of the EXPORT_MAILING_TYPE entry whose key
            ' is the enum's integer value. If(x, "") turns a Nothing request, response or message
            ' into an empty string before it is bound.
            Dim htParameters As New Hashtable From {
                {"@NotificationID", lNotificationID},
                {"@DocumentTypeID", clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", CInt(eExportType), ReturnTypes.NumField1, False)},
                {"@DocumentID", lDocumentID},
                {"@HTTPStatusCode", iHTTPStatusCode},
                {"@Request", If(sRequest, "")},
                {"@Response", If(sResponse, "")},
                {"@Message", If(sMessage, "")},
                {"@UserID", typConnection.chlHandler.UserID}}
            ' ExecSQL returns False when the insert fails. The connector's stored exception is
            ' then the one that gets logged.
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL, htParameters)
            If Not bReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Returns False when the insert failed or an exception was caught and logged.
        Return bReturn
    End Function

End Class
