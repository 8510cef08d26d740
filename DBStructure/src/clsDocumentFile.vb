Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsDocumentFile

    ''' <summary>
    ''' Function that returns a DocumentFile object (cls_DocumentFile) based on dataset values
    ''' </summary>
    ''' <param name="dsDocumentFile">Dataset holding the data to be used to fill the object</param>
    ''' <param name="typConnection">Connection Object (IConnectionVars) for communication and error management</param>
    ''' <returns>cls_DocumentFile object if successful, nothing if empty dataset or error</returns>
    Public Shared Function DocumentFile(dsDocumentFile As DataSet, typConnection As IConnectionVars) _
                                           As cls_DocumentFile
        Dim oRow As DataRow, oDocumentFile As New cls_DocumentFile
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDocumentFile)
                Case TrueFalseErrorType.True
                    Return Nothing
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return Nothing
            End Select
            oRow = dsDocumentFile.Tables(0).Rows(0)
            With oDocumentFile
                .ID = oRow("ID")
                .ReferenceID = CLng(Val(oRow("ReferenceID").ToString))
                .LocalName = (oRow("LocalName").ToString)
                .NameOnServer = (oRow("NameOnServer").ToString)
                .DocumentFileType = (oRow("DocumentFileType").ToString)
                .Description = (oRow("Description").ToString)
                If Not IsDBNull(oRow("SavedDate")) Then .SavedDate = CDate((oRow("SavedDate").ToString))
                .Version = Val(oRow("Version").ToString)
                .Active = Val(oRow("Active").ToString)
                If Not IsDBNull(oRow("LastUpdated")) Then .LastUpdated = CDate((oRow("LastUpdated").ToString))
            End With
            Return oDocumentFile
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a DocumentFile object based on the DocumentFileID
    ''' </summary>
    ''' <param name="lDocumentFileID">long value holding the DocumentFileID</param>
    ''' <param name="typConnection">Connection Object (IConnectionVars) for communication and error management</param>
    ''' <returns>cls_DocumentFile object</returns>
    Public Shared Function DocumentFile(ByVal lDocumentFileID As Long,
                                        ByVal typConnection As IConnectionVars) _
                                        As cls_DocumentFile
        'We must initialize the object to be returned by the function
        Dim oDocumentFile As New cls_DocumentFile
        Try
            'Call the overloaded function (by value of Condition)
            oDocumentFile = DocumentFile(" WHERE [ID] = " & lDocumentFileID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return oDocumentFile
    End Function
    ''' <summary>
    ''' Returns an object of type cls_DocumentFile based on the given search clause
    ''' </summary>
    ''' <param name="sSearchClause">Searchclause - should start with 'WHERE'</param>
    ''' <param name="typConnection">Connection Object (IConnectionVars) for communication and error management</param>
    ''' <returns>cls_DocumentFile object</returns>
    Public Shared Function DocumentFile(ByVal sSearchClause As String,
                              ByVal typConnection As IConnectionVars) _
                              As cls_DocumentFile
        'We must initialize the object to be returned by the function
        Dim oDocumentFile As New cls_DocumentFile
        Try
            'Get the SQL to be executed
            Dim strSQL As String = ""
            strSQL = GetSQL_DocumentFile(sSearchClause, typConnection)
            'Execute the query using the DataConnection
            'And pass the resulting Dataset to the Overloaded function
            oDocumentFile = DocumentFile(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
            Return oDocumentFile
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Updates a DocumentFile record based on given cls_DocumentFile object
    ''' </summary>
    ''' <param name="oDocumentFile">cls_DocumentFile object holding the data to be used</param>
    ''' <param name="typConnection">Connection Object (IConnectionVars) for communication and error management</param>
    ''' <returns>True if successful</returns>
    Public Shared Function UpdateDocumentFile(ByVal oDocumentFile As cls_DocumentFile,
                                            ByVal typConnection As IConnectionVars) _
                                            As Boolean
        Dim strSQL As String
        Dim bSuccess As Boolean = False
        Try
            'Get the SQL to be executed
            strSQL = GetSQL_Update_DocumentFile(oDocumentFile, typConnection)

            'Update record
            typConnection.dbcConnector.BeginTransaction()
            bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bSuccess Then
                bSuccess = typConnection.dbcConnector.CommitTransaction()
            Else
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), Microsoft.VisualBasic.MsgBoxStyle.Critical)
            End If
            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts a new Document File record based on values in cls_DocumentFile object and returns success
    ''' </summary>
    ''' <param name="typDocumentFile">cls_DocumentFile object holding the data to be used</param>
    ''' <param name="typConnection">Connection Object (IConnectionVars) for communication and error management</param>
    ''' <returns>True if successful</returns>
    Public Shared Function InsertDocumentFile(ByVal typDocumentFile As cls_DocumentFile,
                                            ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) _
                                            As Boolean
        Dim strSQL As String
        InsertDocumentFile = False
        Try
            'Get the SQL to be executed
            strSQL = "DECLARE @DocumentFileID as Bigint " & vbCrLf
            strSQL &= GetSQL_Insert_DocumentFile(typDocumentFile, typConnection) & vbCrLf
            strSQL &= "SET @DocumentFileID = @@IDENTITY "
            'Insert record following a defined process. This is contained in Function CompleteTransaction.
            If bWithinTxn Then
                InsertDocumentFile = typConnection.dbcConnector.ExecTransaction(strSQL)
            Else
                InsertDocumentFile = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Saves (inserts or updates) a Document File record based on given cls_DocumentFile object
    ''' </summary>
    ''' <param name="oDocumentFile">cls_DocumentFile object holding the data to be used</param>
    ''' <param name="typConnection">Connection Object (IConnectionVars) for communication and error management</param>
    ''' <returns>True if successful</returns>
    Public Shared Function SaveDocumentFile(ByVal oDocumentFile As cls_DocumentFile,
                                            ByVal typConnection As IConnectionVars) _
                                            As Boolean
        Dim strSQL As String = ""
        Try
            If oDocumentFile Is Nothing Then Return False
            If oDocumentFile.ID = 0 Then
                strSQL = GetSQL_Insert_DocumentFile(oDocumentFile, typConnection)
            Else
                strSQL = GetSQL_Update_DocumentFile(oDocumentFile, typConnection)
            End If
            'Save record
            Return clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Changes the state of the Active field of the provided cls_DocumentFile object and saves it based on the ID on the object
    ''' </summary>
    ''' <param name="oDocumentFile">cls_DocumentFile object holding the ID of the Document to be updated and the 
    ''' new ActiveState that should be set in the record</param>
    ''' <param name="typConnection">Connection Object (IConnectionVars) for communication and error management</param>
    ''' <returns>True if successful</returns>
    Public Shared Function ChangeActiveStatusofDocumentFile(ByVal oDocumentFile As cls_DocumentFile,
                                                             ByVal typConnection As IConnectionVars) _
                                            As Boolean
        Dim strSQL As String = ""
        Try
            If oDocumentFile Is Nothing Then Return False
            strSQL = GetSQL_Update_ActiveField(oDocumentFile, typConnection)
            'Update record
            Return clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Changes the state of the Active field based on ID 
    ''' </summary>
    ''' <param name="FileID">The ID of the File whose status should be changed</param>
    ''' <param name="NewState">The new state of the Active Field</param>
    ''' <param name="typConnection">Connection Object (IConnectionVars) for communication and error management</param>
    ''' <returns>True if successful</returns>
    Public Shared Function ChangeActiveStatusofDocumentFile(ByVal FileID As Long,
                                                             ByVal NewState As YesNoType,
                                                             ByVal typConnection As IConnectionVars) _
                                            As Boolean
        Dim strSQL As String = ""
        Try
            strSQL = GetSQL_Update_ActiveField(FileID, NewState, typConnection)
            'Update record
            Return clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns a SQL string that holds the Active State update based on an cls_DocumentFile object
    ''' </summary>
    ''' <param name="oDocumentFile">cls_DocumentFile object holding the record to be updated</param>
    ''' <param name="typConnection">Connection Object (IConnectionVars) for communication and error management</param>
    ''' <returns>A SQL String</returns>
    Public Shared Function GetSQL_Update_ActiveField(ByVal oDocumentFile As cls_DocumentFile,
                                                    ByVal typConnection As IConnectionVars) _
                                        As String
        Try
            Dim strCondition As String = " WHERE [ID] = " & oDocumentFile.ID
            GetSQL_Update_ActiveField = " IF EXISTS (SELECT [ID] FROM [DocumentFile]" & strCondition & " ) "
            GetSQL_Update_ActiveField &= " UPDATE [DocumentFile] "
            GetSQL_Update_ActiveField &= " SET [Active] = " & oDocumentFile.Active
            GetSQL_Update_ActiveField &= ", [LastUpdated] = GetDate()"
            GetSQL_Update_ActiveField &= strCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns a SQL string that holds the Active field update of a record using the given ID
    ''' </summary>
    ''' <param name="ID">Value of the ID of the record to be updated</param>
    ''' <param name="ActiveState">The State of the Active Field to be updated</param>
    ''' <param name="typConnection">Connection Object (IConnectionVars) for communication and error management</param>
    ''' <returns>A SQL String</returns>
    Public Shared Function GetSQL_Update_ActiveField(ByVal ID As Long, ByVal ActiveState As YesNoType,
                                                    ByVal typConnection As IConnectionVars) _
                                        As String
        Try
            GetSQL_Update_ActiveField = ""
            GetSQL_Update_ActiveField = " UPDATE [DocumentFile] "
            GetSQL_Update_ActiveField &= " SET [Active] = " & ActiveState
            GetSQL_Update_ActiveField &= ", [LastUpdated] = GetDate()"
            GetSQL_Update_ActiveField &= " WHERE [ID] = " & ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns a SQL string based on a cls_DocumentFile object that could be used to insert a new record
    ''' </summary>
    ''' <param name="typDocumentFile">cls_DocumentFile object holding the record to be inserted</param>
    ''' <param name="typConnection">Connection Object (IConnectionVars) for communication and error management</param>
    ''' <returns>A SQL string</returns>
    Public Shared Function GetSQL_Insert_DocumentFile(ByVal typDocumentFile As cls_DocumentFile,
                                                ByVal typConnection As IConnectionVars) _
                                                As String
        Try
            GetSQL_Insert_DocumentFile = ""
            Dim objFile As cls_DocumentFile = typDocumentFile
            GetSQL_Insert_DocumentFile = " INSERT INTO [DocumentFile] "
            GetSQL_Insert_DocumentFile &= "( "
            GetSQL_Insert_DocumentFile &= "  [ReferenceID]"
            GetSQL_Insert_DocumentFile &= ", [LocalName]"
            GetSQL_Insert_DocumentFile &= ", [NameOnServer]"
            GetSQL_Insert_DocumentFile &= ", [DocumentFileType]"
            GetSQL_Insert_DocumentFile &= ", [Description]"
            GetSQL_Insert_DocumentFile &= ", [SavedDate]"
            GetSQL_Insert_DocumentFile &= ", [Version]"
            GetSQL_Insert_DocumentFile &= ", [Active]"
            GetSQL_Insert_DocumentFile &= ", [LastUpdated]"
            GetSQL_Insert_DocumentFile &= ") VALUES ("
            GetSQL_Insert_DocumentFile &= objFile.ReferenceID
            GetSQL_Insert_DocumentFile &= ", " & typConnection.dbcConnector.Str2SQL(objFile.LocalName)
            GetSQL_Insert_DocumentFile &= ", " & typConnection.dbcConnector.Str2SQL(objFile.NameOnServer)
            GetSQL_Insert_DocumentFile &= ",  " & typConnection.dbcConnector.Str2SQL(objFile.DocumentFileType)
            GetSQL_Insert_DocumentFile &= ", " & typConnection.dbcConnector.Str2SQL(objFile.Description)
            GetSQL_Insert_DocumentFile &= ", " & typConnection.dbcConnector.Date2SQL(objFile.SavedDate)
            GetSQL_Insert_DocumentFile &= ", " & objFile.Version
            GetSQL_Insert_DocumentFile &= ", " & objFile.Active
            GetSQL_Insert_DocumentFile &= ", GetDate()"
            GetSQL_Insert_DocumentFile &= " ) "
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns a SQL string based on a cls_DocumentFile object that could be used to update a record
    ''' </summary>
    ''' <param name="oDocumentFile">cls_DocumentFile object holding the record to be used</param>
    ''' <param name="typConnection">Connection Object (IConnectionVars) for communication and error management</param>
    ''' <returns>A SQL String</returns>
    Public Shared Function GetSQL_Update_DocumentFile(ByVal oDocumentFile As cls_DocumentFile, ByVal typConnection As IConnectionVars) As String
        Try
            Dim objDocumentFile As cls_DocumentFile

            'Initialize the object
            objDocumentFile = oDocumentFile

            'Concatenate the UPDATE SQL
            With (New System.Text.StringBuilder(" UPDATE [DocumentFile] SET "))
                .AppendFormat("[ReferenceID] = {0}, ", objDocumentFile.ReferenceID)
                .AppendFormat("[LocalName] = {0}, ", typConnection.dbcConnector.Str2SQL(objDocumentFile.LocalName))
                .AppendFormat("[NameOnServer] = {0}, ", typConnection.dbcConnector.Str2SQL(objDocumentFile.NameOnServer))
                .AppendFormat("[DocumentFileType]= {0}, ", typConnection.dbcConnector.Str2SQL(objDocumentFile.DocumentFileType))
                .AppendFormat("[Description] = {0}, ", typConnection.dbcConnector.Str2SQL(objDocumentFile.Description))
                .AppendFormat("[SavedDate] = {0}, ", typConnection.dbcConnector.Date2SQL(objDocumentFile.SavedDate))
                .AppendFormat("[Version] = {0}, ", objDocumentFile.Version)
                .AppendFormat("[Active] = {0}, ", CInt(objDocumentFile.Active))
                .AppendFormat("[LastUpdated] = GetDate() ")
                .AppendFormat("WHERE [ID] = {0}", objDocumentFile.ID)

                GetSQL_Update_DocumentFile = .ToString
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the SQL string used to retrieve a Dataset based on the given search condition
    ''' </summary>
    ''' <param name="sCondition">Search Condition - should start with 'WHERE'</param>
    ''' <param name="typConnection">Connection Object (IConnectionVars) for communication and error management</param>
    ''' <returns>A SQL String</returns>
    Public Shared Function GetSQL_DocumentFile(ByVal sCondition As String,
                                                ByVal typConnection As IConnectionVars) _
                                        As String

        Try
            GetSQL_DocumentFile = ""
            GetSQL_DocumentFile = "SELECT [ID], [ReferenceID], [DocumentFileType], [LocalName], [NameOnServer], [Description], [SavedDate], [Version], [Active], [LastUpdated] FROM [DocumentFile] "
            GetSQL_DocumentFile &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the SQL String to delete the given record based on the ID of the cls_DocumentFile object given
    ''' </summary>
    ''' <param name="oDocumentFile">cls_DocumentFile object holding the ID of the record</param>
    ''' <param name="typConnection">Connection Object (IConnectionVars) for communication and error management</param>
    ''' <returns>A SQL String</returns>
    Public Shared Function GetSQL_Delete_DocumentFile(ByVal oDocumentFile As cls_DocumentFile,
                                        ByVal typConnection As IConnectionVars) _
                                        As String
        Try
            GetSQL_Delete_DocumentFile = " DELETE [DocumentFile] WHERE [ID] = " & oDocumentFile.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function

    Public Shared Function GetDocumentFileID(ByVal FileName As String,
                                    ByVal typConnection As IConnectionVars) _
                                    As Long
        Try

            Dim dsDocumentFile As DataSet
            Dim strSQL As String = $"SELECT ID FROM DocumentFile WHERE LocalName = {typConnection.dbcConnector.Str2SQL(FileName)}"
            dsDocumentFile = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDocumentFile)
                Case TrueFalseErrorType.True
                    Exit Try
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return 0
                Case Else
                    Return CLng(dsDocumentFile.Tables(0).Rows(0).Item("ID"))
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

End Class
