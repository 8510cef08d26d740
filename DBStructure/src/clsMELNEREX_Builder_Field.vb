''' <summary>
''' Shared data-access helpers for the MELNEREX_Builder_Field table. Each method reports its own errors
''' through typConnection.chlHandler and returns a fallback value instead of throwing, so callers
''' must check what comes back.
''' </summary>
Public Class clsMELNEREX_Builder_Field

#Region "Population"

    ''' <summary>
    ''' Builds one cls_MELNEREX_Builder_Field per row of the first table in dtsDataset and returns
    ''' them in row order. The list always comes back, never Nothing. If an exception is thrown on
    ''' any row, the loop stops there, and rows already added stay in the returned list.
    ''' </summary>
    Public Shared Function Populate_MELNEREX_Builder_FieldList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_MELNEREX_Builder_Field)
        Dim lMELNEREX_Builder_FieldList As New List(Of cls_MELNEREX_Builder_Field)
        Try
            ' DatasetIsEmpty gives three outcomes. Only False fills the list, and only Error
            ' reports. A True (empty) result falls through with no report and leaves the list
            ' empty.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    'dataset contains records
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        'create a new instance of cls_MELNEREX_Builder_Field
                        Dim typMELNEREX_Builder_Field As New cls_MELNEREX_Builder_Field
                        With typMELNEREX_Builder_Field
                            ' ID, the two parent IDs, AdvancedSearchType, FieldOrder, SortOrder,
                            ' Width and SqlDataType are assigned from the raw cell value with no
                            ' DBNull handling. A failed conversion on one of them ends up in the
                            ' Catch below.
                            .ID = dtrRow.Item("ID")
                            .MELNEREXBuilderViewID = dtrRow.Item("MELNEREXBuilderViewID")
                            .MELNEREXBuilderID = dtrRow.Item("MELNEREXBuilderID")
                            ' ToString turns a DBNull cell into an empty string, so the text
                            ' properties never receive DBNull.
                            .Name = dtrRow.Item("Name").ToString
                            .FieldAlias = dtrRow.Item("FieldAlias").ToString
                            ' Val converts the cell to a Double and Math.Abs drops the sign. A
                            ' stored "-1" therefore arrives as 1, and "0" stays 0. The same
                            ' pattern is used for every flag-like column below.
                            .IncludeInSearch = Math.Abs(Val(dtrRow.Item("IncludeInSearch")))
                            .AdvancedSearchType = dtrRow.Item("AdvancedSearchType")
                            .TotalPerPage = Math.Abs(Val(dtrRow.Item("TotalPerPage")))
                            .DefaultSearch = Math.Abs(Val(dtrRow.Item("DefaultSearch")))
                            .SupressInReport = Math.Abs(Val(dtrRow.Item("SupressInReport")))
                            .FieldOrder = dtrRow.Item("FieldOrder")
                            .SortBy = Math.Abs(Val(dtrRow.Item("SortBy")))
                            .SortAscending = Math.Abs(Val(dtrRow.Item("SortAscending")))
                            .SortOrder = dtrRow.Item("SortOrder")
                            .Width = dtrRow.Item("Width")
                            .SqlDataType = dtrRow.Item("SqlDataType")
                            .IsVirtual = Math.Abs(Val(dtrRow.Item("IsVirtual")))
                            .VirtualString = dtrRow.Item("VirtualString").ToString
                            .DisplayFormat = dtrRow.Item("DisplayFormat").ToString
                            .TotalFunction = dtrRow.Item("TotalFunction").ToString
                        End With
                        'add it to the list
                        lMELNEREX_Builder_FieldList.Add(typMELNEREX_Builder_Field)
                    Next
                ' In the Error case, the connector holds the exception. GetErrorException
                ' retrieves it so the handler reports the real cause rather than a generic
                ' message.
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            ' Reporting replaces throwing. The caller only sees a shorter or empty list, with no
            ' exception.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Callers such as GetMELNEREX_Builder_Field and GetMELNEREX_Builder_FieldList rely on
        ' Count rather than a null check.
        Return lMELNEREX_Builder_FieldList
    End Function

    ''' <summary>
    ''' Reads one row, chosen by its zero-based index lRow, which defaults to the first row. When
    ''' the dataset is empty or in error, the returned object is a new cls_MELNEREX_Builder_Field with
    ''' nothing assigned.
    ''' </summary>
    Public Shared Function Populate_MELNEREX_Builder_Field(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As cls_MELNEREX_Builder_Field
        ' The object is created before the Try, so the method always returns an instance, even
        ' when reading fails.
        Dim typMELNEREX_Builder_Field As New cls_MELNEREX_Builder_Field
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' The row is taken with Rows.Item(lRow). An lRow beyond the last row throws before
                ' any property is set. An exception partway through the With block leaves the
                ' earlier properties assigned and the later ones untouched.
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    'dataset contains good record
                    Dim dtrRow As DataRow = dtsDataset.Tables(0).Rows.Item(lRow)
                    With typMELNEREX_Builder_Field
                        .ID = dtrRow.Item("ID")
                        .MELNEREXBuilderViewID = dtrRow.Item("MELNEREXBuilderViewID")
                        .MELNEREXBuilderID = dtrRow.Item("MELNEREXBuilderID")
                        .Name = dtrRow.Item("Name").ToString
                        .FieldAlias = dtrRow.Item("FieldAlias").ToString
                        .IncludeInSearch = Math.Abs(Val(dtrRow.Item("IncludeInSearch")))
                        .AdvancedSearchType = dtrRow.Item("AdvancedSearchType")
                        .TotalPerPage = Math.Abs(Val(dtrRow.Item("TotalPerPage")))
                        .DefaultSearch = Math.Abs(Val(dtrRow.Item("DefaultSearch")))
                        .SupressInReport = Math.Abs(Val(dtrRow.Item("SupressInReport")))
                        .FieldOrder = dtrRow.Item("FieldOrder")
                        .SortBy = Math.Abs(Val(dtrRow.Item("SortBy")))
                        .SortAscending = Math.Abs(Val(dtrRow.Item("SortAscending")))
                        .SortOrder = dtrRow.Item("SortOrder")
                        .Width = dtrRow.Item("Width")
                        .SqlDataType = dtrRow.Item("SqlDataType")
                        .IsVirtual = Math.Abs(Val(dtrRow.Item("IsVirtual")))
                        .VirtualString = dtrRow.Item("VirtualString").ToString
                        .DisplayFormat = dtrRow.Item("DisplayFormat").ToString
                        .TotalFunction = dtrRow.Item("TotalFunction").ToString
                    End With
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMELNEREX_Builder_Field
    End Function

#End Region

#Region "Change"

    ''' <summary>
    ''' Builds the UPDATE text and runs it as one transaction. The Boolean returned is the
    ''' connector's execution result, or False if anything throws.
    ''' </summary>
    Public Shared Function UpdateMELNEREX_Builder_Field(ByVal typMELNEREX_Builder_Field As cls_MELNEREX_Builder_Field, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bUpdateResult As Boolean = False
        Try
            ' If Name or FieldAlias is empty, the builder reports that itself and returns an empty
            ' string. That empty string is still passed on to ExecTransaction.
            Dim sSql As String = GetSQL_Update_MELNEREX_Builder_Field(typMELNEREX_Builder_Field, typConnection)
            bUpdateResult = typConnection.dbcConnector.ExecTransaction(sSql)
            ' A failed execution is reported with the connector's stored exception, then False is
            ' returned.
            If Not bUpdateResult Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bUpdateResult
    End Function

    ''' <summary>
    ''' Builds the INSERT text and executes it. On success it writes the connector's Identity into
    ''' the ID of the object passed in. That way the caller's instance carries its database key
    ''' afterwards, and a later Save updates it instead of inserting again.
    ''' </summary>
    Public Shared Function InsertMELNEREX_Builder_Field(ByVal typMELNEREX_Builder_Field As cls_MELNEREX_Builder_Field, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bInsertResult As Boolean = False
        Try
            Dim sSql As String = ""
            'first get the insert SQL string
            sSql = GetSQL_Insert_MELNEREX_Builder_Field(typMELNEREX_Builder_Field, typConnection)
            'then execute the query
            bInsertResult = typConnection.dbcConnector.ExecTransaction(sSql)
            'if result is successful, take the new ID through the identity
            If bInsertResult Then typMELNEREX_Builder_Field.ID = typConnection.dbcConnector.Identity
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bInsertResult
    End Function

    ''' <summary>
    ''' Decides between insert and update by asking the database whether a row with this object's ID
    ''' exists.
    ''' </summary>
    Public Shared Function SaveMELNEREX_Builder_Field(ByVal typMELNEREX_Builder_Field As cls_MELNEREX_Builder_Field, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bSave As Boolean
        ' The lookup runs a SELECT with WHERE [ID] = the object's ID. For a new object with ID 0,
        ' no row is found and a newly constructed object comes back.
        Dim typCurrentMELNEREX_Builder_Field As cls_MELNEREX_Builder_Field = GetMELNEREX_Builder_Field(typMELNEREX_Builder_Field.ID, typConnection)
        ' An ID of 0 on the fetched object is taken to mean "not stored yet". For example, a field
        ' with ID 0 is inserted and gets its identity, then saved again with that ID: the lookup
        ' now finds the row, so the second call updates it.
        If typCurrentMELNEREX_Builder_Field.ID = 0 Then bSave = InsertMELNEREX_Builder_Field(typMELNEREX_Builder_Field, typConnection) Else bSave = UpdateMELNEREX_Builder_Field(typMELNEREX_Builder_Field, typConnection)
        Return bSave
    End Function

#End Region

#Region "SQL"

#Region "Insert"

    ''' <summary>
    ''' Returns the INSERT statement text, or an empty string when validation fails. The ID column
    ''' is left out so the database assigns it, and InsertMELNEREX_Builder_Field reads it back
    ''' through Identity.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MELNEREX_Builder_Field(ByVal typMELNEREX_Builder_Field As cls_MELNEREX_Builder_Field, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSql As String = ""
        Try
            With typMELNEREX_Builder_Field
                ' Name and FieldAlias are the only required values. Each check reports its own
                ' message and returns immediately, so at most one message is raised per call.
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSql
                End If
                If .FieldAlias = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[FieldAlias] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSql
                End If
                ' The column list and the VALUES list further down must stay in the same order.
                ' MELNEREXBuilderID comes first here, ahead of MELNEREXBuilderViewID, unlike the
                ' order in which Populate reads them.
                sSql = " INSERT INTO [MELNEREX_Builder_Field] "
                sSql += " ( "
                sSql += "  [MELNEREXBuilderID] "
                sSql += ", [MELNEREXBuilderViewID] "
                sSql += ", [Name] "
                sSql += ", [FieldAlias] "
                sSql += ", [IncludeInSearch] "
                sSql += ", [AdvancedSearchType] "
                sSql += ", [TotalPerPage] "
                sSql += ", [DefaultSearch] "
                sSql += ", [SupressInReport] "
                sSql += ", [FieldOrder] "
                sSql += ", [SortBy] "
                sSql += ", [SortAscending] "
                sSql += ", [SortOrder] "
                sSql += ", [Width] "
                sSql += ", [SqlDataType] "
                sSql += ", [IsVirtual] "
                sSql += ", [VirtualString] "
                sSql += ", [DisplayFormat] "
                sSql += ", [TotalFunction] "
                sSql += " ) "
                sSql += " VALUES "
                sSql += " ( "
                ' Numeric and flag properties are joined in with & and no quoting. Their text form
                ' goes straight into the statement.
                sSql += "  " & .MELNEREXBuilderID
                sSql += ", " & .MELNEREXBuilderViewID
                ' Every text column passes through the connector's Str2SQL before being appended.
                ' Numeric columns do not.
                sSql += ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSql += ", " & typConnection.dbcConnector.Str2SQL(.FieldAlias)
                sSql += ", " & .IncludeInSearch
                sSql += ", " & .AdvancedSearchType
                sSql += ", " & .TotalPerPage
                sSql += ", " & .DefaultSearch
                sSql += ", " & .SupressInReport
                sSql += ", " & .FieldOrder
                sSql += ", " & .SortBy
                sSql += ", " & .SortAscending
                sSql += ", " & .SortOrder
                sSql += ", " & .Width
                sSql += ", " & .SqlDataType
                sSql += ", " & .IsVirtual
                sSql += ", " & typConnection.dbcConnector.Str2SQL(.VirtualString)
                sSql += ", " & typConnection.dbcConnector.Str2SQL(.DisplayFormat)
                sSql += ", " & typConnection.dbcConnector.Str2SQL(.TotalFunction)
                sSql += " ) "
            End With
        Catch ex As Exception
            ' On any exception, the statement is replaced by a call to the LogCriticalError
            ' procedure, named after this method. A caller that executes whatever comes back runs
            ' that call instead of a half-built INSERT.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Returns an UPDATE that rewrites all nineteen data columns of the row matched by ID. It uses
    ''' the same empty-name and empty-alias checks as the insert builder, and returns an empty
    ''' string when they fail.
    ''' </summary>
    Public Shared Function GetSQL_Update_MELNEREX_Builder_Field(ByVal typMELNEREX_Builder_Field As cls_MELNEREX_Builder_Field, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSql As String = ""
        Try
            With typMELNEREX_Builder_Field
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSql
                End If
                If .FieldAlias = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[FieldAlias] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSql
                End If
                ' The SET order differs from the insert (SupressInReport and TotalFunction come
                ' last). Each column still appears exactly once, so adding a column means editing
                ' both builders.
                sSql = " UPDATE [MELNEREX_Builder_Field] "
                sSql += " SET "
                sSql += " [MELNEREXBuilderID] = " & .MELNEREXBuilderID
                sSql += ", [MELNEREXBuilderViewID] = " & .MELNEREXBuilderViewID
                sSql += ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSql += ", [FieldAlias] = " & typConnection.dbcConnector.Str2SQL(.FieldAlias)
                sSql += ", [IncludeInSearch] = " & .IncludeInSearch
                sSql += ", [AdvancedSearchType] = " & .AdvancedSearchType
                sSql += ", [TotalPerPage] = " & .TotalPerPage
                sSql += ", [DefaultSearch] = " & .DefaultSearch
                sSql += ", [FieldOrder] = " & .FieldOrder
                sSql += ", [SortBy] = " & .SortBy
                sSql += ", [SortAscending] = " & .SortAscending
                sSql += ", [SortOrder] = " & .SortOrder
                sSql += ", [Width] = " & .Width
                sSql += ", [SqlDataType] = " & .SqlDataType
                sSql += ", [IsVirtual] = " & .IsVirtual
                sSql += ", [VirtualString] = " & typConnection.dbcConnector.Str2SQL(.VirtualString)
                sSql += ", [DisplayFormat] = " & typConnection.dbcConnector.Str2SQL(.DisplayFormat)
                sSql += ", [SupressInReport] = " & .SupressInReport
                sSql += ", [TotalFunction] = " & typConnection.dbcConnector.Str2SQL(.TotalFunction)
                ' The key is appended last. For ID 42 the statement ends with " WHERE  [ID]  =
                ' 42", so only that row changes, and an ID with no matching row changes nothing.
                sSql += " WHERE "
                sSql += " [ID] "
                sSql += " = "
                sSql &= .ID
            End With
        Catch ex As Exception
            ' Same fallback as the insert builder: a LogCriticalError call replaces the statement
            ' text when building fails.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Deletes the single row whose ID matches the given object. Only the ID is read; no other
    ''' property matters here.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MELNEREX_Builder_Field(ByVal typMELNEREX_Builder_Field As cls_MELNEREX_Builder_Field, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSql As String = ""
        Try
            sSql = " DELETE [MELNEREX_Builder_Field] "
            sSql += " WHERE "
            sSql += " [ID] = " & typMELNEREX_Builder_Field.ID
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' This overload takes a Long and removes every field row belonging to that builder, matched on
    ''' MELNEREXBuilderID rather than ID. Passing a Long selects this overload instead of the object
    ''' one.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MELNEREX_Builder_Field(ByVal lBuilderID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSql As String = ""
        Try
            sSql = " DELETE [MELNEREX_Builder_Field] "
            sSql += " WHERE "
            sSql += " [MELNEREXBuilderID] = " & lBuilderID
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

#End Region

#Region "Get"

    ''' <summary>
    ''' Builds the SELECT used by both Get methods. The column names listed here must match the
    ''' names Populate reads, or every row read fails.
    ''' </summary>
    Public Shared Function GetSQL_MELNEREX_Builder_Field(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSql As String = ""
        Try
            sSql = " SELECT "
            sSql += "  [ID] "
            sSql += ", [MELNEREXBuilderID] "
            sSql += ", [MELNEREXBuilderViewID] "
            sSql += ", [Name] "
            sSql += ", [FieldAlias] "
            sSql += ", [IncludeInSearch] "
            sSql += ", [AdvancedSearchType] "
            sSql += ", [TotalPerPage] "
            sSql += ", [DefaultSearch] "
            sSql += ", [SupressInReport] "
            sSql += ", [FieldOrder] "
            sSql += ", [SortBy] "
            sSql += ", [SortAscending] "
            sSql += ", [SortOrder] "
            sSql += ", [Width] "
            sSql += ", [SqlDataType] "
            sSql += ", [IsVirtual] "
            sSql += ", [VirtualString] "
            sSql += ", [DisplayFormat] "
            sSql += ", [TotalFunction] "
            sSql += " FROM [MELNEREX_Builder_Field] "
            ' sCondition is appended right after the table name with nothing inserted between. It
            ' must therefore start with a space and its own keyword, as in " WHERE [ID] = 7". An
            ' empty condition selects every row.
            sSql += sCondition
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' Looks up a single field by its ID by building the condition text and delegating to the
    ''' string overload.
    ''' </summary>
    Public Shared Function GetMELNEREX_Builder_Field(ByVal lMELNEREX_Builder_FieldID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_MELNEREX_Builder_Field
        Dim typMELNEREX_Builder_Field As New cls_MELNEREX_Builder_Field
        Try
            ' The argument is a String built from a literal plus the Long, so overload resolution
            ' picks the sSearchClause version. For an ID of 7, the text passed is " WHERE [ID] =
            ' 7".
            typMELNEREX_Builder_Field = GetMELNEREX_Builder_Field(" WHERE [ID] = " & lMELNEREX_Builder_FieldID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMELNEREX_Builder_Field
    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and keeps only the first object produced. Any further
    ''' matching rows are read and then discarded.
    ''' </summary>
    Public Shared Function GetMELNEREX_Builder_Field(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_MELNEREX_Builder_Field
        Try
            Dim sSql As String = GetSQL_MELNEREX_Builder_Field(typConnection, sSearchClause)
            Dim lMELNEREX_Builder_FieldList As List(Of cls_MELNEREX_Builder_Field) = Populate_MELNEREX_Builder_FieldList(typConnection.dbcConnector.GetDataSet(sSql), typConnection)
            ' Populate has already reported any dataset error, so here an empty list covers both
            ' "no match" and "read failed".
            If lMELNEREX_Builder_FieldList.Count > 0 Then
                Return lMELNEREX_Builder_FieldList.Item(0)
            Else
                ' With no match, a newly constructed object is returned rather than Nothing. This
                ' is the result that SaveMELNEREX_Builder_Field checks for an ID of 0.
                Return New cls_MELNEREX_Builder_Field
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' This line is reached only after an exception in this method, which is the one path that
        ' returns Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns every row matching sSearchClause, in the order the dataset delivers them. The clause
    ''' follows the same leading-space rule as GetSQL_MELNEREX_Builder_Field.
    ''' </summary>
    Public Shared Function GetMELNEREX_Builder_FieldList(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_MELNEREX_Builder_Field)
        Dim lMELNEREX_Builder_FieldList As New List(Of cls_MELNEREX_Builder_Field)
        Try
            Dim sSql As String = GetSQL_MELNEREX_Builder_Field(typConnection, sSearchClause)
            ' If building or reading fails, the empty list created above or the partial list from
            ' Populate is returned.
            lMELNEREX_Builder_FieldList = Populate_MELNEREX_Builder_FieldList(typConnection.dbcConnector.GetDataSet(sSql), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lMELNEREX_Builder_FieldList
    End Function

#End Region

#End Region

#Region "Field properties helper functions"

    ''' <summary>
    ''' Maps a field's SQL data type to the column type text used in SQL. Any enum value without a
    ''' case gives an empty string.
    ''' </summary>
    Public Shared Function GetSQLTypeString(ByVal eSQLType As LANTAVIA.Enums.enumSQLDataType) As String
        Select Case eSQLType
            Case LANTAVIA.Enums.enumSQLDataType.TextVariable, LANTAVIA.Enums.enumSQLDataType.ObjectString
                Return "NVARCHAR(MAX)"
            Case LANTAVIA.Enums.enumSQLDataType.IntegerNumber, LANTAVIA.Enums.enumSQLDataType.ObjectID, LANTAVIA.Enums.enumSQLDataType.AutoLookupField
                Return "BIGINT"
            Case LANTAVIA.Enums.enumSQLDataType.DecimalNumber
                Return "DECIMAL(18,6)"
            Case LANTAVIA.Enums.enumSQLDataType.DateTime
                Return "DATETIME"
            Case LANTAVIA.Enums.enumSQLDataType.YesNoBit
                Return "BIT"
            Case LANTAVIA.Enums.enumSQLDataType.BinaryBlob
                Return "VARBINARY(MAX)"
            ' Callers get an empty string, not an exception, for an enum value with no mapping.
            Case Else
                Return ""
        End Select
    End Function


    ''' <summary>
    ''' Groups the detailed SQL type into a broader category. YesNoBit and AutoLookupField count as
    ''' numbers here, the same as IntegerNumber and DecimalNumber.
    ''' </summary>
    Public Shared Function GetOverallTypeFromSQLType(ByVal eSqlDataType As LANTAVIA.Enums.enumSQLDataType, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Enums.enumOverallDataType
        ' Initialising with Nothing gives the enum's zero value. An SQL type matched by no Case
        ' below returns that zero value.
        Dim eOverallDataType As LANTAVIA.Enums.enumOverallDataType = Nothing
        Try
            Select Case eSqlDataType

                Case LANTAVIA.Enums.enumSQLDataType.IntegerNumber, LANTAVIA.Enums.enumSQLDataType.DecimalNumber, LANTAVIA.Enums.enumSQLDataType.ObjectID, LANTAVIA.Enums.enumSQLDataType.YesNoBit, LANTAVIA.Enums.enumSQLDataType.AutoLookupField
                    eOverallDataType = LANTAVIA.Enums.enumOverallDataType.Numberate
                Case LANTAVIA.Enums.enumSQLDataType.TextVariable, LANTAVIA.Enums.enumSQLDataType.ObjectString
                    eOverallDataType = LANTAVIA.Enums.enumOverallDataType.Stringate
                Case LANTAVIA.Enums.enumSQLDataType.DateTime
                    eOverallDataType = LANTAVIA.Enums.enumOverallDataType.Datetime
                Case LANTAVIA.Enums.enumSQLDataType.BinaryBlob
                    eOverallDataType = LANTAVIA.Enums.enumOverallDataType.Binary
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eOverallDataType
    End Function

    ''' <summary>
    ''' Converts a type name string to an SQL type in two steps: text to overall category, then
    ''' category to SQL type. For example, "Decimal" becomes Numberate and then IntegerNumber, so
    ''' the original decimal distinction does not survive.
    ''' </summary>
    Public Shared Function GetSQLDataTypeFromOverallType(ByVal SOverallType As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Enums.enumSQLDataType
        Dim SQLDataType As LANTAVIA.Enums.enumSQLDataType = Nothing
        Try
            ' Each inner call reports its own errors. This outer Catch only sees failures in the
            ' chaining itself.
            SQLDataType = GetSQLDataTypeFromOverallType(GetOverallTypeFromString(SOverallType, typConnection), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return SQLDataType
    End Function

    ''' <summary>
    ''' Picks one representative SQL type for each overall category. Numbers always become
    ''' IntegerNumber and text always becomes TextVariable.
    ''' </summary>
    Public Shared Function GetSQLDataTypeFromOverallType(ByVal eOverAllType As LANTAVIA.Enums.enumOverallDataType, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Enums.enumSQLDataType
        Dim SQLDataType As LANTAVIA.Enums.enumSQLDataType = Nothing
        Try
            Select Case eOverAllType
                Case LANTAVIA.Enums.enumOverallDataType.Datetime
                    SQLDataType = LANTAVIA.Enums.enumSQLDataType.DateTime
                Case LANTAVIA.Enums.enumOverallDataType.Stringate
                    SQLDataType = LANTAVIA.Enums.enumSQLDataType.TextVariable
                Case LANTAVIA.Enums.enumOverallDataType.Numberate
                    SQLDataType = LANTAVIA.Enums.enumSQLDataType.IntegerNumber
                ' Any other category, Binary included, falls back to TextVariable.
                Case Else
                    SQLDataType = LANTAVIA.Enums.enumSQLDataType.TextVariable
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return SQLDataType
    End Function

    ''' <summary>
    ''' Parses a type name case-insensitively after trimming. For example, " integer " becomes
    ''' "INTEGER" and maps to Numberate.
    ''' </summary>
    Public Shared Function GetOverallTypeFromString(ByVal SOverallType As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Enums.enumOverallDataType
        Dim eOverAll As LANTAVIA.Enums.enumOverallDataType = Nothing

        Try
            ' A Nothing argument throws here, is reported, and returns the enum's zero value
            ' rather than Stringate.
            Select Case SOverallType.ToUpper.Trim
                Case "STRING"
                    eOverAll = LANTAVIA.Enums.enumOverallDataType.Stringate
                Case "DATETIME"
                    eOverAll = LANTAVIA.Enums.enumOverallDataType.Datetime
                Case "NUMBER", "INTEGER", "DECIMAL"
                    eOverAll = LANTAVIA.Enums.enumOverallDataType.Numberate
                Case Else
                    ' An unrecognised name, including an empty string, is treated as a string type
                    ' instead of raising an error.
                    eOverAll = LANTAVIA.Enums.enumOverallDataType.Stringate
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eOverAll
    End Function

#End Region

End Class
