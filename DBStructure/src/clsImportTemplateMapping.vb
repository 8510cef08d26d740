' Maps rows of the [ImportTemplateMapping] table to cls_ImportTemplateMapping objects and back by
' building SQL text and running it through the connector held in a clsConnectionVars. For reads,
' GetSQL_ImportTemplateMapping builds a SELECT and appends a caller's WHERE clause, GetDataSet
' runs it, and Populate_ImportTemplateMappingList turns the first table of the result into
' objects; the Get methods wrap this sequence. Inserts and updates build their statement with the
' GetSQL_ builders and run it inside a Begin/Exec/Commit transaction on the same connector,
' rolling back when any step fails. Each method catches exceptions and passes them to
' chlHandler.Err_Handler, then returns a fallback value such as an empty list, False, Nothing or a
' LogCriticalError statement.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' All members are Shared and the class keeps no state of its own, so each call must be given the
''' clsConnectionVars whose dbcConnector and chlHandler it should use.
''' </summary>
Public Class clsImportTemplateMapping

#Region "Populate"
    ''' <summary>
    ''' Reads only Tables(0) of the dataset. If a row throws during conversion, the catch keeps the
    ''' rows already added, so the caller can receive a partial list rather than an empty one.
    ''' </summary>
    Public Shared Function Populate_ImportTemplateMappingList(dtsDataset As DataSet, typConnection As clsConnectionVars) As List(Of cls_ImportTemplateMapping)
        Dim datEmpty As TrueFalseErrorType
        Dim arrImportTemplateMapping As New List(Of cls_ImportTemplateMapping)

        Try
            ' The result of the emptiness check picks the path. -1 is reported as a connector
            ' error, and only a result equal to False (0) leads to reading rows. Any other value
            ' returns the empty list unchanged.
            datEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If datEmpty = -1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf datEmpty = False Then

                For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                    Dim typImportTemplateMapping As New cls_ImportTemplateMapping

                    ' CLng and CInt throw on a DBNull column, which ends the loop through the
                    ' catch. The string columns use ToString instead, so a DBNull there becomes an
                    ' empty string rather than an error.
                    typImportTemplateMapping.ID = CLng(drwRow("ID"))
                    typImportTemplateMapping.ImportTemplateID = CLng(drwRow("ImportTemplateID"))
                    typImportTemplateMapping.LineType = CInt(drwRow("LineType"))
                    typImportTemplateMapping.SourceName = drwRow("SourceName").ToString
                    typImportTemplateMapping.SystemField = drwRow("SystemField").ToString

                    arrImportTemplateMapping.Add(typImportTemplateMapping)
                    ' This clears only the loop variable and does not touch the row in the table.
                    drwRow = Nothing
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return arrImportTemplateMapping
    End Function

#End Region


