' Persists import template records and turns query results back into cls_ImportTemplate objects.
' Callers read through GetImportTemplate or GetImportTemplateList, which build a SELECT with
' GetSQL_ImportTemplate, fetch a DataSet through typConnection.dbcConnector and map its rows with
' Populate_ImportTemplateList. Writes go through InsertImportTemplate or UpdateImportTemplate,
' which wrap the statement from the matching GetSQL_ builder in a transaction on the same
' connector and then rewrite the template's mapping rows through clsImportTemplateMapping. Errors
' are reported through typConnection.chlHandler rather than thrown, so callers see a False, an
' empty list or an empty object instead of an exception.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums


Public Class clsImportTemplate

    ''' <summary>
    ''' Maps each row of the first table in the DataSet to a cls_ImportTemplate, reading columns by
    ''' name, so it works with any SELECT that returns the columns listed in GetSQL_ImportTemplate,
    ''' in any order.
    ''' </summary>
    Public Shared Function Populate_ImportTemplateList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_ImportTemplate)
        Dim objList As New List(Of cls_ImportTemplate)

        Try
            ' DatasetIsEmpty is three-way: Is_False means rows are present, Is_True means no rows
            ' and leaves the list empty, and Error_Occured is reported without mapping anything.
            Dim tfeEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If tfeEmpty = TrueFalseErrorType.Error_Occured Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
            ElseIf tfeEmpty = TrueFalseErrorType.Is_False Then
                For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                    Dim typImportTemplate As New cls_ImportTemplate()
                    typImportTemplate.ID = CType(dtrRow.Item("ID"), Long)
                    typImportTemplate.Name = dtrRow.Item("Name").ToString
                    typImportTemplate.DebtorId = CType(dtrRow.Item("DebtorID"), Long)
                    typImportTemplate.FileType = CType(dtrRow.Item("FileType"), ImportFileType)
                    typImportTemplate.FileStructure = CType(dtrRow.Item("FileStructure"), ImportFileStructure)
                    typImportTemplate.ImportType = CType(dtrRow.Item("ImportType"), ImportType)
                    ' IsDefault and Active are read as integers and written back as numbers by the
                    ' SQL builders below.
                    typImportTemplate.IsDefault = CType(dtrRow.Item("IsDefault"), Integer)
                    typImportTemplate.Active = CType(dtrRow.Item("Active"), Integer)
                    typImportTemplate.GroupByColumnName = dtrRow.Item("GroupByColumnName").ToString
                    ' Only the two date columns are checked for DBNull; a null in any other
                    ' numeric or enum column makes its cast throw, and the catch then returns the
                    ' rows mapped before that one.
                    If Not IsDBNull(dtrRow.Item("CreatedDate")) Then
                        typImportTemplate.CreatedDate = CType(dtrRow.Item("CreatedDate"), Date)
                    End If
                    If Not IsDBNull(dtrRow.Item("LastUpdated")) Then
                        typImportTemplate.LastUpdated = CType(dtrRow.Item("LastUpdated"), Date)
                    End If
                    typImportTemplate.LastUpdatedBy = CType(dtrRow.Item("LastUpdatedBy"), Long)

                    objList.Add(typImportTemplate)

                    dtrRow = Nothing
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return objList
    End Function

    ''' <summary>
    ''' Update ImportTemplate. Update record in ImportTemplate with all field values passed in ImportTemplate Object.
    ''' Also update Mapping table (ImportTemplateMapping)
    ''' </summary>
    ''' <param name="typImportTemplate">ImportTemplate being updated</param>
    ''' <param name="typConnection">Connection Variables being used.</param>
    ''' <returns>True is update is successful, false otherwise.</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateImportTemplate(ByVal typImportTemplate As cls_ImportTemplate, ByVal typConnection As clsConnectionVars) As Boolean
        ' blnRet carries the outcome of each step in turn, so a False at any point skips the
        ' following steps and reaches the rollback block.
        Dim blnRet As Boolean = False

        Try
            Dim sSQL As String
            typConnection.dbcConnector.BeginTransaction()

            'Construct Update SQL
            sSQL = clsImportTemplate.GetSQL_Update_ImportTemplate(typImportTemplate, typConnection)

            'Execute the SQL
            blnRet = (typConnection.dbcConnector.ExecTransaction(sSQL))

            If blnRet = True Then
                blnRet = typConnection.dbcConnector.CommitTransaction
            End If

            ' Mapping rows are replaced only after the template update has been committed, and
            ' only when the object has at least one mapping; an empty Mapping collection leaves
            ' the stored mapping rows as they are.
            If blnRet = True AndAlso typImportTemplate.Mapping.Any Then
                'Remove existing Mapping
                clsImportTemplateMapping.DeleteImportTemplateMapping(typImportTemplate.ID, typConnection)

                'Then insert
                For Each typImportTemplateMapping As cls_ImportTemplateMapping In typImportTemplate.Mapping
                    ' Stamps each mapping with the parent's ID before insert, so mappings built in
                    ' memory need not carry it.
                    typImportTemplateMapping.ImportTemplateID = typImportTemplate.ID
                    ' The return values of the delete and insert calls are not read, so the result
                    ' of this method reflects only the template statement and its commit.
                    clsImportTemplateMapping.InsertImportTemplateMapping(typImportTemplateMapping, typConnection)
                Next
            End If

            ' Reached when the statement or the commit failed; the connector's stored exception is
            ' passed to the handler and the function exits returning False.
            If blnRet = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
                Exit Function
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnRet
    End Function

    ''' <summary>
    ''' Insert ImportTemplate. Insert new record into ImportTemplate with all field values passed in ImportTemplate Object.
    ''' Also insert records into Mapping table (ImportTemplateMapping)
    ''' </summary>
    ''' <param name="typImportTemplate">ImportTemplate being inserted</param>
    ''' <param name="typConnection">Connection Variables being used.</param>
    ''' <returns>True is insert is successful, false otherwise.</returns>
    ''' <remarks></remarks>
    Public Shared Function InsertImportTemplate(ByVal typImportTemplate As cls_ImportTemplate, ByVal typConnection As clsConnectionVars) As Boolean
        ' Follows the same pattern as UpdateImportTemplate, except that the new row's ID must be
        ' fetched before the mapping rows can be linked to it.
        Dim blnRet As Boolean = False

        Try
            Dim sSQL As String
            typConnection.dbcConnector.BeginTransaction()

            'Construct Insert SQL
            sSQL = clsImportTemplate.GetSQL_Insert_ImportTemplate(typImportTemplate, typConnection)

            'Execute the SQL
            blnRet = (typConnection.dbcConnector.ExecTransaction(sSQL))

            If blnRet = True Then
                ' The identity is read only after a successful commit, and the mapping inserts
                ' depend on it, so this order has to be kept.
                blnRet = typConnection.dbcConnector.CommitTransaction
                If blnRet = True Then
                    'Populate the newly created ID.
                    typImportTemplate.ID = typConnection.dbcConnector.ScopeIdentity

                    ' Unlike the update path there is nothing to delete first, since a new
                    ' template has no existing mapping rows.
                    If typImportTemplate.Mapping.Any Then
                        For Each typImportTemplateMapping As cls_ImportTemplateMapping In typImportTemplate.Mapping
                            typImportTemplateMapping.ImportTemplateID = typImportTemplate.ID
                            clsImportTemplateMapping.InsertImportTemplateMapping(typImportTemplateMapping, typConnection)
                        Next
                    End If
                End If
            End If

            If blnRet = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
                ' Clears the connector's stored exception after reporting it, so a later check on
                ' the same connector does not report this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnRet
    End Function

    ''' <summary>
    ''' Builds the INSERT statement text from the object's fields; the text fields go through
    ''' Str2SQL while the numeric and enum fields are concatenated as numbers.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ImportTemplate(ByVal typImportTemplate As cls_ImportTemplate, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typImportTemplate
                ' An empty Name is reported and an empty string is returned instead of a
                ' statement, so the caller goes on to execute an empty SQL string.
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [ImportTemplate] "

                sSQL &= " ( "
                sSQL &= "  [Name] "
                sSQL &= ", [DebtorID] "
                sSQL &= ", [FileType] "
                sSQL &= ", [FileStructure] "
                sSQL &= ", [ImportType] "
                sSQL &= ", [IsDefault] "
                sSQL &= ", [Active] "
                sSQL &= ", [GroupByColumnName] "
                sSQL &= ", [CreatedDate] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [LastUpdatedBy] "
                sSQL &= " ) "

                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Name) & ""
                sSQL &= ", " & .DebtorId & ""
                ' Enums are written as their underlying integer values, so a FileType member whose
                ' value is 2 produces ", 2" here, and Populate_ImportTemplateList casts the stored
                ' number back to the enum.
                sSQL &= ", " & CType(.FileType, Integer) & ""
                sSQL &= ", " & CType(.FileStructure, Integer) & ""
                sSQL &= ", " & CType(.ImportType, Integer) & ""
                sSQL &= ", " & .IsDefault & ""
                sSQL &= ", " & .Active & ""
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.GroupByColumnName) & ""
                ' CreatedDate and LastUpdated are both set from the server clock through
                ' GetDate(), so any dates on the object are ignored on insert.
                sSQL &= ", GetDate() "
                sSQL &= ", GetDate() "
                sSQL &= ", " & .LastUpdatedBy & ""
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On an exception the method returns a call to the LogCriticalError procedure, passing
            ' the method name, so the caller executes that statement in place of the insert.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the UPDATE statement for the row whose ID matches the object; CreatedDate is left out
    ''' so the original creation time is kept, and LastUpdated is set from the server clock.
    ''' </summary>
    Public Shared Function GetSQL_Update_ImportTemplate(ByVal typImportTemplate As cls_ImportTemplate, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typImportTemplate
                ' Same empty-name rule as the insert builder: the error is reported and an empty
                ' string is returned.
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [ImportTemplate] "
                sSQL &= " SET "
                sSQL &= " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & ""
                sSQL &= ", [DebtorID] = " & .DebtorId & ""
                sSQL &= ", [FileType] = " & CType(.FileType, Integer) & ""
                sSQL &= ", [FileStructure] = " & CType(.FileStructure, Integer) & ""
                sSQL &= ", [ImportType] = " & CType(.ImportType, Integer) & ""
                sSQL &= ", [IsDefault] = " & .IsDefault & ""
                sSQL &= ", [Active] = " & .Active & ""
                sSQL &= ", [GroupByColumnName] = " & typConnection.dbcConnector.Str2SQL(.GroupByColumnName) & ""
                sSQL &= ", [LastUpdated] = GetDate() "
                sSQL &= ", [LastUpdatedBy] = " & .LastUpdatedBy & ""
                sSQL &= " WHERE "
                ' The object's ID is the only filter, so an object with ID 15 produces "WHERE [ID]
                ' = 15" and changes at most the row with that key.
                sSQL &= " [ID] = " & .ID & ""

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE for the single row with the object's ID; it only returns the text and does
    ''' not execute it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ImportTemplate(ByVal typImportTemplate As cls_ImportTemplate, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String

        Try

            sSQL = " DELETE [ImportTemplate] "

            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typImportTemplate.ID & ""

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Get SELECT SQL statement for ImportTemplate
    ''' </summary>
    ''' <param name="typConnection">Connection Variables being used</param>
    ''' <param name="sCondition">Optional condition for the query</param>
    ''' <returns>SQL statement</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_ImportTemplate(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Name] "
            sSQL &= ", [DebtorID] "
            sSQL &= ", [FileType] "
            sSQL &= ", [ImportType] "
            sSQL &= ", [FileStructure] "
            sSQL &= ", [IsDefault] "
            sSQL &= ", [Active] "
            sSQL &= ", [GroupByColumnName] "
            sSQL &= ", [CreatedDate] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [LastUpdatedBy] "
            sSQL &= " FROM [ImportTemplate] "
            ' The column list must keep every column that Populate_ImportTemplateList reads by
            ' name, or mapping fails for each row.
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Get ImportTemplate with this ID
    ''' </summary>
    ''' <param name="lImportTemplateID">Required ImportTemplate ID</param>
    ''' <param name="typConnection">Connection Variables being used.</param>
    ''' <returns>cls_ImportTemplate object with this ID</returns>
    ''' <remarks></remarks>
    Public Shared Function GetImportTemplate(ByVal lImportTemplateID As Long, ByVal typConnection As clsConnectionVars) As cls_ImportTemplate
        Dim ImportType As New cls_ImportTemplate()

        Try
            ' Calls the private overload, which takes a ready-made WHERE clause; the ID is
            ' concatenated as a Long.
            ImportType = GetImportTemplate(" WHERE [ID] = " & lImportTemplateID, typConnection)

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return ImportType
    End Function

    ''' <summary>
    ''' Runs the query and returns the first mapped template; if the query matched several rows, the
    ''' rest are discarded.
    ''' </summary>
    Private Shared Function GetImportTemplate(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_ImportTemplate
        Dim sSQL As String
        Dim typList As List(Of cls_ImportTemplate)

        Try

            sSQL = GetSQL_ImportTemplate(typConnection, sSearchClause)

            typList = Populate_ImportTemplateList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If typList.Count > 0 Then
                Return typList(0)
            Else
                Return New cls_ImportTemplate
            End If

        Catch ex As Exception
            ' After an exception the function reaches its end without a Return, so in that case it
            ' yields Nothing rather than an empty object.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns every template matching the clause, which has the same form as
    ''' GetSQL_ImportTemplate's condition; on an exception the empty list created here is returned.
    ''' </summary>
    Public Shared Function GetImportTemplateList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_ImportTemplate)
        Dim typList As New List(Of cls_ImportTemplate)
        Dim sSQL As String

        Try
            sSQL = GetSQL_ImportTemplate(typConnection, sSearchClause)
            typList = Populate_ImportTemplateList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typList
    End Function

    ''' <summary>
    ''' Tests whether another template with this name already exists for the same debtor, comparing
    ''' Name with sCode; when editing, pass the template's own ID as lExceptID so its own row is not
    ''' counted as a duplicate.
    ''' </summary>
    Public Shared Function IsExist_ImportTemplate(ByVal sCode As String, _
                                                  ByVal typConnection As clsConnectionVars, ByVal lDebtorID As Long, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim blnRet As Boolean = False

        Try

            Dim sSQL As String
            sSQL = GetSQL_ImportTemplate(typConnection,
                String.Format(" WHERE [Name] = {0} AND [DebtorID] = {1} AND [ID] <> {2} ",
                              typConnection.dbcConnector.Str2SQL(sCode), lDebtorID, lExceptID))

            Dim dts As DataSet
            dts = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Maps the connector's three-way result to a Boolean: rows present means the name is
            ' taken, no rows means it is free, and an error is reported and treated as not found.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.Error_Occured
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                                       typConnection.dbcConnector.GetErrorException, _
                                                       MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.Is_False
                    'Record Exists
                    Return True
                Case TrueFalseErrorType.Is_True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Only reached after an exception, since every case above returns directly; it then
        ' returns False.
        Return blnRet
    End Function


End Class
