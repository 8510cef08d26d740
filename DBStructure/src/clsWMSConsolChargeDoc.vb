' Maps rows of the WMS_ConsolChargeDoc table to cls_WMS_ConsolChargeDoc objects and back, using
' SQL text built by string concatenation. A fetch by ID turns the ID into a WHERE clause and hands
' it to the string overload of GetWMS_ConsolChargeDoc. That overload builds the SELECT, loads it
' through the connector's GetDataSet and lets Populate copy one row into the object. Writes build
' their statement with a GetSQL_ builder and pass it to the connector. Every method is Shared and
' keeps no state, and each one catches its own exceptions and passes them to
' chlHandler.Err_Handler, so callers get a default object, False or fallback SQL text instead of
' an exception.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities

Public Class clsWMSConsolChargeDoc
    ''' <summary>
    ''' Copies row lRow of the first table into a new object, following the DatasetIsEmpty result.
    ''' On error the handler gets the connector's last exception, and when there are no rows the
    ''' object keeps its defaults. Any failed conversion, such as a DBNull column or an lRow past
    ''' the last row, lands in the Catch, and the object is returned filled only up to that point.
    ''' </summary>
    Public Shared Function Populate_WMS_ConsolChargeDoc(dtsDataset As DataSet, typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_ConsolChargeDoc
        Dim typWMS_ConsolChargeDoc As New cls_WMS_ConsolChargeDoc

        Try
            Dim typRowState As LANTAVIA.Enums.TrueFalseErrorType  '' Return -1: Error, Return False: Contain Rows, Return True: No Rows

            typRowState = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case typRowState
                Case LANTAVIA.Enums.TrueFalseErrorType.Error_Ocurrs
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.False_Value
                    ' DataRowCollection indexes by Integer, so CInt narrows lRow; a value above
                    ' Integer.MaxValue throws OverflowException and ends in the Catch.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typWMS_ConsolChargeDoc.ID = CLng(.Item("ID"))
                        typWMS_ConsolChargeDoc.ConsolChargeID = CLng(.Item("ConsolChargeID"))
                        typWMS_ConsolChargeDoc.DocumentID = CLng(.Item("DocumentID"))
                        typWMS_ConsolChargeDoc.DocumentType = CInt(.Item("DocumentType"))
                    End With
                Case Else
                    ''
                    ''There is no row accorded with condition
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_ConsolChargeDoc
    End Function

    ''' <summary>
    ''' Runs the built UPDATE with ExecSQL, reports a False result with the connector's last
    ''' exception and returns that result. If building failed, the LogCriticalError fallback text is
    ''' what gets executed.
    ''' </summary>
    Public Shared Function UpdateWMS_ConsolChargeDoc(ByVal typWMS_ConsolChargeDoc As cls_WMS_ConsolChargeDoc, typConnection As IConnectionVars) As Boolean
        Dim bolReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_WMS_ConsolChargeDoc(typWMS_ConsolChargeDoc, typConnection)
            bolReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bolReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolReturn
    End Function

    ''' <summary>
    ''' This method runs the insert through ExecTransaction, and a False result is returned without
    ''' a handler call; only a thrown exception reaches the handler.
    ''' </summary>
    Public Shared Function InsertWMS_ConsolChargeDoc(ByVal typWMS_ConsolChargeDoc As cls_WMS_ConsolChargeDoc, typConnection As IConnectionVars) As Boolean
        Dim bolReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_WMS_ConsolChargeDoc(typWMS_ConsolChargeDoc, typConnection)
            bolReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolReturn
    End Function

    ''' <summary>
    ''' ID is not in the column list, so the object's ID is never written by the insert. For
    ''' example, values 7, 120 and 3 give "INSERT INTO [WMS_ConsolChargeDoc] ( [ConsolChargeID],
    ''' [DocumentID], [DocumentType] ) VALUES ( 7, 120, 3 )", apart from spacing.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_ConsolChargeDoc(ByVal typWMS_ConsolChargeDoc As cls_WMS_ConsolChargeDoc, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWMS_ConsolChargeDoc
                sSQL = " INSERT INTO [WMS_ConsolChargeDoc] "
                sSQL &= " ( "
                sSQL &= "  [ConsolChargeID] "
                sSQL &= ", [DocumentID] "
                sSQL &= ", [DocumentType] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .ConsolChargeID
                sSQL &= ", " & .DocumentID
                sSQL &= ", " & .DocumentType
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets an executable call such as "EXEC LogCriticalError
            ' 'GetSQL_Insert_WMS_ConsolChargeDoc'" rather than an empty string, so whoever runs
            ' the result runs that call.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Sets the three data columns and matches the row on ID, so ID must belong to an existing row;
    ''' an ID that matches no row updates nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_ConsolChargeDoc(ByVal typWMS_ConsolChargeDoc As cls_WMS_ConsolChargeDoc, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWMS_ConsolChargeDoc
                sSQL = " UPDATE [WMS_ConsolChargeDoc] "
                sSQL &= " SET "
                sSQL &= "  [ConsolChargeID] = " & .ConsolChargeID
                sSQL &= ", [DocumentID] = " & .DocumentID
                sSQL &= ", [DocumentType] = " & .DocumentType
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            ' Same fallback as the insert builder, carrying this method's name.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Only returns the DELETE text; nothing in this method executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_ConsolChargeDoc(ByVal typWMS_ConsolChargeDoc As cls_WMS_ConsolChargeDoc, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [WMS_ConsolChargeDoc] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typWMS_ConsolChargeDoc.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended right after the FROM clause, so it must bring its own leading space
    ''' and keyword, for example " WHERE [DocumentID] = 120". The empty default selects every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ConsolChargeDoc(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ConsolChargeID] "
            sSQL &= ", [DocumentID] "
            sSQL &= ", [DocumentType] "
            sSQL &= " FROM [WMS_ConsolChargeDoc] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' A Long argument selects this overload, which turns the ID into a clause and defers to the
    ''' string version; ID 42 becomes " WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetWMS_ConsolChargeDoc(ByVal lWMS_ConsolChargeDocID As Long, typConnection As IConnectionVars) As cls_WMS_ConsolChargeDoc
        Dim typWMS_ConsolChargeDoc As New cls_WMS_ConsolChargeDoc

        Try
            typWMS_ConsolChargeDoc = GetWMS_ConsolChargeDoc(" WHERE [ID] = " & lWMS_ConsolChargeDocID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_ConsolChargeDoc
    End Function

    ''' <summary>
    ''' Only row 0 of the result is populated, so extra matching rows are ignored, and a clause that
    ''' matches nothing yields a default object.
    ''' </summary>
    Public Shared Function GetWMS_ConsolChargeDoc(ByVal sSearchClause As String, typConnection As IConnectionVars) As cls_WMS_ConsolChargeDoc
        Dim typWMS_ConsolChargeDoc As New cls_WMS_ConsolChargeDoc

        Try
            Dim dtsDataset As DataSet
            Dim sSQL As String = ""

            sSQL = GetSQL_WMS_ConsolChargeDoc(typConnection, sSearchClause)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            typWMS_ConsolChargeDoc = Populate_WMS_ConsolChargeDoc(dtsDataset, typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_ConsolChargeDoc
    End Function


End Class