#Region "Insert/Update/Delete"

    ''' <summary>
    ''' Returns True only when both ExecTransaction and CommitTransaction succeed. Any False from
    ''' either step, or any exception, rolls the transaction back and reports the error.
    ''' </summary>
    Public Shared Function UpdateImportTemplateMapping(typImportTemplateMapping As cls_ImportTemplateMapping, typConnection As clsConnectionVars) As Boolean
        Dim bolReturnValue As Boolean = False
        Dim strSQL As String

        Try
            typConnection.dbcConnector.BeginTransaction()

            ' When validation fails, the builder returns an empty string. When it throws, it
            ' returns a LogCriticalError EXEC instead, and that text is the statement run inside
            ' the transaction here.
            strSQL = GetSQL_Update_ImportTemplateMapping(typImportTemplateMapping, typConnection)
            bolReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' Commit is attempted only after a successful exec, so a failed exec goes straight to
            ' the rollback below.
            If bolReturnValue Then bolReturnValue = typConnection.dbcConnector.CommitTransaction()
            If Not bolReturnValue Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolReturnValue
    End Function

    ''' <summary>
    ''' Works like UpdateImportTemplateMapping, using the INSERT builder instead.
    ''' </summary>
    Public Shared Function InsertImportTemplateMapping(typImportTemplateMapping As cls_ImportTemplateMapping, typConnection As clsConnectionVars) As Boolean
        Dim bolReturnValue As Boolean = False
        Dim strSQL As String

        Try
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Insert_ImportTemplateMapping(typImportTemplateMapping, typConnection)
            bolReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bolReturnValue Then bolReturnValue = typConnection.dbcConnector.CommitTransaction()
            If Not bolReturnValue Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Here the stored connector error is cleared after it has been reported. The
                ' update path does not do this.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolReturnValue
    End Function



    ''' <summary>
    ''' Both SourceName and SystemField must be non-empty, otherwise an empty string is returned
    ''' after the error is reported. In VB, comparing with "" also treats Nothing as empty. [ID] is
    ''' not in the column list, so the statement never supplies it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ImportTemplateMapping(
        ByVal typImportTemplateMapping As cls_ImportTemplateMapping,
        ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typImportTemplateMapping

                If .SourceName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[SourceName] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If
                If .SystemField = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[SystemField] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If

                strSQL &= " INSERT INTO [ImportTemplateMapping] "
                strSQL &= " ( "
                strSQL &= "  [ImportTemplateID] "
                strSQL &= ", [LineType] "
                strSQL &= ", [SourceName] "
                strSQL &= ", [SystemField] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                ' The numeric fields are concatenated without quotes, and only the two strings go
                ' through Str2SQL. For example, ImportTemplateID 5 and LineType 2 give a VALUES
                ' part starting "(  5, 2, " followed by the two Str2SQL results.
                strSQL &= "  " & .ImportTemplateID
                strSQL &= ", " & .LineType
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SourceName)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SystemField)
                strSQL &= " ) "

            End With
        Catch ex As Exception
            ' The catch replaces any partial text with an EXEC of LogCriticalError that carries
            ' the method name, so the caller always receives executable text rather than a
            ' half-built INSERT.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function


    ''' <summary>
    ''' Applies the same empty-field checks as the insert builder, then rewrites all four data
    ''' columns of the row whose [ID] matches. For example, ID 42 ends the statement with " WHERE
    ''' [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_ImportTemplateMapping(ByVal typImportTemplateMapping As cls_ImportTemplateMapping, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typImportTemplateMapping

                If .SourceName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[SourceName] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If
                If .SystemField = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[SystemField] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If

                strSQL = " UPDATE [ImportTemplateMapping] "
                strSQL &= " SET "
                strSQL &= " [ImportTemplateID] = " & CStr(.ImportTemplateID)
                strSQL &= ", [LineType] = " & CStr(.LineType)
                strSQL &= ", [SourceName] = " & typConnection.dbcConnector.Str2SQL(.SourceName)
                strSQL &= ", [SystemField] = " & typConnection.dbcConnector.Str2SQL(.SystemField)
                strSQL &= " WHERE "
                strSQL &= " [ID] = " & CLng(.ID)
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function


    ''' <summary>
    ''' Targets a single row by its [ID]. The template-wide delete below targets rows by
    ''' [ImportTemplateID] instead.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ImportTemplateMapping(typImportTemplateMapping As cls_ImportTemplateMapping, typConnection As clsConnectionVars) As String
        Dim strSQL As String

        Try
            strSQL = " DELETE [ImportTemplateMapping] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typImportTemplateMapping.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Removes every mapping row of one template in a single statement. For example, template 3
    ''' gives " DELETE [ImportTemplateMapping]  WHERE  [ImportTemplateID] = 3".
    ''' </summary>
    Public Shared Function GetSQL_Delete_AllImportTemplateMapping(lImportTemplateID As Long, typConnection As clsConnectionVars) As String
        Dim strSQL As String

        Try
            strSQL = " DELETE [ImportTemplateMapping] "
            strSQL &= " WHERE "
            strSQL &= " [ImportTemplateID] = " & lImportTemplateID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

#End Region

