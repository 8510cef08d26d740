' Reads, saves and looks up question set records in the TMS_QuestionSet table, converting between
' database rows and cls_TMS_QuestionSet objects by building SQL text. Reads run
' GetSQL_TMS_QuestionSet, then the connector's GetDataSet, then Populate_TMS_QuestionSet. Inserts
' and updates build the header SQL first, then open a transaction, run the header statement,
' rewrite the set's lines through clsQuestionSetLine.SaveQuestionSetLines, and commit or roll back
' as one unit. Errors are not rethrown: they go to the connection's Err_Handler, and callers get a
' default object, False, or a logging statement in place of the SQL.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports AdvancedTextBox
Imports LANTAVIA.InterfacesWin
Imports CentralHandlerLibrary
Public Class clsQuestionSet
    Implements iGetDetails
#Region " General Methods "
    
    ''' <summary>
    '''   Populates a cls_TMS_QuestionSet object from TMS_QuestionSet table
    ''' </summary>
    ''' <param name="dtsDataset">Dataset containing search results</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <param name="lRow">Row number to return</param>
    ''' <returns>cls_TMS_QuestionSet object</returns>
    ''' <remarks></remarks>
    Public Shared Function Populate_TMS_QuestionSet(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_QuestionSet
        ' Created up front so that an empty result, an error or an exception still returns a
        ' usable object with default values instead of Nothing.
        Dim typTMS_QuestionSet As New cls_TMS_QuestionSet

        Try
            ' DatasetIsEmpty is tri-state. True (no rows) falls through with nothing reported, so
            ' a missing record shows up only as a default object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    ' lRow is narrowed to Integer for the row index. A row number past the end
                    ' throws, which the Catch reports, and the default object is returned.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typTMS_QuestionSet.ID = CLng(.Item("ID"))
                        typTMS_QuestionSet.Code = .Item("Code").ToString
                        typTMS_QuestionSet.Description = .Item("Description").ToString
                        typTMS_QuestionSet.EnteredByID = CLng(.Item("EnteredByID"))
                        ' Only the two date columns are checked for DBNull. A null in any other
                        ' column makes its conversion throw, and the object comes back only partly
                        ' filled.
                        If (Not IsDBNull(.Item("EnteredDate"))) Then typTMS_QuestionSet.EnteredDate = CDate(.Item("EnteredDate"))
                        typTMS_QuestionSet.LastUpdatedByID = CLng(.Item("LastUpdatedByID"))
                        If (Not IsDBNull(.Item("LastUpdated"))) Then typTMS_QuestionSet.LastUpdated = CDate(.Item("LastUpdated"))
                        ' Active is stored as an integer and cast back to the YesNoType enum.
                        typTMS_QuestionSet.Active = CType(CInt(.Item("Active")), YesNoType)
                        typTMS_QuestionSet.QuestionSetID = CLng(.Item("QuestionSetID"))
                    End With
                ' The connector holds the last error, so it is fetched from there rather than from
                ' an exception.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_QuestionSet

    End Function
#End Region

#Region "Update Sub"
    ''' <summary>
    '''   Update an existing TMS_QuestionSet record
    ''' </summary>
    ''' <param name="typTMS_QuestionSet">cls_TMS_QuestionSet</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateTMS_QuestionSet(ByVal typTMS_QuestionSet As cls_TMS_QuestionSet, ByVal typConnection As IConnectionVars) As Boolean
        ' Stays False unless every step succeeds. Any step that fails sets it to False, which
        ' drives the rollback below.
        Dim blnRet As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The SQL is built before the transaction opens, so a build failure never leaves a
            ' transaction open.
            sSQL = GetSQL_Update_TMS_QuestionSet(typTMS_QuestionSet, typConnection)
            ' If the transaction cannot start, the method returns at once with no rollback and no
            ' error report.
            If typConnection.dbcConnector.BeginTransaction = False Then Return False
            blnRet = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnRet = True Then
                ' Runs inside the same open transaction, so lines and header commit or roll back
                ' together.
                blnRet = clsQuestionSetLine.SaveQuestionSetLines(typTMS_QuestionSet, typConnection)
            End If

            If blnRet = True Then
                blnRet = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Covers a failed header statement, a failed line save and a failed commit alike. All
            ' three roll back and report the connector's last error.
            If blnRet = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As system.Exception
            ' An exception after BeginTransaction must still undo the partial work.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnRet
    End Function
#End Region

#Region "Add Sub"
    ''' <summary>
    '''   Insert a new TMS_QuestionSet record
    ''' </summary>
    ''' <param name="typTMS_QuestionSet">cls_TMS_QuestionSet</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function InsertTMS_QuestionSet(ByVal typTMS_QuestionSet As cls_TMS_QuestionSet, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnRet As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_QuestionSet(typTMS_QuestionSet, typConnection)
            ' The same transaction pattern as UpdateTMS_QuestionSet, with one extra step to read
            ' the new identity.
            If typConnection.dbcConnector.BeginTransaction = False Then Return False
            blnRet = typConnection.dbcConnector.ExecTransaction(sSQL)
            If blnRet = True Then
                ' The new identity must be read right after the insert and before the line save,
                ' because SaveQuestionSetLines stamps every line with this ID.
                typTMS_QuestionSet.ID = typConnection.dbcConnector.Identity()
                blnRet = clsQuestionSetLine.SaveQuestionSetLines(typTMS_QuestionSet, typConnection)
            End If

            If blnRet = True Then
                blnRet = typConnection.dbcConnector.CommitTransaction()
            End If

            If blnRet = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnRet
    End Function

#End Region

#Region "Get SQL Update Sub"
    ''' <summary>
    '''   Return the SQL to insert a record
    ''' </summary>
    ''' <param name="typTMS_QuestionSet">cls_TMS_QuestionSet</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Insert_TMS_QuestionSet(ByVal typTMS_QuestionSet As cls_TMS_QuestionSet, ByVal typConnection As IConnectionVars) As String
        ' The builders return SQL text and do not execute it. On an exception they return an EXEC
        ' LogCriticalError statement naming the method, so the caller runs that statement instead
        ' of a broken one.
        Dim sRet As String = ""

        Try
            With typTMS_QuestionSet
                sRet = " INSERT INTO [TMS_QuestionSet] "
                sRet += " ( "
                sRet += "  [Code] "
                sRet += ", [Description] "
                sRet += ", [EnteredByID] "
                sRet += ", [EnteredDate] "
                sRet += ", [LastUpdatedByID] "
                sRet += ", [LastUpdated] "
                sRet += ", [Active] "
                sRet += ", [QuestionSetID] "
                sRet += " ) "
                sRet += " VALUES "
                sRet += " ( "
                ' Str2SQL is used for the string columns. Numeric values are concatenated as their
                ' text.
                sRet += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sRet += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sRet += ", " & .EnteredByID
                ' Both timestamps come from the server clock through GetDate(), so the object's
                ' EnteredDate and LastUpdated are ignored on insert.
                sRet += ", GetDate() "
                sRet += ", " & .LastUpdatedByID
                sRet += ", getdate() "
                ' The enum is concatenated as its numeric value, which matches how
                ' Populate_TMS_QuestionSet reads it back with CInt.
                sRet += ", " & .Active
                sRet += ", " & .QuestionSetID
                sRet += " ) "
            End With
        Catch ex As Exception
            ' The statement built so far is discarded and replaced by the logging call.
            sRet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRet
    End Function
    ''' <summary>
    '''   Return the SQL to update a record
    ''' </summary>
    ''' <param name="typTMS_QuestionSet">cls_TMS_QuestionSet</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Update_TMS_QuestionSet(ByVal typTMS_QuestionSet As cls_TMS_QuestionSet, ByVal typConnection As IConnectionVars) As String
        ' EnteredByID and EnteredDate are left out of the SET list, so the record's creation
        ' details survive an update. LastUpdated is reset to the server time.
        Dim sRet As String = ""

        Try
            With typTMS_QuestionSet
                sRet = " UPDATE [TMS_QuestionSet] "
                sRet += " SET "
                sRet += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sRet += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sRet += ", [LastUpdatedByID] = " & .LastUpdatedByID
                sRet += ", [LastUpdated] = getdate() "
                sRet += ", [Active] = " & .Active
                sRet += ", [QuestionSetID] = " & .QuestionSetID
                sRet += " WHERE "
                sRet += " [ID] "
                sRet += " = "
                ' The update targets the object's ID. A default object with an unset ID matches
                ' whatever row has that ID value, or none.
                sRet &= .ID
            End With
        Catch ex As Exception
            sRet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRet
    End Function
#End Region

#Region "Get SQL Delete Sub"
    ''' <summary>
    '''   Return the SQL to delete the record
    ''' </summary>
    ''' <param name="typTMS_QuestionSet">cls_TMS_QuestionSet</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Delete_TMS_QuestionSet(ByVal typTMS_QuestionSet As cls_TMS_QuestionSet, ByVal typConnection As IConnectionVars) As String
        ' Deletes only the header row. Its lines in TMS_QuestionSetLine are not touched by this
        ' statement.
        Dim sRet As String = ""

        Try
            sRet = " DELETE [TMS_QuestionSet] "
            sRet += " WHERE "
            sRet += " [ID] " & " = " & typTMS_QuestionSet.ID
        Catch ex As Exception
            sRet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRet
    End Function

#End Region


#Region "Get SQL Select Sub"
    ''' <summary>
    '''   Return the SQL to select a record
    ''' </summary>
    ''' <param name="sCondition">String</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_TMS_QuestionSet(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        ' sCondition is appended verbatim and must supply its own leading space and keyword, for
        ' example " WHERE [ID] = 42". An empty string selects every row.
        Dim sRet As String = ""

        Try
            sRet = " SELECT "
            sRet += "  [ID] "
            sRet += ", [Code] "
            sRet += ", [Description] "
            sRet += ", [EnteredByID] "
            sRet += ", [EnteredDate] "
            sRet += ", [LastUpdatedByID] "
            sRet += ", [LastUpdated] "
            sRet += ", [Active] "
            sRet += ", [QuestionSetID] "
            sRet += " FROM [TMS_QuestionSet] "
            sRet += sCondition

        Catch ex As Exception
            sRet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRet
    End Function
#End Region

#Region "Get Object Sub"
    ''' <summary>
    '''   Returns an existing record by its ID
    ''' </summary>
    ''' <param name="lTMS_QuestionSetID">Long</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>cls_TMS_QuestionSet object</returns>
    ''' <remarks></remarks>
    Public Shared Function GetTMS_QuestionSet(ByVal lTMS_QuestionSetID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_QuestionSet
        ' The Long overload turns an ID into a WHERE clause. For example, 42 becomes " WHERE [ID]
        ' = 42", which is passed to the String overload.
        Dim typTMS_QuestionSet As New cls_TMS_QuestionSet

        Try
            typTMS_QuestionSet = GetTMS_QuestionSet(" WHERE [ID] = " & lTMS_QuestionSetID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_QuestionSet
    End Function

    ''' <summary>
    '''   Analyzes sSearchClause and returns an existing record
    ''' </summary>
    ''' <param name="sSearchClause">String</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>cls_TMS_QuestionSet object</returns>
    ''' <remarks></remarks>
    Public Shared Function GetTMS_QuestionSet(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_QuestionSet
        ' Only the first row (index 0) of the result is used. A clause that matches several rows
        ' silently returns the first one the database gives back.
        Dim typTMS_QuestionSet As New cls_TMS_QuestionSet

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_QuestionSet(sSearchClause, typConnection)
            typTMS_QuestionSet = Populate_TMS_QuestionSet(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_QuestionSet
    End Function
#End Region

#Region "Is Exist Function"
    ''' <summary>
    '''   Checks if the code exists in the database, except for the record [ExceptID]
    ''' </summary>
    ''' <param name="sCode">code</param>
    ''' <param name="lExceptID">ID</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function IsExist_TMS_QuestionSet(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As IConnectionVars) As Boolean

        ' Checks whether a code is already taken, ignoring the record being edited. For example,
        ' code "A1" with lExceptID 7 finds any other row with code A1. TOP 1 is enough because
        ' only existence matters.
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT TOP 1 ID FROM TMS_QuestionSet WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            sSQL = sSQL & " AND ID <> " & lExceptID

            Dim snapExample As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(snapExample)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' A non-empty result means another record already uses the code.
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached after an error or an exception. The method then reports True, so callers treat a
        ' failed check as if the code already exists.
        Return True

    End Function
#End Region

#Region "IGetDetails"
    ''' <summary>
    ''' Lookup used through iGetDetails. It works through chlHandler.DatabaseObject rather than a
    ''' connection object. lID, sCode and sDescription are both input and output, and they are
    ''' overwritten only on a unique match.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""
            ' TOP 2 is enough to tell a unique match from an ambiguous one without reading every
            ' row.
            sSQL = sSQL & " SELECT TOP 2"
            sSQL = sSQL & "  [TMS_QuestionSet].[ID] "
            sSQL = sSQL & ", [TMS_QuestionSet].[Code] "
            sSQL = sSQL & ", [TMS_QuestionSet].[Description] "
            sSQL = sSQL & " FROM [TMS_QuestionSet] "

            Dim prsExample As DataSet
            If eSearch = eSearchField.id Then
                ' A search by ID does not filter on Active, so inactive sets can still be found by
                ' their ID.
                sSQL = sSQL & " WHERE [TMS_QuestionSet].[ID] = " & lID
            Else    'search on code
                sSQL = sSQL & " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL = sSQL & " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select
                ' A search by code returns only active sets.
                sSQL = sSQL & " AND Active = " & YesNoType.Yes
            End If


            prsExample = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(prsExample)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows mean the code is ambiguous, so the lookup fails and the ByRef
                    ' values are left unchanged.
                    If prsExample.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    With prsExample.Tables(0).Rows(0)
                        sCode = .Item("Code").ToString
                        sDescription = .Item("Description").ToString
                        lID = CLng(.Item("ID"))
                    End With
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception.
        Return False
    End Function
#End Region
End Class
