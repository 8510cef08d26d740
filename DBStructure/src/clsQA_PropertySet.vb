' Loads, validates, saves and looks up QA_PropertySet records through the connection's database
' connector, and reports failures through the connection's error handler instead of throwing. The
' GetSQL_ functions build statements as concatenated text. Insert and Update run that text in one
' transaction together with saving the set's lines through clsQA_PropertySetLine, and commit only
' if both steps succeed. Reading goes from GetQA_PropertySet to GetSQL_QA_PropertySet to
' Populate_QA_PropertySet, and then loads the lines into the same object. GetDetails implements
' the iGetDetails lookup, resolving one record by ID or by active Code.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsQA_PropertySet
    Implements iGetDetails

#Region "Population"
    ''' <summary>
    ''' Copies row iRow (the first row by default) of the dataset's first table into a new object.
    ''' If the dataset is empty or invalid, a default instance is returned, so the return value
    ''' alone does not show whether anything was read. A conversion exception is reported and the
    ''' partly filled object is still returned.
    ''' </summary>
    Public Shared Function Populate_QA_PropertySet(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_QA_PropertySet
        Dim typQA_PropertySet As New cls_QA_PropertySet

        Try

            ' DatasetIsEmpty is three-valued, and only False (rows present) leads to copying. True
            ' (empty) matches no case and falls through to the return.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Invalid
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False

                    With dtsDataset.Tables(0).Rows(iRow)
                        typQA_PropertySet.ID = CLng(.Item("ID"))
                        typQA_PropertySet.Code = .Item("Code").ToString
                        typQA_PropertySet.Description = .Item("Description").ToString
                        typQA_PropertySet.LastUserID = CLng(.Item("LastUserID"))
                        ' LastUpdated and EnteredDate may be DBNull, in which case the property
                        ' keeps its default value. The ID columns have no such check.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typQA_PropertySet.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        typQA_PropertySet.EnteredByID = CLng(.Item("EnteredByID"))
                        If Not IsDBNull(.Item("EnteredDate")) Then
                            typQA_PropertySet.EnteredDate = CDate(.Item("EnteredDate"))
                        End If
                        ' Active is stored as an integer and converted to YesNoType through CInt.
                        typQA_PropertySet.Active = CType(CInt(.Item("Active")), YesNoType)
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typQA_PropertySet
    End Function
#End Region

#Region "Save"
    ''' <summary>
    ''' Order of steps: build the SQL, begin a transaction, execute the update, save the lines,
    ''' commit. The first step that returns False stops the later ones and triggers a rollback.
    ''' </summary>
    Public Shared Function UpdateQA_PropertySet(ByVal typQA_PropertySet As cls_QA_PropertySet, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Dim SQL As String

        Try
            SQL = ""
            SQL = GetSQL_Update_QA_PropertySet(typQA_PropertySet, typConnection)

            ' If the transaction cannot start, the function returns False without calling the
            ' error handler.
            If Not typConnection.dbcConnector.BeginTransaction() Then Return False
            bReturn = typConnection.dbcConnector.ExecSQL(SQL)

            ' The lines are saved inside the same transaction, so the header row and its lines are
            ' committed or rolled back together.
            If bReturn Then bReturn = clsQA_PropertySetLine.SavePropertySetLines(typQA_PropertySet, typConnection)

            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()

            ' This covers a failed update, a failed line save and a failed commit alike, and
            ' reports the connector's last error.
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' An exception also rolls back, whichever step raised it.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Works like UpdateQA_PropertySet, except that the new row's identity is written into the
    ''' object's ID before the lines are saved, so the lines can be linked to the new header.
    ''' </summary>
    Public Shared Function InsertQA_PropertySet(ByVal typQA_PropertySet As cls_QA_PropertySet, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Dim SQL As String
        Dim ID As Long

        Try
            SQL = ""
            SQL = GetSQL_Insert_QA_PropertySet(typQA_PropertySet, typConnection)

            If Not typConnection.dbcConnector.BeginTransaction() Then Return False
            bReturn = typConnection.dbcConnector.ExecSQL(SQL)
            ' Identity is read and assigned before bReturn is checked. The object's ID is
            ' therefore overwritten even when the insert or a later step fails and is rolled back.
            ID = typConnection.dbcConnector.Identity()

            typQA_PropertySet.ID = ID
            If bReturn Then bReturn = clsQA_PropertySetLine.SavePropertySetLines(typQA_PropertySet, typConnection)

            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()

            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
#End Region

#Region "Validate"
    ''' <summary>
    ''' Returns True when a row other than lExceptID already uses sCode. When editing, pass the
    ''' record's own ID so that its current Code does not count as a duplicate. Query errors also
    ''' end in False, the same result as "not found".
    ''' </summary>
    Public Shared Function IsExist_QA_PropertySet(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim SQL As String

        Try
            SQL = ""
            SQL = "SELECT TOP 1 ID FROM QA_PropertySet WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            SQL = SQL & " AND ID <> " & lExceptID

            With typConnection
                ' The result is inverted: False (rows found) means the code exists, and True
                ' (empty) means it is free. Invalid is reported and then falls through to Return
                ' False.
                Select Case .dbcConnector.DatasetIsEmpty(.dbcConnector.GetDataSet(SQL))
                    Case TrueFalseErrorType.Invalid
                        .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.False
                        Return True
                    Case TrueFalseErrorType.True
                        Return False
                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
#End Region

#Region "SQL"
    ''' <summary>
    ''' Code and Description are required, and an empty value is reported and returns an empty
    ''' string. If an exception occurs, the returned text is an EXEC LogCriticalError call carrying
    ''' this method's name, so the caller executes that instead of an insert.
    ''' </summary>
    Public Shared Function GetSQL_Insert_QA_PropertySet(ByVal typQA_PropertySet As cls_QA_PropertySet, ByVal typConnection As IConnectionVars) As String
        Dim SQL As String = ""

        Try
            With typQA_PropertySet
                If ((.Code = "")) Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return SQL
                End If
                If ((.Description = "")) Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return SQL
                End If

                ' The column list and the VALUES list match by position, so a column added to one
                ' list must be added at the same place in the other.
                SQL = " INSERT INTO [" & "QA_PropertySet" & "] "
                SQL = SQL & " ( "
                SQL = SQL & "  [" & "Code" & "] "        'string
                SQL = SQL & ", [" & "Description" & "] "        'string
                SQL = SQL & ", [" & "LastUserID" & "] " 'long 
                SQL = SQL & ", [" & "LastUpdated" & "] " 'Date
                SQL = SQL & ", [" & "EnteredByID" & "] "        'DW_Owner
                SQL = SQL & ", [" & "EnteredDate" & "] "        'DW_EnteredDate
                SQL = SQL & ", [" & "Active" & "] "        'YesNoType
                SQL = SQL & " ) "
                SQL = SQL & " VALUES "
                SQL = SQL & " ( "
                SQL = SQL & "  " & typConnection.dbcConnector.Str2SQL(.Code)        'string
                SQL = SQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)        'string
                ' Numeric fields are concatenated directly, and CInt(.Active) writes the enum's
                ' integer value, for example 1 for an active set.
                SQL = SQL & ", " & .LastUserID 'long 
                ' LastUpdated comes from the server clock through getdate(), not from the object,
                ' while EnteredDate below is taken from the object through Date2SQL.
                SQL = SQL & ", " & "getdate() " 'Date
                SQL = SQL & ", " & .EnteredByID        'DW_Owner
                SQL = SQL & ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)        'DW_EnteredDate
                SQL = SQL & ", " & CInt(.Active)        'YesNoType
                SQL = SQL & " ) "
            End With 'typQA_PropertySet

        Catch ex As Exception
            SQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return SQL
    End Function

    ''' <summary>
    ''' Uses the same Code and Description checks and the same fallback on exceptions as the insert
    ''' builder. Every column is rewritten from the object, including EnteredByID and EnteredDate,
    ''' so the object must still hold the loaded values or they will be overwritten.
    ''' </summary>
    Public Shared Function GetSQL_Update_QA_PropertySet(ByVal typQA_PropertySet As cls_QA_PropertySet, ByVal typConnection As IConnectionVars) As String
        Dim SQL As String = ""

        Try

            With typQA_PropertySet
                If ((.Code = "")) Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return SQL
                End If
                If ((.Description = "")) Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return SQL
                End If

                SQL = " UPDATE [" & "QA_PropertySet" & "] "
                SQL = SQL & " SET "
                SQL = SQL & "  [" & "Code" & "] = " & typConnection.dbcConnector.Str2SQL(.Code)         'string
                SQL = SQL & ", [" & "Description" & "] = " & typConnection.dbcConnector.Str2SQL(.Description)         'string
                SQL = SQL & ", [" & "LastUserID" & "] = " & .LastUserID         'long
                SQL = SQL & ", [" & "LastUpdated" & "] = " & "getdate() "         'Date
                SQL = SQL & ", [" & "EnteredByID" & "] = " & .EnteredByID         'DW_Owner
                SQL = SQL & ", [" & "EnteredDate" & "] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)         'DW_EnteredDate
                SQL = SQL & ", [" & "Active" & "] = " & CInt(.Active)         'YesNoType
                ' Only the row whose ID equals the object's ID is targeted.
                SQL = SQL & " WHERE "
                SQL = SQL & " [" & "ID" & "] "
                SQL = SQL & " = "
                SQL = SQL & .ID        'long
            End With 'typQA_PropertySet

        Catch ex As Exception
            SQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return SQL
    End Function

    ''' <summary>
    ''' Targets only the header row by ID. Nothing in this method touches the set's lines.
    ''' </summary>
    Public Shared Function GetSQL_Delete_QA_PropertySet(ByVal typQA_PropertySet As cls_QA_PropertySet, ByVal typConnection As IConnectionVars) As String
        Dim SQL As String = ""

        Try
            SQL = " DELETE [" & "QA_PropertySet" & "] "
            SQL = SQL & " WHERE "
            SQL = SQL & " [" & "ID" & "] = " & typQA_PropertySet.ID

        Catch ex As Exception
            SQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return SQL
    End Function

    ''' <summary>
    ''' Returns the base SELECT whose column names Populate_QA_PropertySet reads by name. Any column
    ''' added here needs matching handling there.
    ''' </summary>
    Public Shared Function GetSQL_QA_PropertySet(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim SQL As String = ""

        Try
            SQL = " SELECT "
            SQL = SQL & "  [" & "ID" & "] "        'long
            SQL = SQL & ", [" & "Code" & "] "        'string
            SQL = SQL & ", [" & "Description" & "] "        'string
            SQL = SQL & ", [" & "LastUserID" & "] "        'long
            SQL = SQL & ", [" & "LastUpdated" & "] "        'Date
            SQL = SQL & ", [" & "EnteredByID" & "] "        'DW_Owner
            SQL = SQL & ", [" & "EnteredDate" & "] "        'DW_EnteredDate
            SQL = SQL & ", [" & "Active" & "] "        'YesNoType
            SQL = SQL & " FROM [" & "QA_PropertySet" & "] "
            ' sCondition is appended verbatim, so it must begin with a space and its own keyword,
            ' for example " WHERE [ID] = 5". An empty condition selects every row.
            SQL = SQL & sCondition

        Catch ex As Exception
            SQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return SQL
    End Function
#End Region

#Region "Get"
    ''' <summary>
    ''' Turns an ID such as 42 into the clause " WHERE [ID] = 42" and delegates to the overload that
    ''' takes a clause.
    ''' </summary>
    Public Shared Function GetQA_PropertySet(ByVal lQA_PropertySetID As Long, ByVal typConnection As IConnectionVars) As cls_QA_PropertySet
        Dim typQA_PropertySet As New cls_QA_PropertySet

        Try
            typQA_PropertySet = GetQA_PropertySet(" WHERE [" & "ID" & "] = " & lQA_PropertySetID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typQA_PropertySet
    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause, copies only the first returned row, then loads the
    ''' set's lines into that object. If the clause matches several rows, the rest are ignored.
    ''' </summary>
    Public Shared Function GetQA_PropertySet(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_QA_PropertySet
        Dim typQA_PropertySet As New cls_QA_PropertySet

        Try
            Dim csetQA_PropertySet As New clsQA_PropertySetLine
            Dim SQL As String = ""
            SQL = GetSQL_QA_PropertySet(typConnection, sSearchClause)
            ' When nothing matches, Populate returns a default object, and LoadPropertySetLines
            ' still runs for it.
            typQA_PropertySet = Populate_QA_PropertySet(typConnection.dbcConnector.GetDataSet(SQL), typConnection)
            clsQA_PropertySetLine.LoadPropertySetLines(typQA_PropertySet, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typQA_PropertySet
    End Function
#End Region

#Region "GetDetails"
    ''' <summary>
    ''' The ByRef arguments act as both input and output. On success, lID, sCode and sDescription
    ''' are overwritten with the stored values and True is returned. Any failure returns False and
    ''' leaves them unchanged. Queries go through chlHandler.DatabaseObject rather than an
    ''' IConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long,
                               ByRef sCode As String,
                               ByRef sDescription As String,
                               ByVal sSearch1 As String,
                               ByVal sSearch2 As String,
                               ByVal eSearch As eSearchField,
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try

            Dim SQL As String
            Dim dtset As DataSet

            SQL = ""
            ' TOP 2 is enough to detect an ambiguous match, because a second row means the search
            ' is not unique.
            SQL = SQL & " SELECT TOP 2"
            SQL = SQL & "  QA_PS.[ID] "
            SQL = SQL & ", QA_PS.[Code] "
            SQL = SQL & ", QA_PS.[Description] "
            SQL = SQL & " FROM [" & "QA_PropertySet" & "] QA_PS "

            ' An ID search does not filter on Active, so inactive sets can still be resolved by
            ' ID. A Code search only matches rows where Active = 1.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                SQL = SQL & " WHERE QA_PS.[ID] = " & lID

            Else
                SQL = SQL & " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        SQL = SQL & " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    ' Search fields other than ID and Code are not supported, so the method
                    ' returns False without running a query.
                    Case Else
                        Return False
                End Select
                SQL = SQL & " AND Active = " & 1
            End If

            dtset = chlHandler.DatabaseObject.GetDataSet(SQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtset)
                Case TrueFalseErrorType.Invalid
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, vbCritical)
                    Return False

                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.False
                    ' Two rows means the search matched more than one set, so the method returns
                    ' False.
                    If dtset.Tables(0).Rows.Count > 1 Then Return False

                    ' For example, a Code search for a value matching one active row with ID 7
                    ' sets lID to 7 and refreshes sCode and sDescription from that row.
                    sCode = dtset.Tables(0).Rows(0).Item("Code").ToString
                    sDescription = dtset.Tables(0).Rows(0).Item("Description").ToString
                    lID = CLng(dtset.Tables(0).Rows(0).Item("ID"))

                    Return True

            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return False
    End Function
#End Region

End Class