#Region "Select"

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must start with a space and a
    ''' keyword, for example " WHERE [ID] = 7". The default empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_ImportTemplateMapping(typConnection As clsConnectionVars, Optional sCondition As String = "") As String

        Dim sSQL As String

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ImportTemplateID] "
            sSQL &= ", [LineType] "
            sSQL &= ", [SourceName] "
            sSQL &= ", [SystemField] "
            sSQL &= " FROM [ImportTemplateMapping] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' The result of the string overload overwrites the New instance created above. If that
    ''' overload failed, this one therefore also returns Nothing.
    ''' </summary>
    Public Shared Function GetImportTemplateMapping(lImportTemplateMappingID As Long, typConnection As clsConnectionVars) As cls_ImportTemplateMapping
        Dim typImportTemplateMapping As New cls_ImportTemplateMapping

        Try
            typImportTemplateMapping = GetImportTemplateMapping(" WHERE [ID] = " & lImportTemplateMappingID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typImportTemplateMapping
    End Function
    ''' <summary>
    ''' Returns the first matching row, or a new empty object when nothing matches. Nothing is
    ''' returned only when an exception reaches this catch. Any extra matching rows are ignored.
    ''' </summary>
    Public Shared Function GetImportTemplateMapping(sSearchClause As String, typConnection As clsConnectionVars) As cls_ImportTemplateMapping
        Dim sSQL As String
        Dim arrImportTemplateMapping As List(Of cls_ImportTemplateMapping)

        Try
            sSQL = GetSQL_ImportTemplateMapping(typConnection, sSearchClause)
            arrImportTemplateMapping = Populate_ImportTemplateMappingList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If arrImportTemplateMapping.Count > 0 Then Return arrImportTemplateMapping(0)
            Return New cls_ImportTemplateMapping
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Returns all mappings of one template. If GetDataSet throws before assignment, the initial
    ''' empty list is returned.
    ''' </summary>
    Public Shared Function GetImportTemplateMappingList(lImportTemplateID As Long, typConnection As clsConnectionVars) As List(Of cls_ImportTemplateMapping)
        Dim sSQL As String
        Dim arrImportTemplateMapping As New List(Of cls_ImportTemplateMapping)

        Try
            sSQL = GetSQL_ImportTemplateMapping(typConnection, " WHERE [ImportTemplateID] = " & lImportTemplateID)
            arrImportTemplateMapping = Populate_ImportTemplateMappingList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return arrImportTemplateMapping
    End Function

    ''' <summary>
    ''' The match is on SourceName across every template, since no [ImportTemplateID] condition is
    ''' added. With the default lExceptID of 0, every row is compared unless a row has ID 0. When
    ''' updating, pass the row's own ID so that it does not count as a duplicate of itself.
    ''' </summary>
    Public Shared Function IsExist_ImportTemplateMapping(sCode As String, typConnection As clsConnectionVars, Optional lExceptID As Long = 0) As Boolean
        '  Function IsExist_ImportTemplateMapping:
        '    DESCRIPTION:   This function checks if the ImportTemplateMapping with SourceName=
        '                   sCode already exists.
        '    PARAMETERS:    sCode - source name to check
        '                   typConnection - connection variables
        '                   lExceptID - check for existance excluding this ID
        '    RETURNS:       True - ImportTemplateMapping is Exist
        '                   False - ImportTemplateMapping isn't Exist

        Dim bolReturnValue As Boolean = False
        Dim enmReturnValue As TrueFalseErrorType
        Dim strSQLStatement As String
        Dim datDataset As DataSet

        Try
            'create the sql statement
            strSQLStatement = GetSQL_ImportTemplateMapping(typConnection, " WHERE [SourceName] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            datDataset = typConnection.dbcConnector.GetDataSet(strSQLStatement)

            enmReturnValue = typConnection.dbcConnector.DatasetIsEmpty(datDataset)
            ' A non-empty result, Type1, means a clash and returns True. Type2 returns False. An
            ' error is reported and also returns False, so a failed query looks the same as "not
            ' found" to the caller.
            Select Case enmReturnValue
                Case TrueFalseErrorType.TypeError
                    'error executing the sql statement
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.Type1
                    Return True
                Case TrueFalseErrorType.Type2
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolReturnValue
    End Function

    ''' <summary>
    ''' The parameter is a template ID, not a mapping ID, so all mappings of that template are
    ''' removed. ExecSQL runs outside any transaction here, and failures are only reported, not
    ''' returned.
    ''' </summary>
    Public Shared Sub DeleteImportTemplateMapping(lImportTemplateID As Long, typConnection As clsConnectionVars)
        Dim strSQL As String

        Try
            strSQL = GetSQL_Delete_AllImportTemplateMapping(lImportTemplateID, typConnection)
            If Not typConnection.dbcConnector.ExecSQL(strSQL) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region


End Class
