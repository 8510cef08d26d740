' Reads and writes rows of the ImportMapping table, each linking a mapping type and a text value
' to a reference ID, a numeric field and a flag. The GetSQL_ functions build T-SQL text. Update
' and Insert run that text inside a transaction on the connector. The GetImportMapping overloads
' pass a WHERE clause to GetSQL_ImportMapping, run it, and hand the first row to
' Populate_ImportMapping. IsExist_ImportMapping and GetDetails run their own queries to test for
' duplicates or to look up one unambiguous row. Errors go to the handler's Err_Handler and do not
' propagate, so callers must check the returned values.
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports AdvancedTextBox.clsGeneral
Imports AdvancedTextBox

Public Class clsImportMapping
    Implements iGetDetails

#Region "Import Mapping - Populate"

    ''' <summary>
    ''' Fills a new cls_ImportMapping from row iRow of the first table. If the dataset is empty, the
    ''' fresh object is returned unchanged. The date columns are guarded against DBNull, and text
    ''' columns become empty strings through ToString. A DBNull in any other column makes the
    ''' conversion throw, so the handler reports it and the partly filled object is returned. The
    ''' columns read here must match the SELECT list in GetSQL_ImportMapping.
    ''' </summary>
    Public Shared Function Populate_ImportMapping(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_ImportMapping
        Dim typResult As New cls_ImportMapping

        Try
            ' Only the No case (data present) fills the object. The Yes case (empty) has no
            ' branch, so an empty result is not reported as an error.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Unknown
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.No
                    With dtsDataset.Tables(0).Rows(iRow)
                        typResult.ID = .Item("ID")
                        typResult.MappingType = .Item("MappingType")
                        typResult.MappingData = .Item("MappingData").ToString
                        typResult.Description = .Item("Description").ToString
                        typResult.ReferenceID = .Item("ReferenceID")
                        typResult.Numfield1 = .Item("Numfield1")
                        typResult.Flagfield1 = .Item("Flagfield1")
                        typResult.Active = CType(.Item("Active"), YesNoType)
                        If Not IsDBNull(.Item("CreatedDate")) Then typResult.CreatedDate = .Item("CreatedDate")
                        typResult.CreatedByID = .Item("CreatedByID")
                        If Not IsDBNull(.Item("LastUpdatedDate")) Then typResult.LastUpdatedDate = .Item("LastUpdatedDate")
                        typResult.LastUserID = .Item("LastUserID")
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typResult
    End Function

#End Region

#Region "Import Mapping - Update,Insert,Delete"

    Public Shared Function UpdateImportMapping(ByVal typImportMapping As cls_ImportMapping, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False

        Try
            Dim sSQL As String = ""
            ' The transaction is opened before the SQL is built and executed. Commit is attempted
            ' only if execution succeeded. A failure at either step falls through to the rollback
            ' below and reports the connector's stored error.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_ImportMapping(typImportMapping, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult = True Then bResult = typConnection.dbcConnector.CommitTransaction()
            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' An exception after BeginTransaction would otherwise leave the transaction open, so
            ' it is rolled back here too.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    Public Shared Function InsertImportMapping(ByVal typImportMapping As cls_ImportMapping, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False

        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_ImportMapping(typImportMapping, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult = True Then bResult = typConnection.dbcConnector.CommitTransaction()
            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's stored error is cleared after it has been reported on this
                ' failure path.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Builds the INSERT text without executing it. The two text fields pass through Str2SQL. The
    ''' numeric and enum fields are concatenated directly, so an Active of YesNoType.Yes is written
    ''' as its numeric value. Both audit dates come from the server's getdate(), and both user
    ''' columns take the handler's current UserID. ID is not inserted.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ImportMapping(ByVal typImportMapping As cls_ImportMapping, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typImportMapping
                sSQL = " INSERT INTO [ImportMapping] "
                sSQL &= " ( "
                sSQL &= "  [MappingType] "
                sSQL &= ", [MappingData] "
                sSQL &= ", [Description] "
                sSQL &= ", [ReferenceID] "
                sSQL &= ", [Numfield1] "
                sSQL &= ", [Flagfield1] "
                sSQL &= ", [Active] "
                sSQL &= ", [CreatedDate] "
                sSQL &= ", [CreatedByID] "
                sSQL &= ", [LastUpdatedDate] "
                sSQL &= ", [LastUserID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .MappingType
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.MappingData)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .ReferenceID
                sSQL &= ", " & .Numfield1
                sSQL &= ", " & .Flagfield1
                sSQL &= ", " & .Active
                sSQL &= ", getdate() "
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", getdate() "
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure the caller gets a call to LogCriticalError, carrying this method's name,
            ' in place of a partial statement. Executing the returned text still gives a valid
            ' command.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE of every editable column for the row whose ID matches typImportMapping.ID.
    ''' CreatedDate and CreatedByID are left untouched. The last-update stamp is set from the server
    ''' clock and the handler's UserID.
    ''' </summary>
    Public Shared Function GetSQL_Update_ImportMapping(ByVal typImportMapping As cls_ImportMapping, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typImportMapping
                sSQL = " UPDATE [ImportMapping] "
                sSQL &= " SET "
                sSQL &= "  [MappingType] = " & .MappingType
                sSQL &= ", [MappingData] = " & typConnection.dbcConnector.Str2SQL(.MappingData)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [ReferenceID] = " & .ReferenceID
                sSQL &= ", [Numfield1] = " & .Numfield1
                sSQL &= ", [Flagfield1] = " & .Flagfield1
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [LastUpdatedDate] = getdate() "
                sSQL &= ", [LastUserID] = " & typConnection.chlHandler.UserID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Public Shared Function GetSQL_Delete_ImportMapping(ByVal typImportMapping As cls_ImportMapping, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' T-SQL accepts DELETE without FROM. The statement targets a single ID and is returned
            ' for the caller to run.
            sSQL = " DELETE [ImportMapping] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typImportMapping.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region "Import Mapping - GetSQL"

    ''' <summary>
    ''' sCondition is appended unchanged after the FROM clause, so it must begin with a space and
    ''' its own WHERE or ORDER BY keyword. An example is " WHERE [ID] = 7". An empty condition
    ''' selects every row.
    ''' </summary>
    Public Shared Function GetSQL_ImportMapping(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [MappingType] "
            sSQL &= ", [MappingData] "
            sSQL &= ", [Description] "
            sSQL &= ", [ReferenceID] "
            sSQL &= ", [Numfield1] "
            sSQL &= ", [Flagfield1] "
            sSQL &= ", [Active] "
            sSQL &= ", [CreatedDate] "
            sSQL &= ", [CreatedByID] "
            sSQL &= ", [LastUpdatedDate] "
            sSQL &= ", [LastUserID] "
            sSQL &= " FROM [ImportMapping] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Turns the ID into a WHERE clause and delegates to the string overload. For ID 42 the clause
    ''' is " WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetImportMapping(ByVal lImportMappingID As Long, ByVal typConnection As IConnectionVars) As cls_ImportMapping
        Dim typResult As New cls_ImportMapping

        Try
            typResult = GetImportMapping(" WHERE [ID] = " & lImportMappingID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typResult
    End Function

    Public Shared Function GetImportMapping(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_ImportMapping
        Dim typResult As New cls_ImportMapping

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_ImportMapping(typConnection, sSearchClause)
            ' Only row 0 is read, because Populate_ImportMapping is called with its default iRow.
            ' Any further rows the clause matches are ignored.
            typResult = Populate_ImportMapping(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typResult
    End Function
    ''' <summary>
    ''' Finds the active mapping for a given type and text. If several active rows match, the first
    ''' one the database returns is used. If none match, an empty cls_ImportMapping comes back.
    ''' </summary>
    Public Shared Function GetImportMapping(ByVal eMappingType As eImportMappingType, ByVal sMappingData As String, ByVal typConnection As IConnectionVars) As cls_ImportMapping
        Dim typResult As New cls_ImportMapping

        Try
            Dim sSQL As String = ""
            Dim sWHERE As String = ""
            sWHERE &= " WHERE MappingType = " & eMappingType
            sWHERE &= " AND   MappingData = " & typConnection.dbcConnector.Str2SQL(sMappingData)
            sWHERE &= " AND   Active = " & YesNoType.Yes
            sSQL = GetSQL_ImportMapping(typConnection, sWHERE)
            typResult = Populate_ImportMapping(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typResult
    End Function

    ''' <summary>
    ''' Same lookup as the previous overload, but narrowed further by Numfield1. This allows one
    ''' type and text to map differently within different Numfield1 scopes.
    ''' </summary>
    Public Shared Function GetImportMapping(ByVal eMappingType As eImportMappingType, ByVal sMappingData As String, ByVal lNumfield1 As Long, ByVal typConnection As IConnectionVars) As cls_ImportMapping
        Dim typResult As New cls_ImportMapping

        Try
            Dim sSQL As String = ""
            Dim sWHERE As String = ""
            sWHERE &= " WHERE MappingType = " & eMappingType
            sWHERE &= " AND   MappingData = " & typConnection.dbcConnector.Str2SQL(sMappingData)
            sWHERE &= " AND   Numfield1 = " & lNumfield1
            sWHERE &= " AND   Active = " & YesNoType.Yes
            sSQL = GetSQL_ImportMapping(typConnection, sWHERE)
            typResult = Populate_ImportMapping(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typResult
    End Function


#End Region

#Region "Import Mapping - Validation"

    ''' <summary>
    ''' Returns True when another row already has this MappingType and MappingData, active or not.
    ''' lExceptID excludes the row being edited. With the default 0, only a row whose ID is 0 is
    ''' excluded. A non-zero lWithinID limits the check to rows with that Numfield1. Query errors
    ''' are reported and give False.
    ''' </summary>
    Public Shared Function IsExist_ImportMapping(ByVal iMappingType As Integer, ByVal sMappingData As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0, Optional ByVal lWithinID As Long = 0) As Boolean
        Dim bResult As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim sWhere As String = ""

            sWhere &= " WHERE [MappingType] = " & iMappingType
            sWhere &= " AND   [MappingData] = " & typConnection.dbcConnector.Str2SQL(sMappingData)
            sWhere &= " AND   [ID] <> " & lExceptID
            If (lWithinID <> 0) Then
                sWhere &= " AND   [Numfield1] = " & lWithinID
            End If
            sSQL = GetSQL_ImportMapping(typConnection, sWhere)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Unknown
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.No
                    Return True
                Case TrueFalseErrorType.Yes
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception, because every Select branch returns directly. In that
        ' case the result is False.
        Return bResult
    End Function

#End Region

    ''' <summary>
    ''' Implements iGetDetails using chlHandler's DatabaseObject rather than an IConnectionVars. It
    ''' returns True only when exactly one row matches, and then overwrites lID, sCode and
    ''' sDescription with that row's values. sSearch1 supplies the MappingType and a non-empty
    ''' sSearch2 supplies Numfield1. Both pass through Val, so text that is not a number becomes 0.
    ''' Inactive rows are included in the search.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String

            'SQL Statement
            sSQL = ""
            sSQL &= " SELECT "
            ' For searches not made by ID, only two rows are fetched. That is enough to tell a
            ' unique match from an ambiguous one without reading every duplicate.
            If eSearch <> eSearchField.ID Then
                sSQL &= " TOP 2 "
            End If
            sSQL &= "   [ImportMapping].[ID] "
            sSQL &= " , [ImportMapping].[MappingData] "
            sSQL &= " , [ImportMapping].[Description] "
            sSQL &= " FROM [ImportMapping] "
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [ImportMapping].[ID] = " & lID
            ElseIf eSearch = eSearchField.Code Then
                sSQL &= "WHERE MappingData = " & chlHandler.DatabaseObject.Str2SQL(sCode)
            End If

            ' Example: sCode "ABC", sSearch1 "3" and sSearch2 "" give a filter on MappingData and
            ' [MappingType] = 3, with no Numfield1 filter. If two rows come back, the Rows.Count
            ' check below returns False.
            sSQL &= " AND [MappingType] = " & Val(sSearch1)
            If sSearch2 <> "" Then
                sSQL &= " AND [Numfield1] = " & Val(sSearch2)
            End If

            Dim dtsTempDataSet As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsTempDataSet)
                Case TrueFalseErrorType.Unknown
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.Yes
                    Return False
                Case TrueFalseErrorType.No
                    'Check if there is more than one record
                    If dtsTempDataSet.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    'Else return the data of the record
                    sCode = dtsTempDataSet.Tables(0).Rows(0).Item("MappingData").ToString
                    sDescription = dtsTempDataSet.Tables(0).Rows(0).Item("Description").ToString
                    lID = dtsTempDataSet.Tables(0).Rows(0).Item("ID")
                    Return True
            End Select
            Return False
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
End Class
