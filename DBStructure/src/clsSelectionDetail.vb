' Reads and writes rows of the SelectionDetail table through the connection's connector, mapping
' them to cls_SelectionDetail objects. SQL text is built by the GetSQL_ functions, which
' concatenate numeric fields directly and pass text fields through Str2SQL. The Update, Insert and
' UpdateOrAdd functions run that text with ExecSQL. Reading goes the other way: GetSelectionDetail
' builds a SELECT, fetches a DataSet and hands it to Populate_SelectionDetail, which copies a
' single row. Every function catches its exceptions and reports them through
' chlHandler.Err_Handler, returning False, a fallback SQL string or an unfilled object instead.
Imports LANTAVIA.Interfaces, LANTAVIA.Entities, LANTAVIA.Enums

''' <summary>
''' Holds no state; every member is Shared and takes the connection as a parameter, so no instance
''' is needed to use it.
''' </summary>
Public Class clsSelectionDetail
#Region "Constructors & Destructors"

    Public Sub New()

    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Copies row lRow (default 0) of the DataSet's first table into a new cls_SelectionDetail.
    ''' When DatasetIsEmpty reports the set empty, no branch matches, so the unfilled object is
    ''' returned without any error report. An eError result reports the connector's stored exception
    ''' instead. An lRow past the last row fails in the Catch before any field is set.
    ''' </summary>
    Public Shared Function Populate_SelectionDetail(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_SelectionDetail
        Dim typSelectionDetail As New cls_SelectionDetail
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.eFalse
                    With dtsDataset.Tables(0).Rows.Item(lRow)
                        typSelectionDetail.ID = .Item("ID")
                        typSelectionDetail.SelectionHeaderID = .Item("SelectionHeaderID")
                        ' ToString turns a DBNull text column into an empty string, whereas the
                        ' ID, UserID and Active columns are assigned as read, with no DBNull
                        ' check.
                        typSelectionDetail.ProgramsFieldName = .Item("ProgramsFieldName").ToString
                        typSelectionDetail.FieldDescription = .Item("FieldDescription").ToString
                        typSelectionDetail.Value1 = .Item("Value1").ToString
                        typSelectionDetail.Value2 = .Item("Value2").ToString
                        typSelectionDetail.Value3 = .Item("Value3").ToString
                        typSelectionDetail.Value4 = .Item("Value4").ToString
                        typSelectionDetail.Value5 = .Item("Value5").ToString
                        typSelectionDetail.Value6 = .Item("Value6").ToString
                        typSelectionDetail.SelectionType = .Item("SelectionType").ToString
                        typSelectionDetail.Value1ID = .Item("Value1ID")
                        typSelectionDetail.Value2ID = .Item("Value2ID")
                        typSelectionDetail.Value3ID = .Item("Value3ID")
                        typSelectionDetail.Value4ID = .Item("Value4ID")
                        typSelectionDetail.Value5ID = .Item("Value5ID")
                        typSelectionDetail.Value6ID = .Item("Value6ID")
                        ' LastUpdated is the only column tested for DBNull; when it is null the
                        ' object keeps whatever default cls_SelectionDetail gives it.
                        If Not IsDBNull(.Item("LastUpdated")) Then typSelectionDetail.LastUpdated = .Item("LastUpdated")
                        typSelectionDetail.UserID = .Item("UserID")
                        typSelectionDetail.Active = .Item("Active")
                    End With
                Case TrueFalseErrorType.eError
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSelectionDetail
    End Function

    ''' <summary>
    ''' Runs the UPDATE built from the object's ID and fields and returns ExecSQL's result. If a
    ''' field check in the builder fails, the builder returns an empty string, which is still passed
    ''' to ExecSQL.
    ''' </summary>
    Public Shared Function UpdateSelectionDetail(ByVal typSelectionDetail As cls_SelectionDetail, ByVal typConnection As IConnectionVars) As Boolean
        Dim bProcessed As Boolean = False
        Try
            Dim sSql As String = ""
            sSql = GetSQL_Update_SelectionDetail(typSelectionDetail, typConnection)
            bProcessed = typConnection.dbcConnector.ExecSQL(sSql)
            If Not bProcessed Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bProcessed
    End Function

    ''' <summary>
    ''' Same flow as UpdateSelectionDetail but with the INSERT builder. Its defaults (a blank Value1
    ''' becomes a space, a blank SelectionType becomes "List") are written back into the caller's
    ''' object.
    ''' </summary>
    Public Shared Function InsertSelectionDetail(ByVal typSelectionDetail As cls_SelectionDetail, ByVal typConnection As IConnectionVars) As Boolean
        Dim bProcessed As Boolean = False
        Try
            Dim sSql As String = ""
            sSql = GetSQL_Insert_SelectionDetail(typSelectionDetail, typConnection)
            bProcessed = typConnection.dbcConnector.ExecSQL(sSql)
            If Not bProcessed Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bProcessed
    End Function

    ''' <summary>
    ''' Decides between insert and update by looking for a row with the same SelectionHeaderID and
    ''' ProgramsFieldName, so that pair acts as the key here. The found ID, or 0, is written into
    ''' the caller's object before the SQL is built. Example: header 7 with field "Region" already
    ''' stored as ID 42 sets ID to 42 and runs UPDATE ... WHERE [ID] = 42. With no such row, ID
    ''' becomes 0 and an INSERT runs.
    ''' </summary>
    Public Shared Function UpdateOrAddSelectionDetail(ByVal typSelectionDetail As cls_SelectionDetail, ByVal typConnection As IConnectionVars) As Boolean
        Dim bProcessed As Boolean = False
        Dim dtsDataSet As DataSet
        Dim sSQL As String = ""
        Try
            sSQL = "SELECT ID from SelectionDetail "
            sSQL += " WHERE SelectionHeaderID = " & typSelectionDetail.SelectionHeaderID
            sSQL += " AND ProgramsFieldName = " & typConnection.dbcConnector.Str2SQL(typSelectionDetail.ProgramsFieldName)

            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An eError result from DatasetIsEmpty is reported, and nothing is inserted or
            ' updated.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet) = TrueFalseErrorType.eFalse Then
                ' Only the first matching row is taken; any further rows with the same pair are
                ' ignored.
                typSelectionDetail.ID = dtsDataSet.Tables(0).Rows(0)(0)
            ElseIf typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet) = TrueFalseErrorType.eError Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            Else
                typSelectionDetail.ID = 0
            End If

            ' An ID of 0 marks "no existing row", which the Else branch above sets whenever
            ' nothing matched.
            If typSelectionDetail.ID = 0 Then
                sSQL = GetSQL_Insert_SelectionDetail(typSelectionDetail, typConnection)
            Else
                sSQL = GetSQL_Update_SelectionDetail(typSelectionDetail, typConnection)
            End If
            bProcessed = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bProcessed Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bProcessed
    End Function

    ''' <summary>
    ''' Builds the INSERT statement. ID is not among the columns, and LastUpdated comes from the
    ''' server's getdate() rather than from the object. ProgramsFieldName and FieldDescription must
    ''' be non-empty; otherwise the error is reported and an empty string is returned.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SelectionDetail(ByVal typSelectionDetail As cls_SelectionDetail,
                                       ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typSelectionDetail
                If .ProgramsFieldName = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[ProgramsFieldName] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .FieldDescription = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[FieldDescription] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' The UPDATE builder rejects an empty Value1, but this builder substitutes a
                ' single space, and the change stays on the caller's object.
                If .Value1 = "" Then .Value1 = " "

                If .SelectionType = "" Then .SelectionType = "List"

                sSQL = " INSERT INTO [SelectionDetail] "
                sSQL += " ( "
                sSQL += "  [SelectionHeaderID] "
                sSQL += ", [ProgramsFieldName] "
                sSQL += ", [FieldDescription] "
                sSQL += ", [Value1] "
                sSQL += ", [Value2] "
                sSQL += ", [Value3] "
                sSQL += ", [Value4] "
                sSQL += ", [Value5] "
                sSQL += ", [Value6] "
                sSQL += ", [SelectionType] "
                sSQL += ", [Value1ID] "
                sSQL += ", [Value2ID] "
                sSQL += ", [Value3ID] "
                sSQL += ", [Value4ID] "
                sSQL += ", [Value5ID] "
                sSQL += ", [Value6ID] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [UserID] "
                sSQL += ", [Active] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' Numeric fields go in unquoted by plain concatenation, while text fields go
                ' through Str2SQL. The order here must match the column list above one for one.
                sSQL += "  " & .SelectionHeaderID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ProgramsFieldName)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.FieldDescription)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Value1)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Value2)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Value3)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Value4)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Value5)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Value6)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.SelectionType)
                sSQL += ", " & .Value1ID
                sSQL += ", " & .Value2ID
                sSQL += ", " & .Value3ID
                sSQL += ", " & .Value4ID
                sSQL += ", " & .Value5ID
                sSQL += ", " & .Value6ID
                sSQL += ", getdate() "
                sSQL += ", " & .UserID
                sSQL += ", " & .Active
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On any exception the statement is replaced by a call to LogCriticalError naming this
            ' function, so a caller that runs the result executes that call instead of half-built
            ' SQL.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column of the row whose ID matches, including
    ''' SelectionHeaderID and ProgramsFieldName, so the object must carry all current values, not
    ''' only the changed ones. It keeps the INSERT builder's checks and also refuses an empty
    ''' Value1.
    ''' </summary>
    Public Shared Function GetSQL_Update_SelectionDetail(ByVal typSelectionDetail As cls_SelectionDetail,
                                       ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typSelectionDetail
                If .ProgramsFieldName = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[ProgramsFieldName] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .FieldDescription = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[FieldDescription] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .Value1 = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[Value1] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' Same default as the INSERT builder, also written back to the caller's object.
                If .SelectionType = "" Then .SelectionType = "List"

                sSQL = " UPDATE [SelectionDetail] "
                sSQL += " SET "
                sSQL += "  [SelectionHeaderID] = " & .SelectionHeaderID
                sSQL += ", [ProgramsFieldName] = " & typConnection.dbcConnector.Str2SQL(.ProgramsFieldName)
                sSQL += ", [FieldDescription] = " & typConnection.dbcConnector.Str2SQL(.FieldDescription)
                sSQL += ", [Value1] = " & typConnection.dbcConnector.Str2SQL(.Value1)
                sSQL += ", [Value2] = " & typConnection.dbcConnector.Str2SQL(.Value2)
                sSQL += ", [Value3] = " & typConnection.dbcConnector.Str2SQL(.Value3)
                sSQL += ", [Value4] = " & typConnection.dbcConnector.Str2SQL(.Value4)
                sSQL += ", [Value5] = " & typConnection.dbcConnector.Str2SQL(.Value5)
                sSQL += ", [Value6] = " & typConnection.dbcConnector.Str2SQL(.Value6)
                sSQL += ", [SelectionType] = " & typConnection.dbcConnector.Str2SQL(.SelectionType)
                sSQL += ", [Value1ID] = " & .Value1ID
                sSQL += ", [Value2ID] = " & .Value2ID
                sSQL += ", [Value3ID] = " & .Value3ID
                sSQL += ", [Value4ID] = " & .Value4ID
                sSQL += ", [Value5ID] = " & .Value5ID
                sSQL += ", [Value6ID] = " & .Value6ID
                sSQL += ", [LastUpdated] = getdate() "
                sSQL += ", [UserID] = " & .UserID
                sSQL += ", [Active] = " & .Active
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' ID is taken from the object unchanged; UpdateOrAddSelectionDetail fills it from
                ' its lookup before calling here.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Only the ID is used, and the statement is returned for the caller to execute.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SelectionDetail(ByVal typSelectionDetail As cls_SelectionDetail, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [SelectionDetail] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typSelectionDetail.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a SELECT over every column that Populate_SelectionDetail reads by name. sCondition is
    ''' appended verbatim after the FROM clause, so it must begin with a space and its own keyword,
    ''' e.g. " WHERE [ID] = 5". The default empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_SelectionDetail(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [SelectionHeaderID] "
            sSQL += ", [ProgramsFieldName] "
            sSQL += ", [FieldDescription] "
            sSQL += ", [Value1] "
            sSQL += ", [Value2] "
            sSQL += ", [Value3] "
            sSQL += ", [Value4] "
            sSQL += ", [Value5] "
            sSQL += ", [Value6] "
            sSQL += ", [SelectionType] "
            sSQL += ", [Value1ID] "
            sSQL += ", [Value2ID] "
            sSQL += ", [Value3ID] "
            sSQL += ", [Value4ID] "
            sSQL += ", [Value5ID] "
            sSQL += ", [Value6ID] "
            sSQL += ", [LastUpdated] "
            sSQL += ", [UserID] "
            sSQL += ", [Active] "
            sSQL += " FROM [SelectionDetail] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    Public Shared Function GetSelectionDetail(ByVal lSelectionDetailID As Long, ByVal typConnection As IConnectionVars) As cls_SelectionDetail
        Dim typSelectionDetail As New cls_SelectionDetail
        Try
            ' Wraps the ID into a clause and delegates to the string overload, e.g. ID 12 gives "
            ' WHERE [ID] = 12".
            typSelectionDetail = clsSelectionDetail.GetSelectionDetail(" WHERE [ID] = " & lSelectionDetailID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSelectionDetail
    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and maps only the first returned row. With no match,
    ''' the freshly constructed cls_SelectionDetail comes back as it was created.
    ''' </summary>
    Public Shared Function GetSelectionDetail(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_SelectionDetail
        Dim typSelectionDetail As New cls_SelectionDetail
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_SelectionDetail(typConnection, sSearchClause)

            typSelectionDetail = clsSelectionDetail.Populate_SelectionDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSelectionDetail
    End Function


#End Region

End Class
