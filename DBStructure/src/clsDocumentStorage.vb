' Maps rows of the DocumentStorage table to cls_DocumentStorage objects and keeps each record in
' step with a file service reached over HTTP. Reads build a SELECT with GetSQL_DocumentStorage,
' run it through the connection's dbcConnector and turn rows into objects with
' Populate_DocumentStorage. Insert, update and delete work in a fixed order:
' SetAuditReference_Description builds the audit text, the row SQL and the audit-log SQL run
' through ExecTransaction, and only after that database step succeeds is the file service called
' to save or remove the stored content. Stored files come back from the service as JSON, which is
' deserialized to cls_FileStructure and written to disk, either for the caller to keep or for
' printing. Errors go to the connection's chlHandler and are not rethrown, so callers see False,
' 0, blank objects or empty lists instead of exceptions.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports Newtonsoft.Json
Imports System.Net.Http
Imports CommonLibrary

Public Class clsDocumentStorage
    ''' <summary>
    ''' A single shared helper instance that every HTTP call in this class uses: saving, removing
    ''' and fetching stored file content.
    ''' </summary>
    Private Shared gcmlAPIHelper As New APIHelper()
    ''' <summary>Populates a cls_DocumentStorage object.</summary>
    ''' <param name="lRow">Row that is to be populated.</param>
    ''' <returns>cls_DocumentStorage</returns>
    Public Shared Function Populate_DocumentStorage(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_DocumentStorage

        ' The object is created before the Try so callers always receive an instance. When the
        ' dataset has no rows or the check fails, it keeps its default values. lRow is a
        ' zero-based row index, which lets GetDocumentStorageByDocIdAndType map each row of one
        ' dataset in turn.
        Dim typDocumentStorage As New cls_DocumentStorage

        Try
            ' DatasetIsEmpty has three outcomes. False_ means rows exist, True_ means none, and
            ' Error_Occured means the check itself failed. Only False_ fills the object.
            Dim tfeResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If tfeResult <> TrueFalseErrorType.Error_Occured Then
                If tfeResult = TrueFalseErrorType.False_ Then
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' The numeric columns are converted with CType, so they must hold non-null
                        ' values; a DBNull there throws and is handled by the Catch. Text columns
                        ' use ToString, which turns DBNull into an empty string.
                        typDocumentStorage.ID = CType(.Item("ID"), Long)
                        typDocumentStorage.Description = .Item("Description").ToString()
                        typDocumentStorage.Filename = .Item("Filename").ToString()
                        typDocumentStorage.Filename_System = .Item("Filename_System").ToString()
                        typDocumentStorage.Notes = .Item("Notes").ToString()
                        typDocumentStorage.CategoryID = CType(.Item("CategoryID"), Long)
                        typDocumentStorage.ReferenceTypeID = CType(.Item("ReferenceTypeID"), Long)
                        typDocumentStorage.ReferenceID = CType(.Item("ReferenceID"), Long)
                        typDocumentStorage.VersionNo = .Item("VersionNo").ToString()
                        typDocumentStorage.Active = CType(.Item("Active"), Integer)
                        ' LastUpdated is the only column checked for DBNull. When it is null, the
                        ' property keeps its default value.
                        If (Not (System.DBNull.Value.Equals(.Item("LastUpdated")))) Then
                            typDocumentStorage.LastUpdated = CType(.Item("LastUpdated"), Date)
                        End If
                        typDocumentStorage.UserID = CType(.Item("UserID"), Long)
                    End With
                End If
            Else
                ' Reports the exception stored by the connector, because the failure happened
                ' inside DatasetIsEmpty and not in this method.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Populate_DocumentStorage = typDocumentStorage

    End Function

    ''' <summary>
    ''' Writes the edited record and its audit entry. When the file content is flagged as changed,
    ''' it then uploads that content to the file service. Returns True only if every step that runs
    ''' succeeds. The original object is used only to build the before-and-after audit text.
    ''' </summary>
    Public Shared Function UpdateDocumentStorage(ByVal typDocumentStorage As cls_DocumentStorage,
                                                 ByVal _typDocumentStorage_Original As cls_DocumentStorage,
                                                 ByVal typConnection As IConnectionVars) As Boolean

        UpdateDocumentStorage = False

        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String

            Dim sReferenceCode As String = ""
            Dim sDescription As String = ""

            'Get String for Audit Log
            If Not SetAuditReference_Description(typDocumentStorage, sReferenceCode, sDescription, typConnection, _typDocumentStorage_Original) Then Exit Function

            ' The UPDATE statement and the audit-log insert are joined into one SQL text.
            ' ExecTransaction therefore receives both in a single call, so a failure stops the
            ' method before any file upload.
            sSQL = GetSQL_Update_DocumentStorage(typDocumentStorage, typConnection)

            sSQL &= clsAuditLog.GetSQLAuditLog(ENumAuditLog_SourceName.cls_DocumentStorage,
                                               EnumAuditLog_Action.Update,
                                               sReferenceCode, sDescription, typConnection,
                                               Nothing)

            sSQL &= vbNewLine & vbNewLine

            ' A False result here returns before the file service is contacted, so the stored
            ' content is never replaced for a record that failed to update.
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bSuccess Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            ' responseMessage stays Nothing when the content is unchanged. In that case bSuccess
            ' is still True from the transaction, so the failure branch below is skipped and the
            ' Nothing value is never read.
            Dim responseMessage As HttpResponseMessage = Nothing
            ' Only content flagged by _FileContent_Changed is uploaded again; edits to the
            ' metadata alone touch only the database. The database code is the last segment of the
            ' URL path.
            If typDocumentStorage._FileContent_Changed Then
                Dim strUrl As String = $"http://{sysInfo.ServerIP}:{sysInfo.ServerPortNo}/api/DocumentStorage/SaveDocumentStorage/{sysInfo.DatabaseCode}"
                Dim objFS = New With {.DocumentStorage = typDocumentStorage}
                responseMessage = gcmlAPIHelper.SaveDocumentStorage(strUrl, objFS)
                bSuccess = responseMessage.IsSuccessStatusCode
            End If

            If Not bSuccess Then
                ' The service's response body is the preferred error text. An empty body falls
                ' back to the message keyed DocumentStorage_7 from GetMLMessage.
                Dim resultErr As String = responseMessage.Content.ReadAsStringAsync().Result
                If resultErr = "" Then resultErr = typConnection.chlHandler.GetMLMessage("DocumentStorage_7")
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, resultErr, MsgBoxStyle.Critical)
                Return False
            End If
        Catch ex As Exception
            ' Forces a False return when an exception occurs after the transaction has already set
            ' bSuccess to True.
            bSuccess = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function
    ''' <summary>
    ''' Deletes the row and writes its audit entry in one ExecTransaction call, then asks the file
    ''' service to remove the stored content by ID. If the service call fails, the method returns
    ''' False, but the database delete has already been executed.
    ''' </summary>
    Public Shared Function DeleteDocumentStorage(ByVal typDocumentStorage As cls_DocumentStorage, ByVal typConnection As IConnectionVars) As Boolean

        DeleteDocumentStorage = False

        Dim result As String = Nothing
        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String

            Dim sReferenceCode As String = ""
            Dim sDescription As String = ""

            'Get String for Audit Log
            If Not SetAuditReference_Description(typDocumentStorage, sReferenceCode, sDescription, typConnection) Then Exit Function

            sSQL = GetSQL_Delete_DocumentStorage(typDocumentStorage, typConnection)

            sSQL &= clsAuditLog.GetSQLAuditLog(ENumAuditLog_SourceName.cls_DocumentStorage,
                                                EnumAuditLog_Action.Delete,
                                                sReferenceCode, sDescription, typConnection,
                                                Nothing)

            sSQL &= vbNewLine & vbNewLine

            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bSuccess Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            ' Unlike the save URL, the remove URL carries no database code. Both the database code
            ' and the ID are passed to RemoveDocumentStorage as separate arguments.
            Dim strUrl As String = $"http://{sysInfo.ServerIP}:{sysInfo.ServerPortNo}/api/DocumentStorage/RemoveDocumentStorage"
            Dim responseMessage As HttpResponseMessage = gcmlAPIHelper.RemoveDocumentStorage(strUrl, CStr(typDocumentStorage.ID), sysInfo.DatabaseCode)
            bSuccess = responseMessage.IsSuccessStatusCode

            If Not bSuccess Then
                ' Reads the response body as the error text. An empty body falls back to the
                ' message keyed DocumentStorage_8.
                result = responseMessage.Content.ReadAsStringAsync().Result
                If result = "" Then result = typConnection.chlHandler.GetMLMessage("DocumentStorage_8")
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, result, MsgBoxStyle.Critical)
                Return False
            End If

            If Not bSuccess Then
                typConnection.chlHandler.Msg_Handler(result, MsgBoxStyle.Critical, DialogResult.None)
            End If

        Catch ex As Exception
            bSuccess = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function
    ''' <summary>
    ''' Fills the two ByRef outputs that GetSQLAuditLog needs. The reference code is the record ID.
    ''' The description comes from GetMLMessage: DocumentStorage_3 with eight current values when
    ''' there is no original, or DocumentStorage_4 with sixteen values given as old/new pairs, field
    ''' by field. Returns False only when an exception occurs, and every caller then exits before
    ''' running any SQL.
    ''' </summary>
    Private Shared Function SetAuditReference_Description(ByVal typDocumentStorage As cls_DocumentStorage,
                                   ByRef sReferenceCode As String, ByRef sDescription As String,
                                   ByVal typConnection As IConnectionVars,
                                   Optional ByVal typDocumentStorage_Original As cls_DocumentStorage = Nothing) As Boolean
        SetAuditReference_Description = False
        Try
            ' During an insert the database has not yet assigned an ID. InsertDocumentStorage
            ' overwrites sReferenceCode once the identity is read back.
            sReferenceCode = typDocumentStorage.ID
            If typDocumentStorage_Original Is Nothing Then
                'INSERT
                sDescription = typConnection.chlHandler.GetMLMessage("DocumentStorage_3",
                                                                     {typDocumentStorage.Description,
                                                                      typDocumentStorage.ReferenceTypeID,
                                                                      typDocumentStorage.ReferenceID,
                                                                      typDocumentStorage.CategoryID,
                                                                      typDocumentStorage.Filename,
                                                                      typDocumentStorage.Filename_System,
                                                                      typDocumentStorage.VersionNo,
                                                                      typDocumentStorage.Notes})

            Else
                'UPDATE

                sDescription = typConnection.chlHandler.GetMLMessage("DocumentStorage_4",
                                                                     {typDocumentStorage_Original.Description, typDocumentStorage.Description,
                                                                      typDocumentStorage_Original.ReferenceTypeID, typDocumentStorage.ReferenceTypeID,
                                                                      typDocumentStorage_Original.ReferenceID, typDocumentStorage.ReferenceID,
                                                                      typDocumentStorage_Original.CategoryID, typDocumentStorage.CategoryID,
                                                                      typDocumentStorage_Original.Filename, typDocumentStorage.Filename,
                                                                      typDocumentStorage_Original.Filename_System, typDocumentStorage.Filename_System,
                                                                      typDocumentStorage_Original.VersionNo, typDocumentStorage.VersionNo,
                                                                      typDocumentStorage_Original.Notes, typDocumentStorage.Notes})
            End If

            ' Str2SQL is applied once here, using the same conversion the row SQL uses for text
            ' values. GetSQLAuditLog therefore receives the description already converted.
            sDescription = typConnection.dbcConnector.Str2SQL(sDescription)

            SetAuditReference_Description = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Downloads a document's content from the file service by ID and writes it to sFilePathAndName
    ''' through clsFile.SaveToLocalDisk. Returns True only when that write reports success. Any
    ''' failure before the write leaves the result False.
    ''' </summary>
    Public Shared Function SaveFileToLocalDisk(ByVal lDocStorageID As Long, ByVal sFilePathAndName As String, typConnection As IConnectionVars) As Boolean
        SaveFileToLocalDisk = False
        Dim bSuccess As Boolean = False

        Try

            Dim responseMessage As HttpResponseMessage
            Dim strUrl As String = $"http://{sysInfo.ServerIP}:{sysInfo.ServerPortNo}/api/DocumentStorage/GetDocumentStorage"
            responseMessage = gcmlAPIHelper.GetDocumentStorage(strUrl, CStr(lDocStorageID), "")

            Dim objRet As cls_FileStructure = Nothing
            ' A non-success status code leaves objRet as Nothing. That case is reported below with
            ' a fixed message, not the server's response body.
            If responseMessage.IsSuccessStatusCode Then
                Dim jsonData As String = responseMessage.Content.ReadAsStringAsync().Result
                objRet = JsonConvert.DeserializeObject(Of cls_FileStructure)(jsonData)
            End If

            If objRet IsNot Nothing Then
                ' A reply that deserializes but has no Filename counts as a failure. The raw
                ' response body is then shown to the user instead.
                If String.IsNullOrEmpty(objRet.Filename) Then
                    Dim resultErr As String = responseMessage.Content.ReadAsStringAsync().Result
                    typConnection.chlHandler.Msg_Handler(resultErr, MsgBoxStyle.Critical, DialogResult.None)
                    Return False
                Else
                    bSuccess = clsFile.SaveToLocalDisk(objRet, sFilePathAndName, typConnection)
                End If
            Else
                Dim resu As String = "Failed to deserialize response into cls_FileStructure."
                typConnection.chlHandler.Msg_Handler(resu, MsgBoxStyle.Critical, DialogResult.None)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Unlike update and delete, the insert runs two separate ExecTransaction calls. The audit
    ''' entry needs the identity the database assigns to the new row, so it can only be built after
    ''' the first call succeeds.
    ''' </summary>
    Public Shared Function InsertDocumentStorage(ByVal typDocumentStorage As cls_DocumentStorage, ByVal typConnection As IConnectionVars) As Boolean
        InsertDocumentStorage = False

        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String

            Dim sReferenceCode As String = ""
            Dim sDescription As String = ""

            'Get String for Audit Log
            If Not SetAuditReference_Description(typDocumentStorage, sReferenceCode, sDescription, typConnection) Then Exit Function

            'Insert Record
            sSQL = GetSQL_Insert_DocumentStorage(typDocumentStorage, typConnection)
            ' Only the INSERT runs here. Its identity must be read before anything else runs on
            ' the connector.
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bSuccess Then
                ' The suffixes " [1]" and " [2]" show which of the two database steps failed.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name & " [1]", typConnection.dbcConnector.GetErrorException.Message, MsgBoxStyle.Critical)
                Return False
            End If

            'Retrieve Identity of last inserted record
            If bSuccess Then typDocumentStorage.ID = typConnection.dbcConnector.Identity
            ' An identity of zero or less counts as a failure, so no audit row is written with an
            ' invalid reference.
            If bSuccess Then bSuccess = typDocumentStorage.ID > 0
            ' The reference code is replaced with the new ID. For example, identity 42 gives the
            ' reference code "42" in the audit entry.
            sReferenceCode = typDocumentStorage.ID

            'Get String for Audit Log
            If bSuccess Then sSQL = clsAuditLog.GetSQLAuditLog(ENumAuditLog_SourceName.cls_DocumentStorage,
                                                                 EnumAuditLog_Action.Insert,
                                                                 sReferenceCode, sDescription, typConnection,
                                                                 Nothing)

            'Insert into Audit Log
            If bSuccess Then bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bSuccess Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name & " [2]", typConnection.dbcConnector.GetErrorException.Message, MsgBoxStyle.Critical)
                Return False
            End If

            ' The file upload runs only after both database steps succeed. If the upload fails,
            ' the method returns False, but the inserted row and its audit entry remain in the
            ' database.
            If bSuccess AndAlso typDocumentStorage._FileContent_Changed Then
                Dim strUrl As String = $"http://{sysInfo.ServerIP}:{sysInfo.ServerPortNo}/api/DocumentStorage/SaveDocumentStorage/{sysInfo.DatabaseCode}"
                Dim sds = New With {.DocumentStorage = typDocumentStorage}
                Dim jsonString As String = JsonConvert.SerializeObject(sds)
                Dim responseMessage As HttpResponseMessage = gcmlAPIHelper.SaveDocumentStorage(strUrl, sds)
                bSuccess = responseMessage.IsSuccessStatusCode
                If Not bSuccess Then
                    Dim result As String = responseMessage.Content.ReadAsStringAsync().Result
                    ' Falls back to the message keyed DocumentStorage_9 when the service returns
                    ' an empty body.
                    If result = "" Then result = typConnection.chlHandler.GetMLMessage("DocumentStorage_9")
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, result, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            bSuccess = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function
    ''' <summary>Checks if the record already exists in the DB.</summary>
    ''' <param name="lDocumentStorageID">Record that is to be checked (description).</param>
    ''' <param name="lExceptID">Record ID that is not to be queried.</param>
    ''' <returns>Boolean</returns>
    Public Shared Function IsExist_DocumentStorage(ByVal lDocumentStorageID As Long, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        ' Returns True when a row with the given ID exists, ignoring lExceptID when that ID is
        ' also given. Both filters apply to the same column, so passing the same value twice
        ' returns False. For example, ID 5 with except 5 builds "WHERE ID = 5 AND ID <> 5", which
        ' matches no row.
        IsExist_DocumentStorage = False

        Try
            Dim sSQL As String
            sSQL = "SELECT TOP 1 ID FROM DocumentStorage WHERE ID = " & lDocumentStorageID

            ' Zero means no ID is excluded.
            If lExceptID <> 0 Then
                sSQL &= " AND ID <> " & lExceptID
            End If

            With typConnection.dbcConnector
                Dim dts As DataSet = .GetDataSet(sSQL)

                Dim tfeResult As TrueFalseErrorType = .DatasetIsEmpty(dts)

                If tfeResult <> TrueFalseErrorType.Error_Occured Then
                    If tfeResult = TrueFalseErrorType.False_ Then
                        'result found
                        IsExist_DocumentStorage = True
                    End If
                Else
                    ' An error is reported and the result stays False, so the return value alone
                    ' does not tell an error apart from a missing record.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' The column list and the VALUES list follow the same order; adding a column means inserting
    ''' it at the same position in both. ID is left out because the database assigns it, and
    ''' InsertDocumentStorage reads it back through Identity. LastUpdated takes the server's
    ''' getdate() and ignores the object's value.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DocumentStorage(ByVal typDocumentStorage As cls_DocumentStorage, ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_DocumentStorage = ""

        Try

            With typDocumentStorage
                GetSQL_Insert_DocumentStorage = " INSERT INTO [DocumentStorage] "
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & " ( "
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & "  [Description] "
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", [Filename] "
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", [Filename_System] "
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", [Notes] "
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", [CategoryID] "
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", [ReferenceTypeID] "
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", [ReferenceID] "
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", [VersionNo] "
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", [Active] "
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", [LastUpdated] "
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", [UserID] "
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & " ) "
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & " VALUES "
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & " ( "
                ' Text values go through Str2SQL, while the numeric IDs and Active are written
                ' with CStr as bare numbers.
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & "  " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", " & typConnection.dbcConnector.Str2SQL(.Filename)
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", " & typConnection.dbcConnector.Str2SQL(.Filename_System)
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", " & CStr(.CategoryID)
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", " & CStr(.ReferenceTypeID)
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", " & CStr(.ReferenceID)
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", " & typConnection.dbcConnector.Str2SQL(.VersionNo)
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", " & CStr(.Active)
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", getdate() "
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & ", " & CStr(.UserID)
                GetSQL_Insert_DocumentStorage = GetSQL_Insert_DocumentStorage & " ) "

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Sets every column, not only the ones that changed. The object should therefore be fully
    ''' loaded, for example with GetDocumentStorage, before it is edited; otherwise default values
    ''' overwrite the stored ones. LastUpdated is again taken from the server clock.
    ''' </summary>
    Public Shared Function GetSQL_Update_DocumentStorage(ByVal typDocumentStorage As cls_DocumentStorage, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_DocumentStorage = ""

        Try

            With typDocumentStorage
                GetSQL_Update_DocumentStorage = " UPDATE [DocumentStorage] "
                GetSQL_Update_DocumentStorage = GetSQL_Update_DocumentStorage & " SET "
                GetSQL_Update_DocumentStorage = GetSQL_Update_DocumentStorage & "  [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_DocumentStorage = GetSQL_Update_DocumentStorage & ", [Filename] = " & typConnection.dbcConnector.Str2SQL(.Filename)
                GetSQL_Update_DocumentStorage = GetSQL_Update_DocumentStorage & ", [Filename_System] = " & typConnection.dbcConnector.Str2SQL(.Filename_System)
                GetSQL_Update_DocumentStorage = GetSQL_Update_DocumentStorage & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_DocumentStorage = GetSQL_Update_DocumentStorage & ", [CategoryID] = " & CStr(.CategoryID)
                GetSQL_Update_DocumentStorage = GetSQL_Update_DocumentStorage & ", [ReferenceTypeID] = " & CStr(.ReferenceTypeID)
                GetSQL_Update_DocumentStorage = GetSQL_Update_DocumentStorage & ", [ReferenceID] = " & CStr(.ReferenceID)
                GetSQL_Update_DocumentStorage = GetSQL_Update_DocumentStorage & ", [VersionNo] = " & typConnection.dbcConnector.Str2SQL(.VersionNo)
                GetSQL_Update_DocumentStorage = GetSQL_Update_DocumentStorage & ", [Active] = " & CStr(.Active)
                GetSQL_Update_DocumentStorage = GetSQL_Update_DocumentStorage & ", [LastUpdated] = getdate() "
                GetSQL_Update_DocumentStorage = GetSQL_Update_DocumentStorage & ", [UserID] = " & CStr(.UserID)
                GetSQL_Update_DocumentStorage = GetSQL_Update_DocumentStorage & " WHERE "
                GetSQL_Update_DocumentStorage = GetSQL_Update_DocumentStorage & " [ID] "
                GetSQL_Update_DocumentStorage = GetSQL_Update_DocumentStorage & " = "
                ' The ID is appended through implicit string conversion. For example, ID 17 ends
                ' the statement with "WHERE [ID] = 17".
                GetSQL_Update_DocumentStorage = GetSQL_Update_DocumentStorage & .ID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Deletes by ID only, so the other fields of the passed object do not affect which row is
    ''' removed.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DocumentStorage(ByVal typDocumentStorage As cls_DocumentStorage, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_DocumentStorage = ""

        Try

            'Delete DocumentStorage
            GetSQL_Delete_DocumentStorage = " DELETE [DocumentStorage] "
            GetSQL_Delete_DocumentStorage = GetSQL_Delete_DocumentStorage & " WHERE "
            GetSQL_Delete_DocumentStorage = GetSQL_Delete_DocumentStorage & " [ID] = " & typDocumentStorage.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' sCondition is appended unchanged after the FROM clause, so it needs its own leading space
    ''' and keyword, for example " WHERE [ID] = 5". An empty condition selects every row. The column
    ''' order here matches the names Populate_DocumentStorage reads.
    ''' </summary>
    Public Shared Function GetSQL_DocumentStorage(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_DocumentStorage = ""

        Try

            GetSQL_DocumentStorage = " SELECT "
            GetSQL_DocumentStorage = GetSQL_DocumentStorage & "  [ID] "
            GetSQL_DocumentStorage = GetSQL_DocumentStorage & ", [Description] "
            GetSQL_DocumentStorage = GetSQL_DocumentStorage & ", [Filename] "
            GetSQL_DocumentStorage = GetSQL_DocumentStorage & ", [Filename_System] "
            GetSQL_DocumentStorage = GetSQL_DocumentStorage & ", [Notes] "
            GetSQL_DocumentStorage = GetSQL_DocumentStorage & ", [CategoryID] "
            GetSQL_DocumentStorage = GetSQL_DocumentStorage & ", [ReferenceTypeID] "
            GetSQL_DocumentStorage = GetSQL_DocumentStorage & ", [ReferenceID] "
            GetSQL_DocumentStorage = GetSQL_DocumentStorage & ", [VersionNo] "
            GetSQL_DocumentStorage = GetSQL_DocumentStorage & ", [Active] "
            GetSQL_DocumentStorage = GetSQL_DocumentStorage & ", [LastUpdated] "
            GetSQL_DocumentStorage = GetSQL_DocumentStorage & ", [UserID] "
            GetSQL_DocumentStorage = GetSQL_DocumentStorage & " FROM [DocumentStorage] "
            GetSQL_DocumentStorage = GetSQL_DocumentStorage & sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The ID overload builds the WHERE clause and delegates to the string overload. If an
    ''' exception occurs, the blank object assigned first is returned instead.
    ''' </summary>
    Public Shared Function GetDocumentStorage(ByVal lDocumentStorageID As Long, ByVal typConnection As IConnectionVars) As cls_DocumentStorage

        GetDocumentStorage = New cls_DocumentStorage
        Try
            Return GetDocumentStorage(" WHERE [ID] = " & lDocumentStorageID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only row 0 is mapped, because lRow takes its default. A clause that matches several rows
    ''' returns whichever row the database lists first, since no ORDER BY is added.
    ''' </summary>
    Public Shared Function GetDocumentStorage(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_DocumentStorage

        GetDocumentStorage = New cls_DocumentStorage
        Try
            Dim sSQL As String = GetSQL_DocumentStorage(typConnection, sSearchClause)

            Return Populate_DocumentStorage(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>Get Document Storage ID.</summary>
    ''' <param name="typConnection">ConnectionVars</param>
    ''' <param name="sReferenceType">Document Storage reference type.</param>
    ''' <param name="sDocumentCategory">Document Storage document category.</param>
    ''' <returns>Long 'if error return "0"</returns>
    Public Shared Function GetDocumentStorageID(ByVal typConnection As IConnectionVars, ByVal lRefID As Long,
                                                Optional ByVal sReferenceType As String = "CUSTOMER_ORDER",
                                                Optional ByVal sDocumentCategory As String = "CO_TPI") As Long
        ' A result of zero means that no matching document was found or that an error occurred.
        GetDocumentStorageID = 0

        Try
            Dim dtsData As DataSet

            Dim sSQL As String = "SELECT DOC.ID From DocumentStorage DOC "
            ' Param holds lookup rows grouped by their Param value, and these joins turn the type
            ' and category IDs into codes. Because the WHERE clause filters on RTYP.Code and
            ' DTYP.Code, rows with no matching lookup are dropped. The default codes select
            ' CUSTOMER_ORDER references in the CO_TPI category.
            sSQL &= " LEFT Join Param RTYP on RTYP.Param = 'DOC_STORAGE_REF_TYPE' AND RTYP.ID = DOC.ReferenceTypeID"
            sSQL &= " LEFT Join Param DTYP on DTYP.Param = 'DOCUMENT_STORAGE_CATEGORY' AND DTYP.ID = DOC.CategoryID"
            sSQL &= " WHERE DOC.ReferenceID = " & lRefID
            ' Single quotes in the codes are doubled so each code stays inside its SQL string
            ' literal.
            sSQL &= " AND RTYP.Code = '" & Replace(sReferenceType, "'", "''") & "'"
            sSQL &= " AND DTYP.Code = '" & Replace(sDocumentCategory, "'", "''") & "'"

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.False_ Then
                ' Only the first row's ID is returned. When several documents match, the one
                ' returned depends on the database's row order, since no ORDER BY is given.
                GetDocumentStorageID = dtsData.Tables(0).Rows(0).Item(0)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ' Function to return DocumentStorage by DocId
    ''' <returns>List of DocumentStorage objects</returns>
    Public Shared Function GetDocumentStorageByDocIdAndType(ByVal lDocID As Long, sReferenceTypeId As String, ByVal typConnection As IConnectionVars) As List(Of cls_DocumentStorage)
        Dim lstDocumentStorage As New List(Of cls_DocumentStorage)

        Try
            Dim dtsDocumentStorage As DataSet = Nothing
            ' The reference type is compared as a quoted string. For example, lDocID 12 with "3"
            ' gives " WHERE ReferenceID=12 AND ReferenceTypeId='3'".
            Dim sSearchClause As String = String.Format(" WHERE ReferenceID={0} AND ReferenceTypeId='{1}'", lDocID, Replace(sReferenceTypeId, "'", "''"))

            Dim sSQL As String = String.Empty

            sSQL = GetSQL_DocumentStorage(typConnection, sSearchClause)

            dtsDocumentStorage = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A True_ result (no rows) goes to the Else branch, where the loop runs zero times and
            ' the list stays empty.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDocumentStorage) = TrueFalseErrorType.Error_Occured Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Exit Try jumps past the loop to the Return, so the caller gets an empty list
                ' after the error is reported.
                Exit Try

            Else

                For i As Integer = 0 To dtsDocumentStorage.Tables(0).Rows.Count - 1
                    ' Each row is mapped by its index through Populate_DocumentStorage, which runs
                    ' its own empty-dataset check again for every row.
                    lstDocumentStorage.Add(Populate_DocumentStorage(dtsDocumentStorage, typConnection, i))

                Next

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstDocumentStorage
    End Function
    ''' <summary>Get the count of documents related to a specific record.</summary>
    ''' <param name="typConnection">IConnectionVars</param>
    ''' <param name="lRefID">ReferenceID (customerorderid or ar/bookingid)</param>
    ''' <param name="eDocumentstorage_RefType">toggle between CustOrder or BOOKING</param>
    ''' <param name="eDocumentStorage_DocType">Given foreach loop when called from clsCustOrderTPI to view all available docs (TPI or Order Instruction or POD)</param>
    ''' <returns>Integer (0 if records are not found)</returns>
    Public Shared Function CountDocumentStorageDocs(typConnection As IConnectionVars, lRefID As Long, eDocumentstorage_RefType As e_DocumentStorage_RefType, Optional eDocumentStorage_DocType As e_DocumentStorage_DocType = Nothing) As Integer
        ' Zero is returned when no documents match and also when an error occurs.
        CountDocumentStorageDocs = 0

        Try
            Dim dtsData As DataSet

            Dim sSQL As String = ""
            sSQL = "SELECT Count(DOC.ID) as CountID "
            sSQL &= " From DocumentStorage DOC "
            ' The document type is reached through the category. The category row's NumField2
            ' holds the ID of a DOC_STORAGE_DOC_TYPE row, and that row's NumField1 is compared
            ' with the enum value. The reference type is matched on RTYP.NumField1 in the same
            ' way.
            sSQL &= " LEFT Join Param DCAT on DCAT.Param = 'DOCUMENT_STORAGE_CATEGORY' AND DCAT.ID = DOC.CategoryID"
            sSQL &= " LEFT Join Param RTYP on RTYP.Param = 'DOC_STORAGE_REF_TYPE' AND RTYP.ID = DOC.ReferenceTypeID"
            sSQL &= " LEFT Join Param DTYP on DTYP.Param = 'DOC_STORAGE_DOC_TYPE' AND DTYP.ID = DCAT.NumField2"
            sSQL &= " WHERE DOC.ReferenceID = " & lRefID
            sSQL &= " AND RTYP.NumField1 = " & eDocumentstorage_RefType
            ' Only active documents (Active = 1) are counted.
            sSQL &= " AND DOC.Active = 1 "
            ' An optional enum defaulting to Nothing has the value 0, so the default counts
            ' documents of every type. Any positive value adds the document-type filter.
            If eDocumentStorage_DocType > 0 Then
                sSQL &= " AND DTYP.NumField1 = " & eDocumentStorage_DocType
            End If

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.False_ Then
                ' COUNT always returns one row, so this reads the number directly. For example, it
                ' gives 0 when nothing matches.
                CountDocumentStorageDocs = dtsData.Tables(0).Rows(0).Item("CountID")
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Uses the same joins and filters as CountDocumentStorageDocs but returns ID and Filename, so
    ''' the count and this list agree only while the two queries are kept in step. A positive
    ''' lDocumentID narrows the result to that single document.
    ''' </summary>
    Public Shared Function GetDocumentStorageDTS(typConnection As IConnectionVars, lRefID As Long, eDocumentstorage_RefType As e_DocumentStorage_RefType, Optional eDocumentStorage_DocType As e_DocumentStorage_DocType = Nothing, Optional lDocumentID As Long = 0) As DataSet
        ' An empty DataSet is returned if building or running the query throws.
        GetDocumentStorageDTS = New DataSet

        Try
            Dim sSQL As String = ""

            sSQL = "SELECT DOC.ID, DOC.Filename "
            sSQL &= " From DocumentStorage DOC "
            sSQL &= " LEFT Join Param DCAT on DCAT.Param = 'DOCUMENT_STORAGE_CATEGORY' AND DCAT.ID = DOC.CategoryID"
            sSQL &= " LEFT Join Param RTYP on RTYP.Param = 'DOC_STORAGE_REF_TYPE' AND RTYP.ID = DOC.ReferenceTypeID"
            sSQL &= " LEFT Join Param DTYP on DTYP.Param = 'DOC_STORAGE_DOC_TYPE' AND DTYP.ID = DCAT.NumField2"
            sSQL &= " WHERE DOC.ReferenceID = " & lRefID
            sSQL &= " AND RTYP.NumField1 = " & eDocumentstorage_RefType
            sSQL &= " AND DOC.Active = 1 "
            If eDocumentStorage_DocType > 0 Then
                sSQL &= " AND DTYP.NumField1 = " & eDocumentStorage_DocType
            End If
            If lDocumentID > 0 Then
                sSQL &= " AND DOC.ID = " & lDocumentID
            End If

            GetDocumentStorageDTS = typConnection.dbcConnector.GetDataSet(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <param name="typConnection">Connection Var</param>
    ''' <param name="lReferenceID">reference id from source</param>
    ''' <param name="eDocStorage_RefType">Ref Type of the document storage</param>
    ''' <param name="eDocStorage_DocType">Doc type of the document storage</param>
    ''' <param name="lDocumentID">Document storage ID of the required document</param>
    ''' <param name="pstPrinterSetting">printer settings</param>
    ''' <returns>True-ok False- error</returns>
    Public Shared Function PrintDocumentStorage(typConnection As IConnectionVars, lReferenceID As Long, eDocStorage_RefType As e_DocumentStorage_RefType, eDocStorage_DocType As e_DocumentStorage_DocType, lDocumentID As Long,
                                          ByRef pstPrinterSetting As Printing.PrinterSettings, ByRef bPromptPrintsettings As Boolean) As Boolean
        ' Optionally shows the print dialog once, then downloads each matching active document
        ' into the system temp folder, prints it and deletes the local copy. pstPrinterSetting and
        ' bPromptPrintsettings are passed ByRef, so a caller that loops over records is prompted
        ' on the first call and reuses the chosen settings on later calls.
        Try
            Dim lID As Long = 0
            Dim dtsData As New DataSet
            Dim sActualFilename As String = ""
            Dim sToBeUsefilePath As String = ""
            Dim sWorkFolder As String = ""

            Dim responseMessage As HttpResponseMessage
            Dim strUrl As String

            Dim ObjFileStruct As cls_FileStructure = Nothing

            Dim prsPrintPreview As New Print_Preview.PrintPreview(False)

            ' Creates settings when the caller passes Nothing, so the dialog and PrintFile always
            ' have an object to work with.
            If IsNothing(pstPrinterSetting) Then
                pstPrinterSetting = New Printing.PrinterSettings
            End If

            If bPromptPrintsettings Then
                ' Cancelling the dialog returns True without printing. The flag stays True, so the
                ' next call prompts again.
                If prsPrintPreview.ShowPrintDialog(pstPrinterSetting) <> DialogResult.OK Then
                    Return True
                End If
                bPromptPrintsettings = False
            End If

            sToBeUsefilePath = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.WORK_FOLDER, typConnection)
            dtsData = DBStructure.clsDocumentStorage.GetDocumentStorageDTS(typConnection, lReferenceID, eDocStorage_RefType, eDocStorage_DocType, lDocumentID)

            ' An error is reported and returns False. No rows also returns False, but without a
            ' message. Only False_ (rows found) continues to printing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error_Occured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True_
                    Return False
            End Select

            If Not sToBeUsefilePath.EndsWith("\") Then sToBeUsefilePath &= "\"

            For Each dtrData As DataRow In dtsData.Tables(0).Rows


                lID = CType(dtrData.Item("ID"), Long)
                sActualFilename = CType(dtrData.Item("Filename"), String)

                ' A row with ID 0 stops the whole loop with False, and any rows after it are not
                ' printed.
                If lID = 0 Then
                    Return False
                End If

                ' The file is written to the system temp path under its stored Filename. For
                ' example, "invoice.pdf" becomes the temp folder path plus "\invoice.pdf". Each
                ' copy is deleted before the next row, so repeated names do not collide.
                sWorkFolder = IO.Path.Combine(IO.Path.GetTempPath(), sActualFilename)

                strUrl = $"http://{sysInfo.ServerIP}:{sysInfo.ServerPortNo}/api/DocumentStorage/GetDocumentStorage"
                responseMessage = gcmlAPIHelper.GetDocumentStorage(strUrl, CStr(lID), "")

                ObjFileStruct = Nothing
                If responseMessage.IsSuccessStatusCode Then
                    Dim jsonData As String = responseMessage.Content.ReadAsStringAsync().Result
                    ObjFileStruct = JsonConvert.DeserializeObject(Of cls_FileStructure)(jsonData)
                End If

                ' A failed download shows the response body and returns True. This ends the loop,
                ' so later documents are not printed.
                If ObjFileStruct Is Nothing OrElse ObjFileStruct.Filename = "" Then
                    typConnection.chlHandler.Msg_Handler(responseMessage.Content.ReadAsStringAsync().Result, MsgBoxStyle.Critical, DialogResult.None)
                    Return True
                End If

                clsFile.SaveToLocalDisk(ObjFileStruct, sWorkFolder, typConnection)
                ' Printing runs only if the save produced a file. The temporary copy is deleted as
                ' soon as PrintFile returns.
                If IO.File.Exists(sWorkFolder) Then
                    clsFilePrinting.PrintFile(sWorkFolder, pstPrinterSetting, typConnection)
                    IO.File.Delete(sWorkFolder)
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        Return True
    End Function
    ' Function to remove a temporary file
    Private Shared Function RemoveTemporaryFile(ByVal sFilePathAndName As String, typConnection As IConnectionVars) As Boolean
        ' The result starts True and becomes False only if the delete throws. The exception is not
        ' passed to chlHandler, unlike in the rest of the class.
        RemoveTemporaryFile = True

        Try
            IO.File.Delete(sFilePathAndName)
        Catch ex As Exception
            RemoveTemporaryFile = False
        End Try
    End Function

End Class
