''' <summary>
''' Holds one notification log record as public fields, plus string constants that give the database
''' column name for each field except the audit fields in the System region.
''' </summary>
Public Class cls_NotificationLog


#Region "Consts"
    ''' <summary>
    ''' Each constant equals the name of the field it matches, e.g.
    ''' C_DB_COL_NOTIFICATION_LOG_HTTP_STATUS_CODE is "HTTPStatusCode".
    ''' </summary>
    Public Const C_DB_COL_NOTIFICATION_LOG_ID As String = "ID"
    Public Const C_DB_COL_NOTIFICATION_LOG_NOTIFICATION_ID As String = "NotificationID"
    Public Const C_DB_COL_NOTIFICATION_LOG_DOCUMENT_TYPE_ID As String = "DocumentTypeID"
    Public Const C_DB_COL_NOTIFICATION_LOG_DOCUMENT_ID As String = "DocumentID"
    Public Const C_DB_COL_NOTIFICATION_LOG_HTTP_STATUS_CODE As String = "HTTPStatusCode"
    Public Const C_DB_COL_NOTIFICATION_LOG_REQUEST As String = "Request"
    Public Const C_DB_COL_NOTIFICATION_LOG_RESPONSE As String = "Response"
    Public Const C_DB_COL_NOTIFICATION_LOG_MESSAGE As String = "Message"
#End Region

#Region "Variables"
    Public ID As Long
    Public NotificationID As Long
    Public DocumentTypeID As Long
    Public DocumentID As Long
    Public HTTPStatusCode As Integer
    ''' <summary>
    ''' Text fields start as empty strings rather than Nothing.
    ''' </summary>
    Public Request As String = ""
    Public Response As String = ""
    Public Message As String = ""
#Region "System"
    Public LastUpdated As Date
    Public LastUserID As Long
    Public CreateByID As Long
    Public CreateDate As Date
#End Region
#End Region

End Class
