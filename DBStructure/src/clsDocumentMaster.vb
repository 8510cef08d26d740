' Moves DocumentMaster rows to and from cls_DocumentMaster objects by building SQL text and
' running it through typConnection.dbcConnector. Reads go from GetDocumentMaster(ID) to the clause
' overload, then GetSQL_DocumentMaster, GetDataSet and Populate_DocumentMaster. Writes go from
' Insert/UpdateDocumentMaster to the matching GetSQL_ builder and then ExecSQL. Each method
' catches exceptions and passes them to chlHandler.Err_Handler, so callers get default results
' instead: a blank object, False, an empty string or Nothing. Condition strings are appended
' verbatim to the SELECT text.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Public Class clsDocumentMaster
#Region "Function other"

    ''' <summary>
    ''' populate document master class with data from database
    ''' </summary>
    ''' <param name="dtsDataset">The document master dataset</param>
    ''' <param name="typConnection">The connection vars</param>
    ''' <param name="lRow">Row index</param>
    ''' <returns>cls_DocumentMaster</returns>
    Friend Shared Function Populate_DocumentMaster(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_DocumentMaster
        ' The result starts as a new object, so an empty dataset, an error result or an exception
        ' all return a default-valued cls_DocumentMaster, never Nothing.
        Populate_DocumentMaster = New cls_DocumentMaster
        Try
            ' DatasetIsEmpty has three outcomes, and only False_ (rows present) fills the object.
            ' True_ has no case, so an empty result returns the blank object without reporting
            ' anything.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False_
                    ' The Long index is narrowed to Integer. An index past the last row throws,
                    ' and the Catch below reports it. The default of 0 reads only the first row.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' CLng throws on DBNull, so these five numeric columns must be non-null.
                        ' If one is null, fields already assigned keep their values, the rest stay
                        ' default, and the exception goes to the Catch.
                        Populate_DocumentMaster.ID = CLng(.Item("ID"))
                        Populate_DocumentMaster.CRMNoteID = CLng(.Item("CRMNoteID"))
                        Populate_DocumentMaster.CreateByID = CLng(.Item("CreateByID"))
                        ' The insert and update SQL never write CreateDate, so its value comes
                        ' only from the database. A null leaves the property at its default.
                        If Not IsDBNull(.Item("CreateDate")) Then
                            Populate_DocumentMaster.CreateDate = CDate(.Item("CreateDate"))
                        End If
                        Populate_DocumentMaster.GroupID = CLng(.Item("GroupID"))
                        ' ToString turns a null column into an empty string. Such an object would
                        ' then fail the non-empty checks in the insert and update builders if
                        ' saved back.
                        Populate_DocumentMaster.DocumentPath = .Item("DocumentPath").ToString
                        Populate_DocumentMaster.DocumentName = .Item("DocumentName").ToString
                        Populate_DocumentMaster.ReferenceID = CLng(.Item("ReferenceID"))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Update Function"
    ' Update DocumentMaster.
    Public Shared Function UpdateDocumentMaster(ByVal typDocumentMaster As cls_DocumentMaster, ByVal typConnection As IConnectionVars) As Boolean
        ' The result stays False if anything throws before ExecSQL returns.
        UpdateDocumentMaster = False
        Try
            Dim sSQL As String = ""
            ' When validation fails, the builder returns an empty string, which is still handed to
            ' ExecSQL. ExecSQL's result then decides the return value.
            sSQL = GetSQL_Update_DocumentMaster(typDocumentMaster, typConnection)
            UpdateDocumentMaster = typConnection.dbcConnector.ExecSQL(sSQL)
            If UpdateDocumentMaster = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Insert Function"
    Public Shared Function InsertDocumentMaster(ByVal typDocumentMaster As cls_DocumentMaster, ByVal typConnection As IConnectionVars) As Boolean
        InsertDocumentMaster = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_DocumentMaster(typDocumentMaster, typConnection)
            InsertDocumentMaster = typConnection.dbcConnector.ExecSQL(sSQL)
            If InsertDocumentMaster = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                ' Identity() is read only after a successful ExecSQL and is stored in the passed
                ' object's ID. A later UpdateDocumentMaster on that object then targets this row
                ' through WHERE [ID].
                typDocumentMaster.ID = typConnection.dbcConnector.Identity()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
#Region "Structure Sub/Fuction/Property"

    ''' <summary>
    ''' Builds the INSERT. ID and CreateDate are left out of the column list, so the database
    ''' supplies them.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_DocumentMaster(ByVal typDocumentMaster As cls_DocumentMaster, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typDocumentMaster
                ' In Visual Basic, a Nothing string equals "", so both null and empty values are
                ' rejected here. The returned empty string signals the failure.
                If .DocumentPath = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[DocumentPath] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .DocumentName = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[DocumentName] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " INSERT INTO [DocumentMaster] "
                sSQL &= " ( "
                sSQL &= "  [CRMNoteID] "
                sSQL &= ", [CreateByID] "
                sSQL &= ", [GroupID] "
                sSQL &= ", [DocumentPath] "
                sSQL &= ", [DocumentName] "
                sSQL &= ", [ReferenceID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Long values are concatenated as plain numbers, while text goes through Str2SQL.
                ' For example, CRMNoteID 12, CreateByID 3, GroupID 1 and ReferenceID 0 give VALUES
                ' ( 12, 3, 1, path, name, 0 ).
                sSQL &= "  " & .CRMNoteID
                sSQL &= ", " & .CreateByID
                sSQL &= ", " & .GroupID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DocumentPath)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DocumentName)
                sSQL &= ", " & .ReferenceID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On an exception the caller receives a LogCriticalError call naming this method
            ' instead of a partial statement. Executing it therefore runs that call.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Uses the same empty checks as the insert builder. It rewrites all six editable columns of
    ''' the row whose key matches, leaving CreateDate unchanged.
    ''' </summary>
    Friend Shared Function GetSQL_Update_DocumentMaster(ByVal typDocumentMaster As cls_DocumentMaster, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typDocumentMaster
                If .DocumentPath = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[DocumentPath] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .DocumentName = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[DocumentName] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " UPDATE [DocumentMaster] "
                sSQL &= " SET "
                sSQL &= "  [CRMNoteID] = " & .CRMNoteID
                sSQL &= ", [CreateByID] = " & .CreateByID
                sSQL &= ", [GroupID] = " & .GroupID
                sSQL &= ", [DocumentPath] = " & typConnection.dbcConnector.Str2SQL(.DocumentPath)
                sSQL &= ", [DocumentName] = " & typConnection.dbcConnector.Str2SQL(.DocumentName)
                sSQL &= ", [ReferenceID] = " & .ReferenceID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The key is appended as a number. For example, ID 42 yields " WHERE  [ID]  = 42",
                ' so only rows with that ID change.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the DELETE text; nothing in this class executes it, so callers must run it
    ''' through the connector. The key is typDocumentMaster.ID.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_DocumentMaster(ByVal typDocumentMaster As cls_DocumentMaster, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [DocumentMaster] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typDocumentMaster.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The selected column names must match those read in Populate_DocumentMaster. An empty
    ''' sCondition selects every row; a condition must include its own WHERE keyword.
    ''' </summary>
    Public Shared Function GetSQL_DocumentMaster(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [CRMNoteID] "
            sSQL &= ", [CreateByID] "
            sSQL &= ", [CreateDate] "
            sSQL &= ", [GroupID] "
            sSQL &= ", [DocumentPath] "
            sSQL &= ", [DocumentName] "
            sSQL &= ", [ReferenceID] "
            sSQL &= " FROM [DocumentMaster] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Builds a listing of a note's documents with the creator's user name. The INNER JOIN drops
    ''' documents whose CreateByID has no matching User row.
    ''' </summary>
    Public Shared Function GetSQL_DocumentMaster_CRMNoteID(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= " D.ID "
            sSQL &= ",D.CreateByID as [CreateByID]"
            sSQL &= ",D.documentname as [DocumentName] "
            sSQL &= ",U.Username As [Username]"
            ' SQL Server style 103 formats the date as dd/mm/yyyy, which is exactly 10 characters
            ' for char(10).
            sSQL &= ",convert(char(10),D.CreateDate,103) As [DateCreate] "
            ' No space follows the alias D, so sCondition must begin with a space. The caller
            ' below supplies " WHERE".
            sSQL &= " FROM [DocumentMaster] D"
            sSQL &= " INNER JOIN [User] U ON D.CreateByID = U.ID"
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    Public Shared Function GetDocumentMaster(ByVal lDocumentMasterID As Long, ByVal typConnection As IConnectionVars) As cls_DocumentMaster
        GetDocumentMaster = New cls_DocumentMaster
        Try
            ' A String argument resolves to the Friend clause overload. For example, ID 7 becomes
            ' " WHERE [ID] = 7".
            GetDocumentMaster = GetDocumentMaster(" WHERE [ID] = " & lDocumentMasterID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns the joined listing as a DataSet rather than objects. On an error result or an
    ''' exception it returns Nothing, while an empty result is still returned.
    ''' </summary>
    Public Shared Function GetDocumentMaster_CRMID(ByVal lDocumentMaster_CRMID As Long, ByVal typConnection As IConnectionVars) As DataSet
        Try
            Dim dtsDocument As DataSet
            Dim sSQL As String = ""
            sSQL = GetSQL_DocumentMaster_CRMNoteID(" WHERE [CRMNoteID] = " & lDocumentMaster_CRMID, typConnection)
            dtsDocument = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDocument)
                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    GetDocumentMaster_CRMID = Nothing
                    Exit Function
            End Select
            ' SetDefault runs on empty and non-empty results alike before the dataset is handed
            ' back.
            gcmlFunction.SetDefault(dtsDocument, "")
            GetDocumentMaster_CRMID = dtsDocument
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Takes a raw clause and relies on Populate_DocumentMaster for the emptiness check. When
    ''' several rows match, only the first is used.
    ''' </summary>
    Friend Shared Function GetDocumentMaster(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_DocumentMaster
        GetDocumentMaster = New cls_DocumentMaster
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_DocumentMaster(sSearchClause, typConnection)
            GetDocumentMaster = Populate_DocumentMaster(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

End Class
