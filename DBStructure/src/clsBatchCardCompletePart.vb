' Maps rows of the VALLATRO_BatchCardCompletePart table to cls_VALLATRO_BatchCardCompletePart
' entities and builds the INSERT, UPDATE, DELETE and SELECT text for that table. Reads go from a
' lookup by ID or clause, to GetSQL_VALLATRO_BatchCardCompletePart, to dbcConnector.GetDataSet,
' then to the DataSet overload of Populate, which checks for emptiness and hands one row to the
' DataView overload for column-by-column copying. Writes build their text with the GetSQL_
' generators and pass it to ExecSQL, or to ExecTransaction in SaveCompleteParts. The class keeps
' no state: every method receives an IConnectionVars that supplies both the connector and the
' error handler. Exceptions are caught and passed to chlHandler.Err_Handler instead of being
' rethrown, so callers get a blank entity, False, or SQL that runs LogCriticalError.
Imports LANTAVIA.Interfaces
Imports System.Reflection
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary

''' <summary>
''' Shared methods that map VALLATRO_BatchCardCompletePart rows to the entity and build its SQL.
''' </summary>
Public Class clsBatchCardCompletePart
    ''' <summary>
    ''' Copies row iRow of the view into a new entity, reading each column by name. If the view or
    ''' its table is missing, or the view has iRow rows or fewer, the entity is returned exactly as
    ''' New created it; for example Count = 3 and iRow = 3 gives a blank entity.
    ''' </summary>
    Public Shared Function Populate_VALLATRO_BatchCardCompletePart(dtvLines As DataView, typConnection As IConnectionVars, Optional iRow As Integer = 0) As LANTAVIA.Entities.cls_VALLATRO_BatchCardCompletePart
        Dim typVALLATRO_BatchCardCompletePart As New LANTAVIA.Entities.cls_VALLATRO_BatchCardCompletePart
        Try

            ' iRow is zero-based, so iRow = 2 needs at least three rows. A negative iRow passes
            ' this test, fails at the indexer and ends up in the Catch.
            If dtvLines IsNot Nothing AndAlso dtvLines.Table IsNot Nothing AndAlso dtvLines.Count > iRow Then
                Dim drvData As DataRowView = dtvLines(iRow)
                With typVALLATRO_BatchCardCompletePart
                    ' Only UseByDate and MfgDate are tested for DBNull. The other non-string
                    ' columns are assigned as they come from the row, and a failing conversion
                    ' stops the copying at that column.
                    .ID = drvData("ID")
                    .BatchCardID = drvData("BatchCardID")
                    .BatchCompletionID = drvData("BatchCompletionID")
                    .BatchCardPartsUsedID = drvData("BatchCardPartsUsedID")
                    .ProductID = drvData("ProductID")
                    ' DBNull.ToString gives an empty string, so a null SerialBatch (and MixName
                    ' below) becomes "" instead of failing.
                    .SerialBatch = drvData("SerialBatch").ToString
                    .GradeID = drvData("GradeID")
                    ' When the column is null the property is left as the entity's constructor set
                    ' it.
                    If Not IsDBNull(drvData("UseByDate")) Then .UseByDate = CDate(drvData("UseByDate"))
                    If Not IsDBNull(drvData("MfgDate")) Then .MfgDate = CDate(drvData("MfgDate"))
                    .Quantity = drvData("Quantity")
                    .MixName = drvData("MixName").ToString
                    .IssueNo = drvData("IssueNo")
                End With
            Else
                ' A view that exists but holds too few rows falls through with no report at all,
                ' so the caller cannot tell "no row" from a real row by error output.
                If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical) 'this will only occur if the query has failed - on execution, not if there are no records returned
                End If
            End If

        Catch ex As Exception
            ' The entity is still returned after a failure, with the fields set up to the column
            ' that failed.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typVALLATRO_BatchCardCompletePart
    End Function

    ''' <summary>
    ''' Maps only on a False emptiness result and reads only the first table. True (no rows) returns
    ''' a blank entity with nothing reported.
    ''' </summary>
    Public Shared Function Populate_VALLATRO_BatchCardCompletePart(dtsDataset As DataSet, typConnection As IConnectionVars, Optional iRow As Integer = 0) As LANTAVIA.Entities.cls_VALLATRO_BatchCardCompletePart
        Dim typVALLATRO_BatchCardCompletePart As New LANTAVIA.Entities.cls_VALLATRO_BatchCardCompletePart
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical) 'this will only occur if the query has failed - on execution, not if there are no records returned
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    ' Wraps the first table in a fresh DataView so that the bounds check and the
                    ' column mapping are done once, in the view overload.
                    typVALLATRO_BatchCardCompletePart = Populate_VALLATRO_BatchCardCompletePart(New DataView(dtsDataset.Tables(0)), typConnection, iRow)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typVALLATRO_BatchCardCompletePart
    End Function

    ''' <summary>
    ''' Builds UPDATE text keyed on the entity's ID and returns ExecSQL's result, reporting the
    ''' connector's stored error when that result is False. If generation failed, the text executed
    ''' is the LogCriticalError call returned by the generator.
    ''' </summary>
    Public Shared Function UpdateVALLATRO_BatchCardCompletePart(typVALLATRO_BatchCardCompletePart As LANTAVIA.Entities.cls_VALLATRO_BatchCardCompletePart, typConnection As IConnectionVars) As Boolean
        Dim bRVal As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_VALLATRO_BatchCardCompletePart(typVALLATRO_BatchCardCompletePart, typConnection)
            bRVal = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bRVal Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bRVal
    End Function

    ''' <summary>
    ''' Adds a row through ExecSQL. The entity's ID is not part of the column list and is not read
    ''' back here, so the entity's ID is unchanged after a successful insert.
    ''' </summary>
    Public Shared Function InsertVALLATRO_BatchCardCompletePart(typVALLATRO_BatchCardCompletePart As LANTAVIA.Entities.cls_VALLATRO_BatchCardCompletePart, typConnection As IConnectionVars) As Boolean
        Dim bRVal As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_VALLATRO_BatchCardCompletePart(typVALLATRO_BatchCardCompletePart, typConnection)
            bRVal = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bRVal Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bRVal
    End Function

#Region "SQL Generation"


    ''' <summary>
    ''' The column list and the value list must stay in the same order, eleven entries each. A new
    ''' column has to be added to both lists, to the UPDATE, to both SELECTs and to Populate.
    ''' Numeric fields are joined with &amp; in their string form; strings and dates go through
    ''' Str2SQL and Date2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_VALLATRO_BatchCardCompletePart(typVALLATRO_BatchCardCompletePart As LANTAVIA.Entities.cls_VALLATRO_BatchCardCompletePart,
                                                                   typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typVALLATRO_BatchCardCompletePart
                sSQL = " INSERT INTO [VALLATRO_BatchCardCompletePart] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [BatchCardID] "
                sSQL = sSQL & ", [BatchCompletionID] "
                sSQL = sSQL & ", [BatchCardPartsUsedID] "
                sSQL = sSQL & ", [ProductID] "
                sSQL = sSQL & ", [SerialBatch] "
                sSQL = sSQL & ", [GradeID] "
                sSQL = sSQL & ", [UseByDate] "
                sSQL = sSQL & ", [MfgDate] "
                sSQL = sSQL & ", [Quantity] "
                sSQL = sSQL & ", [MixName] "
                sSQL = sSQL & ", [IssueNo] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .BatchCardID
                sSQL = sSQL & ", " & .BatchCompletionID
                sSQL = sSQL & ", " & .BatchCardPartsUsedID
                sSQL = sSQL & ", " & .ProductID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                sSQL = sSQL & ", " & .GradeID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL = sSQL & ", " & .Quantity
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.MixName)
                sSQL = sSQL & ", " & .IssueNo
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text is an EXEC of LogCriticalError naming this method, so
            ' whatever executes the result runs that procedure instead of an insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Sets every column except ID from the entity. ID appears only in the WHERE clause; for
    ''' example ID 42 ends the text with "WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_VALLATRO_BatchCardCompletePart(typVALLATRO_BatchCardCompletePart As LANTAVIA.Entities.cls_VALLATRO_BatchCardCompletePart,
                                                                   typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typVALLATRO_BatchCardCompletePart
                sSQL = " UPDATE [VALLATRO_BatchCardCompletePart] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [BatchCardID] = " & .BatchCardID
                sSQL = sSQL & ", [BatchCompletionID] = " & .BatchCompletionID
                sSQL = sSQL & ", [BatchCardPartsUsedID] = " & .BatchCardPartsUsedID
                sSQL = sSQL & ", [ProductID] = " & .ProductID
                sSQL = sSQL & ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                sSQL = sSQL & ", [GradeID] = " & .GradeID
                sSQL = sSQL & ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL = sSQL & ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL = sSQL & ", [Quantity] = " & .Quantity
                sSQL = sSQL & ", [MixName] = " & typConnection.dbcConnector.Str2SQL(.MixName)
                sSQL = sSQL & ", [IssueNo] = " & .IssueNo
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns DELETE text keyed on ID only; no method in this class executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_VALLATRO_BatchCardCompletePart(typVALLATRO_BatchCardCompletePart As LANTAVIA.Entities.cls_VALLATRO_BatchCardCompletePart,
                                                                   typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [VALLATRO_BatchCardCompletePart] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typVALLATRO_BatchCardCompletePart.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Selects the same columns as the plain SELECT, aliased BCCP, plus ActualQty from the
    ''' completion joined on BatchCompletionID. The LEFT JOIN keeps parts that have no matching
    ''' completion row, with ActualQty returned as null. Populate does not read ActualQty.
    ''' </summary>
    Public Shared Function GetSQL_VALLATRO_BatchCardCompletePartWithOutputs(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  BCCP.[ID] "
            sSQL = sSQL & " ,BCCP.[BatchCardID] "
            sSQL = sSQL & " ,BCCP.[BatchCompletionID] "
            sSQL = sSQL & " ,BCCP.[BatchCardPartsUsedID] "
            sSQL = sSQL & " ,BCCP.[ProductID] "
            sSQL = sSQL & " ,BCCP.[SerialBatch] "
            sSQL = sSQL & " ,BCCP.[GradeID] "
            sSQL = sSQL & " ,BCCP.[UseByDate] "
            sSQL = sSQL & " ,BCCP.[MfgDate] "
            sSQL = sSQL & " ,BCCP.[Quantity] "
            sSQL = sSQL & " ,BCCP.[MixName] "
            sSQL = sSQL & " ,BCCP.[IssueNo] "
            sSQL = sSQL & " ,BCC.[ActualQty] "
            sSQL = sSQL & " FROM [VALLATRO_BatchCardCompletePart] BCCP "
            sSQL = sSQL & " LEFT JOIN [VALLATRO_BatchCardCompletion] BCC ON BCC.ID = BCCP.BatchCompletionID "
            ' sCondition is appended verbatim after the join, so it must begin with WHERE or ORDER
            ' BY and use the aliases where a name is ambiguous, for example "WHERE
            ' BCCP.BatchCardID = 7".
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The column names here are the ones Populate_VALLATRO_BatchCardCompletePart reads by name.
    ''' </summary>
    Public Shared Function GetSQL_VALLATRO_BatchCardCompletePart(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        ' sCondition follows the FROM clause directly, and the trailing space there separates
        ' them. An empty condition selects every row in the table.
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [BatchCardID] "
            sSQL = sSQL & ", [BatchCompletionID] "
            sSQL = sSQL & ", [BatchCardPartsUsedID] "
            sSQL = sSQL & ", [ProductID] "
            sSQL = sSQL & ", [SerialBatch] "
            sSQL = sSQL & ", [GradeID] "
            sSQL = sSQL & ", [UseByDate] "
            sSQL = sSQL & ", [MfgDate] "
            sSQL = sSQL & ", [Quantity] "
            sSQL = sSQL & ", [MixName] "
            sSQL = sSQL & ", [IssueNo] "
            sSQL = sSQL & " FROM [VALLATRO_BatchCardCompletePart] "
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetVALLATRO_BatchCardCompletePart(lVALLATRO_BatchCardCompletePartID As Long, typConnection As IConnectionVars) As LANTAVIA.Entities.cls_VALLATRO_BatchCardCompletePart
        Dim typVALLATRO_BatchCardCompletePart As New LANTAVIA.Entities.cls_VALLATRO_BatchCardCompletePart
        Try
            ' Turns the numeric ID into a clause, so 15 becomes " WHERE [ID] = 15", and delegates
            ' to the clause overload.
            typVALLATRO_BatchCardCompletePart = GetVALLATRO_BatchCardCompletePart(" WHERE [ID] = " & lVALLATRO_BatchCardCompletePartID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typVALLATRO_BatchCardCompletePart
    End Function

    ''' <summary>
    ''' Only the first returned row is mapped, because Populate is called with its default iRow of
    ''' 0; later matches are ignored, and no match yields a blank entity.
    ''' </summary>
    Public Shared Function GetVALLATRO_BatchCardCompletePart(sSearchClause As String, typConnection As IConnectionVars) As LANTAVIA.Entities.cls_VALLATRO_BatchCardCompletePart
        Dim typVALLATRO_BatchCardCompletePart As New LANTAVIA.Entities.cls_VALLATRO_BatchCardCompletePart

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_VALLATRO_BatchCardCompletePart(typConnection, sSearchClause)

            typVALLATRO_BatchCardCompletePart = Populate_VALLATRO_BatchCardCompletePart(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return typVALLATRO_BatchCardCompletePart
    End Function

#End Region

    ''' <summary>
    ''' Inserts each part of the completion as a new row. The batch card and the completion must
    ''' already have their IDs, because those IDs are copied into every part. An empty parts list
    ''' returns True without touching the database; otherwise the result is that of the last
    ''' ExecTransaction call, and bRVal starts as False.
    ''' </summary>
    Public Shared Function SaveCompleteParts(typBatchCard As cls_VALLATRO_BatchCard, typCompletion As cls_VALLATRO_BatchCardCompletion, typConnection As IConnectionVars) As Boolean
        Dim bRVal As Boolean
        Try
            Dim sSQL As String = ""
            Dim i As Integer
            If typCompletion.CompletionParts.Count = 0 Then Return True

            For i = 0 To typCompletion.CompletionParts.Count - 1
                ' The parts are changed in place, so the caller's list also sees the new parent
                ' IDs.
                typCompletion.CompletionParts(i).BatchCardID = typBatchCard.ID
                typCompletion.CompletionParts(i).BatchCompletionID = typCompletion.ID

                ' A part whose ProductID is 0 causes a call to clsCommonFunctions.DebugWriteline,
                ' and that part is still inserted.
                If (typCompletion.CompletionParts(i).ProductID = 0) Then
                    clsCommonFunctions.DebugWriteline()
                End If

                sSQL = GetSQL_Insert_VALLATRO_BatchCardCompletePart(typCompletion.CompletionParts(i), typConnection)

                ' Each insert is passed to ExecTransaction on its own. On the first False the loop
                ' stops, and the parts before it have already been submitted.
                bRVal = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not bRVal Then
                    Exit For
                End If

            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bRVal
    End Function


    ''' <summary>
    ''' Returns one entity per row whose BatchCompletionID matches, in the order the database
    ''' returns them, since no ORDER BY is added. An Error result is reported and gives an empty
    ''' list; any other result goes on to the loop over the first table's rows.
    ''' </summary>
    Public Shared Function GetCompletionParts(lBatchCompletionID As Long, typConnection As IConnectionVars) As List(Of cls_VALLATRO_BatchCardCompletePart)
        Dim lfml_parts As New List(Of cls_VALLATRO_BatchCardCompletePart)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_VALLATRO_BatchCardCompletePart(typConnection, "WHERE BatchCompletionID = " & lBatchCompletionID)


            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return lfml_parts
            Else
                For i As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
                    ' Each call passes the whole DataSet, so the emptiness check runs again and a
                    ' new DataView is built for every row; n rows mean n checks.
                    Dim typPart As cls_VALLATRO_BatchCardCompletePart = Populate_VALLATRO_BatchCardCompletePart(dtsData, typConnection, i)
                    lfml_parts.Add(typPart)
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return lfml_parts
    End Function

End Class
