' Maps rows of the WMS_PutAwayLine table to cls_WMS_PutAwayLine objects and back, building SELECT,
' INSERT, UPDATE and DELETE text by string concatenation and running it through the connection's
' dbcConnector. Reads go from GetWMS_PutAwayLines through GetSQL_WMS_PutAwayLine into
' Populate_WMS_PutAwayLines. Writes go from the Update and Insert methods through their matching
' GetSQL_ builder into ExecSQL. SavePutAwayLines replaces a put-away's whole line set by deleting
' every line with its PutAwayID and then inserting each line again. Exceptions are passed to
' typConnection.chlHandler.Err_Handler, and the methods return a default value (empty object,
' empty list or view, False, or a LogCriticalError statement) instead of rethrowing.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary

Public Class clsPutAwayLine

    ''' <summary>
    ''' Copies row iRow (the first row by default) of the view into a new object. A Nothing view or
    ''' table is reported with the connector's last error. A value that cannot convert to its
    ''' property's type, such as DBNull, throws; that exception is reported and the object is
    ''' returned partly filled.
    ''' </summary>
    Public Shared Function Populate_WMS_PutAwayLine(ByVal dtvView As DataView, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_WMS_PutAwayLine
        Dim typWMS_PutAwayLine As New cls_WMS_PutAwayLine
        Try
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                ' Example: with 3 rows, iRow = 2 reads the last row, while iRow = 3 skips reading
                ' and returns an object with default field values.
                If dtvView.Count > iRow Then
                    With dtvView(iRow)
                        typWMS_PutAwayLine.ID = .Item("ID")
                        typWMS_PutAwayLine.ProductID = .Item("ProductID")
                        typWMS_PutAwayLine.UOMID = .Item("UOMID")
                        typWMS_PutAwayLine.StockQty = .Item("StockQty")
                        typWMS_PutAwayLine.PickedQty = .Item("PickedQty")
                        typWMS_PutAwayLine.PutAwayID = .Item("PutAwayID")
                        typWMS_PutAwayLine.PrincipalID = .Item("PrincipalID")
                    End With
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_PutAwayLine
    End Function

    ''' <summary>
    ''' Returns ExecSQL's Boolean. On False the connector's last error is passed to the handler, so
    ''' callers only need to check the return value.
    ''' </summary>
    Public Shared Function UpdateWMS_PutAwayLine(ByVal typWMS_PutAwayLine As cls_WMS_PutAwayLine, ByVal typConnection As IConnectionVars) As Boolean
        ' Starts as False so that an exception caught below leaves the function returning False.
        UpdateWMS_PutAwayLine = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_WMS_PutAwayLine(typWMS_PutAwayLine, typConnection)
            UpdateWMS_PutAwayLine = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not UpdateWMS_PutAwayLine Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Works like UpdateWMS_PutAwayLine with the INSERT text. ID is not part of the statement, so
    ''' any ID already set on the object is ignored.
    ''' </summary>
    Public Shared Function InsertWMS_PutAwayLine(ByVal typWMS_PutAwayLine As cls_WMS_PutAwayLine, ByVal typConnection As IConnectionVars) As Boolean
        InsertWMS_PutAwayLine = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_WMS_PutAwayLine(typWMS_PutAwayLine, typConnection)
            InsertWMS_PutAwayLine = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not InsertWMS_PutAwayLine Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Values are appended unquoted, so each field must render as a numeric literal. For example,
    ''' ProductID 12, UOMID 3, StockQty 5, PickedQty 0, PutAwayID 7 and PrincipalID 1 give VALUES (
    ''' 12, 3, 5, 0, 7, 1 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_PutAwayLine(ByVal typWMS_PutAwayLine As cls_WMS_PutAwayLine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL = ""
        Try
            With typWMS_PutAwayLine
                sSQL = " INSERT INTO [WMS_PutAwayLine] "
                sSQL += " ( "
                sSQL += "  [ProductID] "
                sSQL += ", [UOMID] "
                sSQL += ", [StockQty] "
                sSQL += ", [PickedQty] "
                sSQL += ", [PutAwayID] "
                sSQL += ", [PrincipalID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .ProductID
                sSQL += ", " & .UOMID
                sSQL += ", " & .StockQty
                sSQL += ", " & .PickedQty
                sSQL += ", " & .PutAwayID
                sSQL += ", " & .PrincipalID
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text calls LogCriticalError with this method's name, so a
            ' caller that executes the result runs that call instead of an empty statement. The
            ' other GetSQL_ builders follow the same pattern.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_WMS_PutAwayLine = sSQL
    End Function

    ''' <summary>
    ''' Overwrites every column except ID in the rows whose ID matches, so the object must be fully
    ''' populated, not just the changed fields. For example, ID 42 ends the text with WHERE [ID] =
    ''' 42.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_PutAwayLine(ByVal typWMS_PutAwayLine As cls_WMS_PutAwayLine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL = ""
        Try
            With typWMS_PutAwayLine
                sSQL = " UPDATE [WMS_PutAwayLine] "
                sSQL += " SET "
                sSQL += "  [ProductID] = " & .ProductID
                sSQL += ", [UOMID] = " & .UOMID
                sSQL += ", [StockQty] = " & .StockQty
                sSQL += ", [PickedQty] = " & .PickedQty
                sSQL += ", [PutAwayID] = " & .PutAwayID
                sSQL += ", [PrincipalID] = " & .PrincipalID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' Uses &= because the right operand is the bare ID value; += would make Visual
                ' Basic attempt numeric addition against the SQL text.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_WMS_PutAwayLine = sSQL
    End Function

    ''' <summary>
    ''' Targets all lines of one put-away at once. For example, lPutAwayID 7 gives DELETE
    ''' [WMS_PutAwayLine] WHERE [PutAwayID] = 7. The text is only returned, not executed.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_PutAwayLines(ByVal lPutAwayID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [WMS_PutAwayLine] "
            sSQL += " WHERE "
            sSQL += " [PutAwayID] = " & lPutAwayID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Delete_WMS_PutAwayLines = sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must bring its own keyword, as
    ''' in " WHERE [PutAwayID] = 7". Leaving it empty selects every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_PutAwayLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [ProductID] "
            sSQL += ", [UOMID] "
            sSQL += ", [StockQty] "
            sSQL += ", [PickedQty] "
            sSQL += ", [PutAwayID] "
            sSQL += ", [PrincipalID] "
            sSQL += " FROM [WMS_PutAwayLine] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_WMS_PutAwayLine = sSQL
    End Function

    ''' <summary>
    ''' Reads lines for display from the stored statement template named grdStockPutawayProduct
    ''' rather than GetSQL_WMS_PutAwayLine, so the returned columns are whatever that template
    ''' selects.
    ''' </summary>
    Public Shared Function GetPutAwayLines(ByVal lPutawayID As Long, ByVal typConnection As IConnectionVars) As DataView
        Dim dtvView As New DataView()
        Try
            Dim typSQLStatement As cls_SQLStatements = clsGridInfo.GetSQLStatement(" WHERE Name = 'grdStockPutawayProduct'", typConnection)
            ' Tokens are replaced as plain text, so every occurrence of %PutAwayID% in the
            ' template receives the ID. %IsSelected% is always set to 0.
            Dim sSQL As String = typSQLStatement.SQL_Statement.Replace("%PutAwayID%", lPutawayID)
            sSQL = sSQL.Replace("%LangID%", sysInfo.CurrentLanguageID)
            sSQL = sSQL.Replace("%IsSelected%", 0)
            ' ORDER BY is appended after substitution, so the template's own text must not already
            ' end in an ORDER BY clause.
            sSQL &= " ORDER BY " & typSQLStatement.Order_By
            ' If any step above throws, the empty DataView created at the start is returned
            ' instead.
            dtvView = typConnection.dbcConnector.GetDataView(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvView
    End Function

    ''' <summary>
    ''' Returns an empty list when building or reading fails, so callers can iterate the result
    ''' without a Nothing check.
    ''' </summary>
    Public Shared Function GetWMS_PutAwayLines(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_PutAwayLine)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_PutAwayLine(typConnection, sSearchClause)
            Return Populate_WMS_PutAwayLines(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New List(Of cls_WMS_PutAwayLine)
    End Function

    ''' <summary>
    ''' Converts each row of the first table into an object, in row order. A Nothing or table-less
    ''' DataSet is reported with the connector's last error and yields an empty list. An exception
    ''' in the middle of the loop keeps the lines already added, so a partial list can be returned.
    ''' </summary>
    Public Shared Function Populate_WMS_PutAwayLines(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_PutAwayLine)
        Dim lstWMS_PutAwayLines As New List(Of cls_WMS_PutAwayLine)
        Try
            If dtsDataset Is Nothing OrElse dtsDataset.Tables.Count <= 0 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                Dim typWMS_PutAwayLine As cls_WMS_PutAwayLine
                With dtsDataset.Tables(0)
                    For Each oRow As DataRow In .Rows
                        typWMS_PutAwayLine = New cls_WMS_PutAwayLine
                        typWMS_PutAwayLine.ID = oRow.Item("ID")
                        typWMS_PutAwayLine.ProductID = oRow.Item("ProductID")
                        typWMS_PutAwayLine.UOMID = oRow.Item("UOMID")
                        typWMS_PutAwayLine.StockQty = oRow.Item("StockQty")
                        typWMS_PutAwayLine.PickedQty = oRow.Item("PickedQty")
                        typWMS_PutAwayLine.PutAwayID = oRow.Item("PutAwayID")
                        typWMS_PutAwayLine.PrincipalID = oRow.Item("PrincipalID")
                        lstWMS_PutAwayLines.Add(typWMS_PutAwayLine)
                    Next
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstWMS_PutAwayLines
    End Function

    ''' <summary>
    ''' Replaces the stored lines of a put-away: the delete runs first, so lines dropped from
    ''' typPutAway.Lines disappear, and then each remaining line is inserted. Each statement is
    ''' passed to ExecTransaction on its own. The method returns False when the delete or any insert
    ''' fails, and it does not remove inserts that succeeded before the failure.
    ''' </summary>
    Public Shared Function SavePutAwayLines(ByVal typPutAway As cls_WMS_PutAway, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Delete_WMS_PutAwayLines(typPutAway.ID, typConnection)
            Dim bCommitTrans As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bCommitTrans Then
                Return False
            End If

            ' With no lines the loop is skipped, and the result is the delete's success, leaving
            ' the put-away with no stored lines.
            For i As Integer = 0 To typPutAway.Lines.Count - 1
                ' Writes the header ID into each line before its INSERT is built, so callers need
                ' not set PutAwayID on new lines.
                typPutAway.Lines(i).PutAwayID = typPutAway.ID
                sSQL = GetSQL_Insert_WMS_PutAwayLine(typPutAway.Lines(i), typConnection)
                bCommitTrans = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not bCommitTrans Then
                    Exit For
                End If
            Next
            Return bCommitTrans
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class
