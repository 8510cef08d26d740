''' <summary>
''' Maps rows of the POSClickFunction table to cls_POSClickFunction entities and writes them back,
''' building each SQL statement as a string and running it through the connector and error handler
''' carried by the IConnectionVars argument. Reads go from GetPOSClickFunction or
''' GetPOSClickFunctionList to GetSQL_POSClickFunction for the SELECT text, then to the connector's
''' GetDataSet, then to Populate_POSClickFunctionList, which marks each entity Unchanged. Writes
''' start at SavePOSClickFunctions, which sends each entity by its State to the insert, update or
''' delete routine, and those call the GetSQL_ builders and ExecTransaction. Deleting here detaches
''' a row by zeroing its reference columns, the same effect RemovePOSClickFunctionsLinksForControl
''' has on every row tied to one control. Exceptions are caught and passed to the handler, and each
''' method then returns its default value.
''' </summary>
Public Class clsPOSClickFunction

    ''' <summary>
    ''' Builds one entity per row of the first table, in row order. The connector's emptiness check
    ''' picks the path: on Error it reports the connector's stored exception, and on True it returns
    ''' an empty list. If reading a row throws, for example because a column is missing, the
    ''' exception is reported and the list keeps the rows read before it.
    ''' </summary>
    Public Shared Function Populate_POSClickFunctionList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional iRow As Integer = 0) As List(Of LANTAVIA.Entities.cls_POSClickFunction)
        Dim objReturn As New List(Of LANTAVIA.Entities.cls_POSClickFunction)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    'Nothing to return
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    For Each drwDatarow As DataRow In dtsDataset.Tables(0).Rows
                        Dim objPOSClickFunction As New LANTAVIA.Entities.cls_POSClickFunction
                        With objPOSClickFunction
                            ' ID and the next three columns are assigned from Object by implicit
                            ' conversion, so a DBNull in any of them throws and ends the loop
                            ' through the Catch.
                            .ID = drwDatarow("ID")
                            .ReferenceID = drwDatarow.Item("ReferenceID")
                            .ReferenceTypeID = drwDatarow.Item("ReferenceTypeID")
                            .Sequence = drwDatarow.Item("Sequence")
                            ' ToString on DBNull gives an empty string, so null text columns come
                            ' back as "" rather than failing.
                            .ClickFunction = drwDatarow.Item("ClickFunction").ToString
                            .ApplyToObject = drwDatarow.Item("ApplyToObject").ToString
                            ' A null LastUpdated leaves the entity's own default in place instead
                            ' of throwing in CDate.
                            If Not IsDBNull(drwDatarow("LastUpdated")) Then
                                .LastUpdated = CDate(drwDatarow("LastUpdated"))
                            End If
                            ' Marking the entity Unchanged means SavePOSClickFunctions writes
                            ' nothing for it until a caller changes its State.
                            .State = LANTAVIA.Enums.ePOSObjectState.Unchanged
                            objReturn.Add(objPOSClickFunction)
                        End With
                        drwDatarow = Nothing
                    Next
                Case Else
                    'Not a possible return value

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return objReturn
    End Function

    ''' <summary>
    ''' Overwrites the row whose ID matches the entity, using the text from
    ''' GetSQL_Update_POSClickFunction. The result is ExecTransaction's Boolean, and when that is
    ''' False the connector's stored error is also reported.
    ''' </summary>
    Public Shared Function UpdatePOSClickFunction(ByVal typPOSClickFunction As LANTAVIA.Entities.cls_POSClickFunction, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_POSClickFunction(typPOSClickFunction, typConnection)
            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If blnReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Inserts the entity as a new row. ID is not part of the statement and is not read back
    ''' afterwards, so the entity keeps whatever ID it had before the call.
    ''' </summary>
    Public Shared Function InsertPOSClickFunction(ByVal typPOSClickFunction As LANTAVIA.Entities.cls_POSClickFunction, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_POSClickFunction(typPOSClickFunction, typConnection)
            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If blnReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Detaches rather than removes: the row stays in the table with both reference columns set to
    ''' 0, written through the ordinary update statement. The caller's entity is changed even when
    ''' the write fails.
    ''' </summary>
    Public Shared Function DeletePOSClickFunction(ByVal typPOSClickFunction As LANTAVIA.Entities.cls_POSClickFunction, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            ' These assignments must come before the SQL is built, because the update builder
            ' reads both fields from this same object.
            typPOSClickFunction.ReferenceTypeID = 0
            typPOSClickFunction.ReferenceID = 0
            sSQL = GetSQL_Update_POSClickFunction(typPOSClickFunction, typConnection)
            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If blnReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Issues a single UPDATE that matches both reference columns, so a row that matches only one
    ''' of them is left alone. For example, ID 12 with type 3 gives WHERE [ReferenceID] = 12 AND
    ''' [ReferenceTypeID] = 3. Int64 values concatenate as plain digits, so no quoting is needed.
    ''' </summary>
    Public Shared Function RemovePOSClickFunctionsLinksForControl(lPOSReferenceID As Int64, lPOSReferenceTypeID As Int64, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        'Remove the reference info from all the links associated with the control, BEFORE deleting the control
        Try
            Dim sSQL As String = ""
            sSQL = " UPDATE [POSClickFunction] "
            sSQL &= " SET [ReferenceID] = 0, "
            sSQL &= " [ReferenceTypeID] = 0 "
            sSQL &= " WHERE [ReferenceID] = " & lPOSReferenceID
            sSQL &= " AND [ReferenceTypeID] = " & lPOSReferenceTypeID
            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If blnReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Added entities are stamped with the control's reference ID and type before insert, while
    ''' Modified and Deleted ones keep their own references. No State is reset afterwards, so
    ''' passing the same list again repeats every write. Unchanged items fall to Case Else and leave
    ''' blnReturn as it was.
    ''' </summary>
    Public Shared Function SavePOSClickFunctions(lPOSReferenceID As Int64, lPOSReferenceTypeID As Int64, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, lstClickFunctions As List(Of LANTAVIA.Entities.cls_POSClickFunction)) As Boolean
        Dim blnReturn As Boolean = False
        Dim blnFailed As Boolean = False
        Try

            ' Each write reports its own failure to the handler. The value returned is False if
            ' any item written fails, and an empty list, or one with no pending changes, returns
            ' False.
            For Each objClickFunction As LANTAVIA.Entities.cls_POSClickFunction In lstClickFunctions
                Select Case objClickFunction.State
                    Case LANTAVIA.Enums.ePOSObjectState.Added
                        objClickFunction.ReferenceID = lPOSReferenceID
                        objClickFunction.ReferenceTypeID = lPOSReferenceTypeID
                        blnReturn = InsertPOSClickFunction(objClickFunction, typConnection)
                        ' OrElse keeps a failure sticky. For Added ok, Modified failing and
                        ' Deleted ok, blnReturn ends True but blnFailed stays True, so the result
                        ' is False.
                        blnFailed = blnFailed OrElse Not blnReturn
                    Case LANTAVIA.Enums.ePOSObjectState.Modified
                        blnReturn = UpdatePOSClickFunction(objClickFunction, typConnection)
                        blnFailed = blnFailed OrElse Not blnReturn
                    Case LANTAVIA.Enums.ePOSObjectState.Deleted
                        blnReturn = DeletePOSClickFunction(objClickFunction, typConnection)
                        blnFailed = blnFailed OrElse Not blnReturn
                    Case Else
                        'shouldn't happen
                End Select
            Next
            Return blnReturn AndAlso Not blnFailed

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception. Items written before it stay written, and the result
        ' reflects only those writes.
        Return blnReturn AndAlso Not blnFailed
    End Function

    ''' <summary>
    ''' Numbers are concatenated directly, and the text fields go through the connector's Str2SQL.
    ''' LastUpdated is taken from the server's getdate(), so the entity's own LastUpdated value is
    ''' never sent.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSClickFunction(ByVal typPOSClickFunction As LANTAVIA.Entities.cls_POSClickFunction, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sReturn As String = ""
        Try
            With typPOSClickFunction
                sReturn = " INSERT INTO [POSClickFunction] "
                sReturn &= " ( "
                sReturn &= "  [ReferenceID] "
                sReturn &= ", [ReferenceTypeID] "
                sReturn &= ", [Sequence] "
                sReturn &= ", [ClickFunction] "
                sReturn &= ", [ApplyToObject] "
                sReturn &= ", [LastUpdated] "
                sReturn &= " ) "
                sReturn &= " VALUES "
                sReturn &= " ( "
                sReturn &= "  " & .ReferenceID
                sReturn &= ", " & .ReferenceTypeID
                sReturn &= ", " & .Sequence
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.ClickFunction)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.ApplyToObject)
                sReturn &= ", getdate() "
                sReturn &= " ) "

            End With

        Catch ex As Exception
            ' On failure the caller still receives runnable text. Executing it calls
            ' LogCriticalError with this method's name instead of running a half-built insert.
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Rewrites all five data columns and stamps server time. For example, ID 7 with Sequence 2
    ''' yields "... [Sequence] = 2 ... WHERE [ID] = 7", so only that one row can change.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSClickFunction(ByVal typPOSClickFunction As LANTAVIA.Entities.cls_POSClickFunction, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sReturn As String = ""
        Try
            With typPOSClickFunction
                sReturn = " UPDATE [POSClickFunction] "
                sReturn &= " SET "
                sReturn &= "  [ReferenceID] = " & .ReferenceID
                sReturn &= ", [ReferenceTypeID] = " & .ReferenceTypeID
                sReturn &= ", [Sequence] = " & .Sequence
                sReturn &= ", [ClickFunction] = " & typConnection.dbcConnector.Str2SQL(.ClickFunction)
                sReturn &= ", [ApplyToObject] = " & typConnection.dbcConnector.Str2SQL(.ApplyToObject)
                sReturn &= ", [LastUpdated] = getdate() "

                sReturn &= " WHERE "
                sReturn &= " [ID] "
                sReturn &= " = "
                sReturn &= .ID
            End With

        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Builds a statement that removes the row by ID outright, unlike DeletePOSClickFunction, which
    ''' only clears the references.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSClickFunction(ByVal typPOSClickFunction As LANTAVIA.Entities.cls_POSClickFunction, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sReturn As String = ""
        Try
            sReturn = " DELETE [POSClickFunction] "
            sReturn &= " WHERE "
            sReturn &= " [ID] = " & typPOSClickFunction.ID
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim with no separator, so it must begin with a space and carry
    ''' its own WHERE or ORDER BY. Left empty, it selects every row. The column names here must
    ''' match the ones Populate_POSClickFunctionList reads.
    ''' </summary>
    Public Shared Function GetSQL_POSClickFunction(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sReturn As String = ""
        Try
            sReturn = " SELECT "
            sReturn &= "  [ID] "
            sReturn &= ", [ReferenceID] "
            sReturn &= ", [ReferenceTypeID] "
            sReturn &= ", [Sequence] "
            sReturn &= ", [ClickFunction] "
            sReturn &= ", [ApplyToObject] "
            sReturn &= ", [LastUpdated] "
            sReturn &= " FROM [POSClickFunction] "
            sReturn &= sCondition
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Forwards to the string overload with " WHERE [ID] = n", so the lookup, the fallback and the
    ''' error handling all come from that overload.
    ''' </summary>
    Public Shared Function GetPOSClickFunction(ByVal lPOSClickFunctionID As Int64, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_POSClickFunction
        Dim objReturn As New LANTAVIA.Entities.cls_POSClickFunction
        Try
            objReturn = GetPOSClickFunction(" WHERE [ID] = " & lPOSClickFunctionID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return objReturn
    End Function

    ''' <summary>
    ''' Returns the first row produced by the clause. No ordering is added, so when several rows
    ''' match, the one chosen depends on the ORDER BY the caller supplies, if any. No match and a
    ''' caught error both return a new blank entity, so a caller can only tell the two apart through
    ''' the handler.
    ''' </summary>
    Public Shared Function GetPOSClickFunction(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_POSClickFunction
        Dim lstPOSClickFunctions As New List(Of LANTAVIA.Entities.cls_POSClickFunction)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_POSClickFunction(typConnection, sSearchClause)
            lstPOSClickFunctions = Populate_POSClickFunctionList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
            If lstPOSClickFunctions.Count > 0 Then
                Return lstPOSClickFunctions(0)
            Else
                Return New LANTAVIA.Entities.cls_POSClickFunction
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New LANTAVIA.Entities.cls_POSClickFunction
    End Function

    ''' <summary>
    ''' Returns every matching row in query order, or an empty list when nothing matches or an error
    ''' is reported along the way.
    ''' </summary>
    Public Shared Function GetPOSClickFunctionList(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_POSClickFunction)
        Dim objReturn As New List(Of LANTAVIA.Entities.cls_POSClickFunction)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_POSClickFunction(typConnection, sSearchClause)
            objReturn = Populate_POSClickFunctionList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return objReturn
    End Function

End Class
