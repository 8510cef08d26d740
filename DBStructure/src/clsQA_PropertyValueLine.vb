' Saves and loads the lines of a QA property value by building SQL text and running it through the
' connector on the supplied connection object. Saving deletes every stored line of the parent ID,
' then inserts each line in the parent's Lines collection in order. Loading clears that collection
' and rebuilds it from a SELECT that joins master properties and category parameter rows, turning
' each row into a line object through Populate_QA_PropertyValueLine. The GetSQL_ builders only
' return strings; on failure they report through the connection's handler and return either an
' empty string or an EXEC LogCriticalError command. Every method is Shared, and the only state
' lives in the objects passed in.
Imports CentralHandlerLibrary
Imports LANTAVIA
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Has only Shared members; the objects it builds and reads are cls_QA_PropertyValueLine instances,
''' and it writes their underscore-named members directly.
''' </summary>
Public Class clsQA_PropertyValueLine
    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Saves supplied collection of objects
    ''' </summary>
    ''' --------------------------------------------------------------------------------------------------------
    Public Shared Function SavePropertyValueLines(typPropertyValue As cls_QA_PropertyValue, ByVal typConnection As IConnectionVars) As Boolean
        ' Each statement goes to ExecTransaction as a separate call, so if an insert fails
        ' part-way, the delete and the earlier inserts have already been issued; the False return
        ' is then the only sign of the partial save.
        Try
            Dim sSQL As String = "" ' Holds SQL to be exec'd
            Dim bSuccess As Boolean ' Holds success flag for return

            'clear out back end
            sSQL = GetSQL_Delete_QA_PropertyValueLine(typPropertyValue.ID, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bSuccess Then
                Return False
            End If

            'Save everything in the collection
            Dim iLine As Integer
            ' With an empty collection the loop body never runs and bSuccess keeps the delete's
            ' True, so saving an empty list clears all stored lines and reports success.
            For iLine = 0 To typPropertyValue.Lines.Count - 1 Step 1
                ' Overwrites each line's parent link in the caller's own objects, so new lines and
                ' lines copied from another parent are inserted under this parent.
                typPropertyValue.Lines(iLine).PropertyValueID = typPropertyValue.ID 'ensure the link is correct
                ' A line whose MasterPropertyID is 0 gets an empty string from the builder, which
                ' is still passed to ExecTransaction; the result of that call decides whether the
                ' loop stops.
                sSQL = GetSQL_Insert_QA_PropertyValueLine(typPropertyValue.Lines(iLine), typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not bSuccess Then
                    ' Stops at the first failed insert, so later lines are not written and the
                    ' method returns False.
                    Exit For ' don't carry on if there is an error
                End If
            Next

            ' Holds the result of the last statement run: the delete's result for an empty list,
            ' otherwise the result of the last insert attempted.
            Return bSuccess
        Catch Ex As Exception
            ' Any exception is reported with this method's name at critical style and turns into a
            ' False return.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Loads data into the supplied collection
    ''' </summary>
    ''' --------------------------------------------------------------------------------------------------------
    Public Shared Function LoadPropertyValueLines(typPropertyValue As cls_QA_PropertyValue, ByVal typConnection As IConnectionVars) As Boolean
        ' bSuccess starts True, so a parent with no stored lines loads as an empty collection and
        ' still returns True.
        Try
            Dim sSQL As String = "" ' Holds SQL to be exec'd
            Dim bSuccess As Boolean = True ' Holds success flag for return
            Dim typLine As cls_QA_PropertyValueLine

            'Clear the existing collection
            typPropertyValue.Lines.Clear()

            'Populate
            sSQL = GetSQL_QA_PropertyValueLine(typConnection, " WHERE [PropertyValueID] = " & CStr(typPropertyValue.ID))
            Dim dtsPropertyValue As DataSet
            dtsPropertyValue = typConnection.dbcConnector.GetDataSet(sSQL)

            'Clear the existing collection
            typPropertyValue.Lines.Clear()


            ' DatasetIsEmpty gives a three-way answer: False means rows exist, True means none,
            ' and Error means the connector failed.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPropertyValue)
                Case TrueFalseErrorType.False
                    ' Each row index is handed to Populate_QA_PropertyValueLine, which reads
                    ' Tables(0).Rows(iRow) and checks the dataset for emptiness again on every
                    ' call.
                    For iRow = 0 To dtsPropertyValue.Tables(0).Rows.Count - 1 Step 1
                        typLine = Populate_QA_PropertyValueLine(dtsPropertyValue, typConnection, iRow)
                        'Add to the collection
                        typPropertyValue.Lines.Add(typLine)
                    Next
                ' On a connector error the connector's stored exception is reported and the method
                ' returns False, leaving the collection empty.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    bSuccess = False
                Case TrueFalseErrorType.True
                    'Do nothing
            End Select

            Return bSuccess
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary> Populates a QA_PropertyValueLine business object using the current record in the supplied 
    ''' dataset. If no record is present, then a new instance will be returned. </summary>
    ''' --------------------------------------------------------------------------------------------------------
    Public Shared Function Populate_QA_PropertyValueLine(ByVal dtsDataset As DataSet, _
                                            ByVal typConnection As IConnectionVars, _
                                            Optional ByVal iRow As Integer = 0) As cls_QA_PropertyValueLine
        'Creates a new instance of a QA_PropertyValueLine business object
        Dim typQA_PropertyValueLine As cls_QA_PropertyValueLine = New cls_QA_PropertyValueLine
        ' In the empty, error and exception cases the caller gets the blank object built above,
        ' with nothing to tell it apart from the other cases.
        Dim typRow As DataRow
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    'Do nothing
                    'Return New instance
                Case TrueFalseErrorType.False
                    ' iRow must be below the row count; an index out of range throws before any
                    ' field is set, and the blank object is returned.
                    typRow = dtsDataset.Tables(0).Rows(iRow)
                    'Value Type fields
                    typQA_PropertyValueLine.ID = CLng(Val(typRow.Item("ID").ToString()))
                    typQA_PropertyValueLine.PropertyValueID = CLng(Val(typRow.Item("PropertyValueID").ToString()))
                    ' MasterPropertyID and LineNo are converted directly, so a null here throws.
                    ' The catch then returns the object with only ID and PropertyValueID filled
                    ' in.
                    typQA_PropertyValueLine.MasterPropertyID = CLng(typRow.Item("MasterPropertyID"))
                    typQA_PropertyValueLine.LineNo = CInt(typRow.Item("LineNo"))
                    typQA_PropertyValueLine.ValueText = typRow.Item("ValueText").ToString
                    ' A null number becomes an empty string, and Val of that is 0, so a missing
                    ' value reads back as zero.
                    typQA_PropertyValueLine.ValueNumber = Val(typRow.Item("ValueNumber").ToString)
                    typQA_PropertyValueLine.ValueNotes = typRow.Item("ValueNotes").ToString
                    ' These three columns come from LEFT JOINs and are null when no master
                    ' property or category matches. ToString of a null gives an empty string,
                    ' so such rows still load.
                    typQA_PropertyValueLine._CategoryText = typRow.Item("CategoryText").ToString
                    ' Property and Description are matched by name to the MP columns of the
                    ' SELECT, and CategoryText to the alias given to the Param code column.
                    typQA_PropertyValueLine._Property = typRow.Item("Property").ToString
                    typQA_PropertyValueLine._Description = typRow.Item("Description").ToString
                    typRow = Nothing
            End Select
        Catch Ex As Exception
            ' The object is returned anyway, holding whatever fields were set before the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
            'Return the New Instance
        End Try
        Return typQA_PropertyValueLine
    End Function

    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary> Updates the QA_PropertyValueLine record whose primary key matches the supplied object
    ''' using the data contained within. </summary>
    ''' <returns>Boolean: True if succesful, false otherwise </returns>
    ''' --------------------------------------------------------------------------------------------------------
    Public Shared Function UpdateQA_PropertyValueLine(ByVal typQA_PropertyValueLine As cls_QA_PropertyValueLine, ByVal typConnection As IConnectionVars) As Boolean
        ' Starts False, so an exception raised before ExecSQL returns gives a False return.
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            ' When MasterPropertyID is 0 the builder has already reported the problem and returns
            ' an empty string, which is still sent to ExecSQL.
            sSQL = GetSQL_Update_QA_PropertyValueLine(typQA_PropertyValueLine, typConnection)
            ' Runs through ExecSQL rather than the ExecTransaction used by SavePropertyValueLines.
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bSuccess Then
                ' The connector keeps the failure's exception itself, so it is read back from the
                ' connector after the call and reported.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary> Inserts a new record using the data contained in the supplied object.</summary>
    ''' <returns>Boolean: True if succesful, false otherwise </returns>
    ''' --------------------------------------------------------------------------------------------------------
    Public Shared Function InsertQA_PropertyValueLine(ByVal typQA_PropertyValueLine As cls_QA_PropertyValueLine, ByVal typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            ' ID is not in the column list, so this method leaves the object's ID unchanged; it is
            ' not filled in from the new row.
            sSQL = GetSQL_Insert_QA_PropertyValueLine(typQA_PropertyValueLine, typConnection)
            ' A False from ExecSQL is reported with the connector's stored exception and returned
            ' to the caller.
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bSuccess Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>Returns a string containing the SQL necessary to INSERT a QA_PropertyValueLine record.</summary>
    ''' --------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Insert_QA_PropertyValueLine(ByVal typQA_PropertyValueLine As cls_QA_PropertyValueLine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typQA_PropertyValueLine
                ' The zero check happens before any SQL is built, so callers get an empty string
                ' after the handler has already shown the error.
                If .MasterPropertyID = 0 Then
                    '.MasterPropertyID must be set before entering into the table.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[MasterPropertyID] cannot be zero.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " INSERT INTO [QA_PropertyValueLine] "
                sSQL &= " ( "
                sSQL &= "  [PropertyValueID] "
                sSQL &= ", [MasterPropertyID] "
                sSQL &= ", [LineNo] "
                sSQL &= ", [ValueText] "
                sSQL &= ", [ValueNumber] "
                sSQL &= ", [ValueNotes] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Numeric fields are appended as they stand and the text fields go through the
                ' connector's Str2SQL. For PropertyValueID 42, MasterPropertyID 7, LineNo 1 and
                ' ValueNumber 3.5, the values part reads "(  42, 7, 1, <ValueText>, 3.5,
                ' <ValueNotes> )".
                sSQL &= "  " & .PropertyValueID
                sSQL &= ", " & .MasterPropertyID
                sSQL &= ", " & .LineNo
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ValueText)
                sSQL &= ", " & .ValueNumber
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ValueNotes)
                sSQL &= " ) "
            End With
        Catch Ex As Exception
            ' On an exception the insert text is replaced by a call to the LogCriticalError
            ' procedure with this method's name, so a caller that runs the returned string runs
            ' that call instead of a half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>Returns a string containing the SQL necessary to UPDATE a QA_PropertyValueLine record.</summary>
    ''' --------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_QA_PropertyValueLine(ByVal typQA_PropertyValueLine As cls_QA_PropertyValueLine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typQA_PropertyValueLine
                ' Same guard as the insert: a zero MasterPropertyID reports and yields an empty
                ' string.
                If .MasterPropertyID = 0 Then
                    '.MasterPropertyID must be set before entering into the table.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[MasterPropertyID] cannot be zero.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " UPDATE [QA_PropertyValueLine] "
                sSQL &= " SET "
                ' PropertyValueID is written as well, so an update can move a line to a different
                ' parent.
                sSQL &= "  [PropertyValueID] = " & .PropertyValueID
                sSQL &= ", [MasterPropertyID] = " & .MasterPropertyID
                sSQL &= ", [LineNo] = " & .LineNo
                sSQL &= ", [ValueText] = " & typConnection.dbcConnector.Str2SQL(.ValueText)
                sSQL &= ", [ValueNumber] = " & .ValueNumber
                sSQL &= ", [ValueNotes] = " & typConnection.dbcConnector.Str2SQL(.ValueNotes)
                ' The row is found by ID alone; for ID 15 the text ends " WHERE  [ID]  = 15".
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= CStr(.ID)
            End With
        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>Returns a string containing the SQL necessary to Delete the QA_PropertyValueLine records
    ''' of a property value.</summary>
    ''' --------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Delete_QA_PropertyValueLine(ByVal lPropertyValueID As Long, ByVal typConnection As IConnectionVars) As String
        ' This overload is chosen by a Long argument and removes every line of one parent;
        ' SavePropertyValueLines uses it to clear the stored lines before inserting.
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [QA_PropertyValueLine] "
            sSQL &= " WHERE "
            sSQL &= " [PropertyValueID] = " & lPropertyValueID
        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>Returns a string containing the SQL necessary to Delete a QA_PropertyValueLine record.</summary>
    ''' --------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Delete_QA_PropertyValueLine(ByVal typQA_PropertyValueLine As cls_QA_PropertyValueLine, _
                                            ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' This overload is chosen by a line object and removes the single row with that
            ' object's ID.
            sSQL = " DELETE [QA_PropertyValueLine] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typQA_PropertyValueLine.ID
        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>Returns a string containing the SQL necessary to SELECT from the QA_PropertyValueLine table.</summary>
    ''' <remarks>Accepts string detailing where condition</remarks>
    ''' --------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_QA_PropertyValueLine(ByVal typConnection As IConnectionVars, _
                                            Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            ' Column names and aliases here must match the names Populate_QA_PropertyValueLine
            ' reads from each row.
            sSQL = " SELECT "
            sSQL &= "  PVL.[ID] "
            sSQL &= ", PVL.[PropertyValueID] "
            sSQL &= ", PVL.[MasterPropertyID] "
            sSQL &= ", PVL.[LineNo] "
            sSQL &= ", PRM_CAT.Code AS [CategoryText] "
            sSQL &= ", MP.[Property] "
            sSQL &= ", MP.[Description] "
            sSQL &= ", PVL.[ValueText] "
            sSQL &= ", PVL.[ValueNumber] "
            sSQL &= ", PVL.[ValueNotes] "
            sSQL &= " FROM [QA_PropertyValueLine] PVL "
            ' LEFT JOINs keep line rows that have no matching master property or category, with
            ' those columns null.
            sSQL &= " LEFT JOIN QA_MasterProperties MP ON MP.ID = PVL.[MasterPropertyID] "
            ' Limiting the join to Param rows of the QA_PROPERTY_CATEGORY_GROUP group keeps codes
            ' from other parameter groups out of CategoryText even when their IDs match.
            sSQL &= " LEFT JOIN [Param] PRM_CAT ON MP.[CategoryPID] = PRM_CAT.ID AND PRM_CAT.[Param] = 'QA_PROPERTY_CATEGORY_GROUP' "
            ' The condition is appended raw after the joins, so it must start with a space and its
            ' own WHERE keyword, as LoadPropertyValueLines passes it. The empty default selects
            ' every line.
            sSQL &= sCondition
        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary> Populates and returns a QA_PropertyValueLine business object </summary>
    ''' <returns>cls_QA_PropertyValueLine</returns>
    ''' --------------------------------------------------------------------------------------------------------
    Public Shared Function GetQA_PropertyValueLine(ByVal sSearchClause As String, _
                                            ByVal typConnection As IConnectionVars) As cls_QA_PropertyValueLine
        ' Starts as a blank instance, so an exception still returns an object rather than Nothing.
        Dim typQA_PropertyValueLine As New cls_QA_PropertyValueLine
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_QA_PropertyValueLine(typConnection, sSearchClause)
            ' sSearchClause becomes the raw condition of the SELECT, and only row 0 is turned into
            ' an object; extra matching rows are ignored, and no match gives the blank instance.
            typQA_PropertyValueLine = Populate_QA_PropertyValueLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typQA_PropertyValueLine
    End Function

End Class
