' Maps rows of the SMSLog table to cls_SMSLog objects and builds the SQL text that reads, inserts,
' updates and deletes those rows. The GetSQL_ functions only build strings, and InsertSMSLog,
' UpdateSMSLog and DeleteSMSLog pass those strings to typConnection.dbcConnector inside a
' transaction. CreateSMSLog fills a new entry from an export type and a reference ID and then
' calls InsertSMSLog, while GetSMSLog runs GetSQL_SMSLog and turns the first row into an object
' through Populate_SMSLog. Every routine reports failures through
' typConnection.chlHandler.Err_Handler rather than throwing, so callers only see a False result, a
' default object or a logging statement.
Imports CommonLibrary
Imports DBConnector
Imports DevExpress.Utils.Filtering.Internal
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsSMSLog


       ''' <summary>
       ''' Copies one SMSLog row into a new cls_SMSLog. Only LastUpdated and CreateDate are checked
       ''' for DBNull. A DBNull in any Long column makes CType throw, and the catch then returns the
       ''' object filled up to that column. DBNull text columns become empty strings through
       ''' ToString. DocumentID_2 is not read, which matches the column list of GetSQL_SMSLog.
       ''' </summary>
       Public Shared Function Populate_SMSLog(ByVal rowSMSLog As DataRow, ByVal typConnection As IConnectionVars) As cls_SMSLog
           Dim typSMSLog As New cls_SMSLog
           Try
               With rowSMSLog
                   typSMSLog.ID = CType(rowSMSLog("ID"), Long)
                   typSMSLog.DocumentTypeID = CType(rowSMSLog("DocumentTypeID"), Long)
                   typSMSLog.DocumentID = CType(rowSMSLog("DocumentID"), Long)
                   typSMSLog.DocumentNo = rowSMSLog("DocumentNo").ToString
                   typSMSLog.StatusID = CType(rowSMSLog("StatusID"), Long)
                   If Not IsDBNull(rowSMSLog("LastUpdated")) Then typSMSLog.LastUpdated = CType(rowSMSLog("LastUpdated"), Date)
                   typSMSLog.LastUserID = CType(rowSMSLog("LastUserID"), Long)
                   typSMSLog.CreateByID = CType(rowSMSLog("CreateByID"), Long)
                   If Not IsDBNull(rowSMSLog("CreateDate")) Then typSMSLog.CreateDate = CType(rowSMSLog("CreateDate"), Date)
                   typSMSLog.Message = rowSMSLog("Message").ToString
                   typSMSLog.ErrorMessage = rowSMSLog("ErrorMessage").ToString
               End With
           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
           End Try
           Return typSMSLog
       End Function

       ''' <summary>
       ''' Always opens its own transaction, unlike InsertSMSLog and DeleteSMSLog, so it must not be
       ''' called while a caller's transaction is open on the same connector. It commits only when
       ''' the UPDATE ran. If either the UPDATE or the commit fails, it rolls back and reports the
       ''' connector's stored error.
       ''' </summary>
       Public Shared Function UpdateSMSLog(ByVal typSMSLog As cls_SMSLog, ByVal typConnection As IConnectionVars) As Boolean
           Dim blnResult As Boolean = False
           Try

               Dim strSQL As String = ""

               typConnection.dbcConnector.BeginTransaction()

               strSQL = GetSQL_Update_SMSLog(typSMSLog, typConnection)
               blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)

               If blnResult Then
                   blnResult = typConnection.dbcConnector.CommitTransaction()
               End If

               If Not blnResult Then
                   typConnection.dbcConnector.RollbackTransaction()
                   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
               End If

           Catch ex As Exception
               typConnection.dbcConnector.RollbackTransaction()
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
           End Try
           Return blnResult
       End Function

       ''' <summary>
       ''' When bUseTransaction is True, the caller owns the transaction: no begin, commit or
       ''' rollback happens on the normal path, and the ExecTransaction result is returned for the
       ''' caller to act on. When it is False, a failed exec or commit is rolled back, reported, and
       ''' the connector's stored error is cleared so it does not carry over to the next call.
       ''' </summary>
       Public Shared Function InsertSMSLog(ByVal typSMSLog As cls_SMSLog, ByVal typConnection As IConnectionVars, Optional ByVal bUseTransaction As Boolean = False) As Boolean
           Dim blnResult As Boolean = False
           Try

               Dim strSQL As String = ""


               If Not bUseTransaction Then typConnection.dbcConnector.BeginTransaction()

               strSQL = GetSQL_Insert_SMSLog(typSMSLog, typConnection)
               blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)


               If Not bUseTransaction Then
                   If blnResult Then
                       blnResult = typConnection.dbcConnector.CommitTransaction()
                   End If

                   If Not blnResult Then
                       typConnection.dbcConnector.RollbackTransaction()
                       typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                       typConnection.dbcConnector.ClearErrorException()
                       Return False
                   End If
               End If


           Catch ex As Exception
               ' This rollback runs whatever bUseTransaction is, so an exception here also ends a
               ' transaction that the caller opened.
               typConnection.dbcConnector.RollbackTransaction()
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
           End Try
           Return blnResult
       End Function


       ''' <summary>
       ''' Follows the same transaction rules as InsertSMSLog: with bUseTransaction True, the caller
       ''' must commit or roll back using the returned result.
       ''' </summary>
       Public Shared Function DeleteSMSLog(ByVal typSMSLog As cls_SMSLog, ByVal typConnection As IConnectionVars, Optional ByVal bUseTransaction As Boolean = False) As Boolean
           Dim blnResult As Boolean = False
           Try

               Dim strSQL As String = ""


               If Not bUseTransaction Then typConnection.dbcConnector.BeginTransaction()

               strSQL = GetSQL_Delete_SMSLog(typSMSLog, typConnection)
               blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)


               If Not bUseTransaction Then
                   If blnResult Then
                       blnResult = typConnection.dbcConnector.CommitTransaction()
                   End If

                   If Not blnResult Then
                       typConnection.dbcConnector.RollbackTransaction()
                       typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                       typConnection.dbcConnector.ClearErrorException()
                       Return False
                   End If
               End If


           Catch ex As Exception
               typConnection.dbcConnector.RollbackTransaction()
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
           End Try
           Return blnResult
       End Function

       ''' <summary>
       ''' Builds a new entry for one exported document and inserts it through InsertSMSLog, passing
       ''' bUseTransaction through unchanged. DocumentNo, Message and ErrorMessage keep the defaults
       ''' of cls_SMSLog. LastUpdated is set here but not used by the INSERT, which takes the
       ''' server's getdate() for that column. An exception during the parameter lookups returns
       ''' False without touching the database.
       ''' </summary>
       Public Shared Function CreateSMSLog(ByVal eExportType As LANTAVIA.Enums.EnumEmailAndExportType, ByVal lReferenceID As Long, ByVal typConnection As IConnectionVars, Optional ByVal lReferenceID_2 As Long = 0, Optional ByVal bUseTransaction As Boolean = False) As Boolean
           Try
               Dim typSMSLog As New LANTAVIA.Entities.cls_SMSLog

               ' Resolves the enum value to the ID stored in the parameter table under
               ' EXPORT_MAILING_TYPE (NumField1), and this ID becomes DocumentTypeID.
               Dim lExportType As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", eExportType, ReturnTypes.NumField1, False)

               typSMSLog.DocumentTypeID = lExportType
               typSMSLog.DocumentID = lReferenceID
               ' Every new entry starts in the EMAILLOG_STATUS value that belongs to
               ' EnumEmailLogDetailStatus.Unread.
               typSMSLog.StatusID = clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogDetailStatus.Unread, ReturnTypes.NumField1, False)
               typSMSLog.LastUpdated = Now
               typSMSLog.CreateByID = typConnection.chlHandler.UserID
               typSMSLog.CreateDate = Now
               typSMSLog.LastUserID = typConnection.chlHandler.UserID

               typSMSLog.DocumentID_2 = lReferenceID_2

               Return InsertSMSLog(typSMSLog, typConnection, bUseTransaction)
           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
               Return False
           End Try
       End Function

       ''' <summary>
       ''' Numeric fields are joined straight into the text, and string fields go through Str2SQL.
       ''' The IF NOT EXISTS guard on the triple DocumentTypeID, DocumentID and DocumentID_2 makes a
       ''' repeat call add nothing. For example, a first call with 5, 100, 0 inserts a row, and a
       ''' second call with 5, 100, 0 runs but inserts no row.
       ''' </summary>
       Public Shared Function GetSQL_Insert_SMSLog(ByVal typSMSLog As cls_SMSLog, ByVal typConnection As IConnectionVars) As String
           Dim strSQL As String = ""

           Try
               With typSMSLog
                   strSQL = "IF NOT EXISTS (SELECT TOP 1 * FROM SMSLog WHERE DocumentTypeID = " & .DocumentTypeID & " AND DocumentID = " & .DocumentID & " And DocumentID_2 = " & .DocumentID_2 & " ) "
                   strSQL &= " BEGIN "
                   strSQL &= " INSERT INTO [SMSLog] "
                   strSQL &= " ( "
                   strSQL &= "  [DocumentTypeID] "
                   strSQL &= ", [DocumentID] "
                   strSQL &= ", [DocumentNo] "
                   strSQL &= ", [StatusID] "
                   strSQL &= ", [LastUpdated] "
                   strSQL &= ", [LastUserID] "
                   strSQL &= ", [CreateByID] "
                   strSQL &= ", [CreateDate] "
                   strSQL &= ", [Message] "
                   strSQL &= ", [ErrorMessage] "
                   strSQL &= ", [DocumentID_2]"
                   strSQL &= " ) "
                   strSQL &= " VALUES "
                   strSQL &= " ( "
                   strSQL &= "  " & .DocumentTypeID
                   strSQL &= ", " & .DocumentID
                   strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DocumentNo)
                   strSQL &= ", " & .StatusID
                   ' LastUpdated comes from the database server clock, while CreateDate below
                   ' comes from the object through Date2SQL.
                   strSQL &= ", getdate() "
                   strSQL &= ", " & .LastUserID
                   strSQL &= ", " & .CreateByID
                   strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.CreateDate)
                   strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Message)
                   strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
                   strSQL &= ", " & .DocumentID_2
                   strSQL &= " ) "
                   strSQL &= " END "
               End With
           Catch ex As Exception
               ' On failure, the builders return a call to LogCriticalError carrying the method
               ' name, so the caller executes a logging statement instead of a half-built command.
               strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
           End Try
           Return strSQL
       End Function

       ''' <summary>
       ''' Rewrites every column except ID and DocumentID_2 for the row with the given ID.
       ''' CreateDate, CreateByID and the text fields are written from the object as they stand, so
       ''' the object should first be loaded, for example through GetSMSLog, or those columns get
       ''' the object's defaults.
       ''' </summary>
       Public Shared Function GetSQL_Update_SMSLog(ByVal typSMSLog As cls_SMSLog, ByVal typConnection As IConnectionVars) As String
           Dim strSQL As String = ""

           Try
               With typSMSLog
                   strSQL = " UPDATE [SMSLog] "
                   strSQL &= " SET "
                   strSQL &= "  [DocumentTypeID] = " & .DocumentTypeID
                   strSQL &= ", [DocumentID] = " & .DocumentID
                   strSQL &= ", [DocumentNo] = " & typConnection.dbcConnector.Str2SQL(.DocumentNo)
                   strSQL &= ", [StatusID] = " & .StatusID
                   strSQL &= ", [LastUpdated] = getdate() "
                   strSQL &= ", [LastUserID] = " & .LastUserID
                   strSQL &= ", [CreateByID] = " & .CreateByID
                   strSQL &= ", [CreateDate] = " & typConnection.dbcConnector.Date2SQL(.CreateDate)
                   strSQL &= ", [Message] = " & typConnection.dbcConnector.Str2SQL(.Message)
                   strSQL &= ", [ErrorMessage] = " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
                   strSQL &= " WHERE "
                   strSQL &= " [ID] "
                   strSQL &= " = "
                   strSQL &= .ID
               End With
           Catch ex As Exception
               strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
           End Try
           Return strSQL
       End Function

       ''' <summary>
       ''' Only typSMSLog.ID is used. An ID that matches no row gives a DELETE that affects nothing.
       ''' </summary>
       Public Shared Function GetSQL_Delete_SMSLog(ByVal typSMSLog As cls_SMSLog, ByVal typConnection As IConnectionVars) As String
           Dim strSQL As String = ""

           Try
               strSQL = " DELETE FROM [SMSLog] "
               strSQL &= " WHERE "
               strSQL &= " [ID] = " & typSMSLog.ID

           Catch ex As Exception
               strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
           End Try
           Return strSQL
       End Function

       ''' <summary>
       ''' sCondition is appended right after FROM [SMSLog] without any space or checking, so it
       ''' must start with a space and hold a complete clause such as " WHERE [ID] = 7".
       ''' DocumentID_2 is not selected.
       ''' </summary>
       Public Shared Function GetSQL_SMSLog(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
           Dim strSQL As String = ""

           Try
               strSQL = " SELECT "
               strSQL &= "  [ID] "
               strSQL &= ", [DocumentTypeID] "
               strSQL &= ", [DocumentID] "
               strSQL &= ", [DocumentNo] "
               strSQL &= ", [StatusID] "
               strSQL &= ", [LastUpdated] "
               strSQL &= ", [LastUserID] "
               strSQL &= ", [CreateByID] "
               strSQL &= ", [CreateDate] "
               strSQL &= ", [Message] "
               strSQL &= ", [ErrorMessage] "
               strSQL &= " FROM [SMSLog] "
               strSQL &= sCondition

               Return strSQL

           Catch ex As Exception
               strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

           End Try
           Return strSQL
       End Function

       ''' <summary>
       ''' sHeaderIDVariable is placed into the SQL text as it is, twice, so it must be a valid SQL
       ''' expression for an EmailLogHeader ID. Unlike GetSQL_Insert_SMSLog, this statement has no
       ''' duplicate check, so running it twice for the same header adds the lines twice.
       ''' </summary>
       Public Shared Function GetSQL_InsertSMSLogFromEmailLog(ByVal sHeaderIDVariable As String, ByVal typConnection As IConnectionVars) As String
           Dim strSQL As String = ""
           Try

               ' The guard inserts only when the header's RunningTypeID matches NumField6 of an
               ' EXPORT_MAILING_TYPE parameter that has an active SMSTemplate whose TemplateForID
               ' is that parameter's ID.
               strSQL = "IF EXISTS(SELECT TOP 1 EmailLogHeader.ID FROM EmailLogHeader "
               strSQL &= " INNER JOIN Param AS P_ExportType ON P_ExportType.NumField6 = EmailLogHeader.RunningTypeID AND P_ExportType.Param = 'EXPORT_MAILING_TYPE' "
               strSQL &= " INNER JOIN SMSTemplate ON SMSTemplate.TemplateForID = P_ExportType.ID AND SMSTemplate.Active = 1"
               strSQL &= " WHERE EmailLogHeader.ID = " & sHeaderIDVariable & " )" & vbCrLf
               strSQL &= " BEGIN " & vbCrLf
               strSQL &= "       INSERT INTO SMSLog(DocumentTypeID, DocumentID, DocumentNo, StatusID, LastUpdated, LastUserID, CreateByID, CreateDate)" & vbCrLf
               ' Adds one SMSLog row for each EmailLogLines row of the header, with DocumentTypeID
               ' set to the parameter ID, DocumentID to RefID and DocumentNo to RefNo. The Unread
               ' status ID and the user ID are fixed into the text when the string is built, not
               ' when it runs.
               strSQL &= "       SELECT P_ExportType.ID, EmailLogLines.RefID, EmailLogLines.RefNo, " & clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogDetailStatus.Unread, ReturnTypes.NumField1, False)
               strSQL &= ", GetDate(), " & typConnection.chlHandler.UserID & ", " & typConnection.chlHandler.UserID & ", GetDate() " & vbCrLf
               strSQL &= "       FROM EmailLogHeader " & vbCrLf
               strSQL &= "       INNER JOIN EmailLogLines ON EmailLogLines.HeaderID = EmailLogHeader.ID " & vbCrLf
               strSQL &= "       INNER JOIN Param AS P_ExportType ON P_ExportType.NumField6 = EmailLogHeader.RunningTypeID AND P_ExportType.Param = 'EXPORT_MAILING_TYPE' "
               strSQL &= "       WHERE EmailLogHeader.ID = " & sHeaderIDVariable & vbCrLf
               strSQL &= " END" & vbCrLf

           Catch ex As Exception
               strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

           End Try
           Return strSQL
       End Function


       ''' <summary>
       ''' Looks up a single entry by primary key by building the WHERE clause and handing it to the
       ''' string overload.
       ''' </summary>
       Public Shared Function GetSMSLog(ByVal lSMSLogID As Long, ByVal typConnection As IConnectionVars) As cls_SMSLog
           Dim retSMSLog As New cls_SMSLog
           Try
               retSMSLog = GetSMSLog(" WHERE [ID] = " & lSMSLogID, typConnection)
           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
           End Try
           Return retSMSLog
       End Function

       ''' <summary>
       ''' Returns only the first row when the clause matches several. A search with no match and a
       ''' failed query both return a new default cls_SMSLog, so callers can only tell them apart
       ''' through what Err_Handler reported.
       ''' </summary>
       Public Shared Function GetSMSLog(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_SMSLog
           Dim retSMSLog As New cls_SMSLog
           Try

               Dim strSQL As String = ""
               strSQL = GetSQL_SMSLog(typConnection, sSearchClause)
               Dim datDS As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

               ' DatasetIsEmpty returns -1 for a query error, 0 when rows came back and 1 for an
               ' empty result, and each value is handled as commented.
               Select Case typConnection.dbcConnector.DatasetIsEmpty(datDS)
                   Case -1
                       'Error, System Exception
                       typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                   Case 0
                       'OK, NOT EMPTY
                       retSMSLog = Populate_SMSLog(datDS.Tables(0).Rows(0), typConnection)
                   Case 1
                       'OK, EMPTY
               End Select

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
           End Try
           Return retSMSLog
       End Function


   End Class
