' Loads, builds SQL for, and saves the pre-planned quantities that tie a stock order line to bin
' locations in the StockOrderPrePlanning table. GetStockOrderPrePlanningLines fills a DataView
' from a query stored in the grid settings, and Populate_StockOrderPrePlanning maps one row of
' such a view to an entity. SaveStockOrderPrePlanning walks a line's PrePlanningLines, picks the
' insert, update or delete builder for each entry, and runs each statement in a transaction the
' caller must already have begun. InsertStockOrderPrePlanning and UpdateStockOrderPrePlanning
' begin, commit or roll back their own transaction. When building fails, the GetSQL builders
' return an "EXEC LogCriticalError" call naming the method instead of an empty string.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection
Imports LANTAVIA

Public Class clsStockOrderPrePlanning

    ''' <summary>
    ''' The view must have ID, StockOrderLineID, BinLocationID and QtyPreBooked columns, and
    ''' QtyPreBooked fills Qty. iRow defaults to the first row.
    ''' </summary>
    Public Shared Function Populate_StockOrderPrePlanning(ByVal dtvLines As DataView, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_StockOrderPrePlanning

        Populate_StockOrderPrePlanning = New cls_StockOrderPrePlanning

        Try

            ' With no view or no table, the connector's stored exception is reported and a blank
            ' entity is returned.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            End If

            ' With 3 rows and iRow 3 the test fails and the blank entity is returned, so an
            ' out-of-range row is not an error.
            If dtvLines.Count > iRow Then

                With dtvLines.Item(iRow)

                    Populate_StockOrderPrePlanning.ID = .Item("ID")
                    Populate_StockOrderPrePlanning.StockOrderLineID = .Item("StockOrderLineID")
                    Populate_StockOrderPrePlanning.BinLocationID = .Item("BinLocationID")
                    Populate_StockOrderPrePlanning.Qty = .Item("QtyPreBooked")

                End With

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Runs one UPDATE in its own transaction. A failed execute or commit rolls back, reports and
    ''' returns False, and an exception also returns False after a rollback.
    ''' </summary>
    Public Shared Function UpdateStockOrderPrePlanning(ByVal typStockOrderPrePlanning As cls_StockOrderPrePlanning, ByVal typConnection As IConnectionVars) As Boolean

        UpdateStockOrderPrePlanning = False

        Try

            Dim sSQL As String = ""
            Dim bResult As Boolean

            bResult = typConnection.dbcConnector.BeginTransaction

            sSQL = GetSQL_Update_StockOrderPrePlanning(typStockOrderPrePlanning, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)



            ' The commit is tried only when the UPDATE succeeded, so a failure at either step
            ' leads to the one rollback path below.
            If bResult Then
                ' stock updates appear successfull - commit transaction
                bResult = typConnection.dbcConnector.CommitTransaction
            End If

            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            Return bResult

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Same flow as UpdateStockOrderPrePlanning, except that after reporting a failure it clears
    ''' the connector's stored exception.
    ''' </summary>
    Public Shared Function InsertStockOrderPrePlanning(ByVal typStockOrderPrePlanning As cls_StockOrderPrePlanning, ByVal typConnection As IConnectionVars) As Boolean

        InsertStockOrderPrePlanning = False

        Try

            Dim sSQL As String = ""
            Dim bResult As Boolean

            bResult = typConnection.dbcConnector.BeginTransaction

            sSQL = GetSQL_Insert_StockOrderPrePlanning(typStockOrderPrePlanning, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bResult Then
                ' stock updates appear successfull - commit transaction
                bResult = typConnection.dbcConnector.CommitTransaction
            End If

            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

            Return bResult

        Catch ex As Exception

            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    Public Shared Function GetSQL_Insert_StockOrderPrePlanning(ByVal typStockOrderPrePlanning As cls_StockOrderPrePlanning, ByVal typConnection As IConnectionVars) As String

        GetSQL_Insert_StockOrderPrePlanning = ""

        Try

            With typStockOrderPrePlanning

                GetSQL_Insert_StockOrderPrePlanning = " INSERT INTO [StockOrderPrePlanning] "
                GetSQL_Insert_StockOrderPrePlanning &= " ( "

                GetSQL_Insert_StockOrderPrePlanning &= "  [StockOrderLineID] "
                GetSQL_Insert_StockOrderPrePlanning &= ", [BinLocationID] "
                GetSQL_Insert_StockOrderPrePlanning &= ", [Qty] "

                GetSQL_Insert_StockOrderPrePlanning &= " ) "
                GetSQL_Insert_StockOrderPrePlanning &= " VALUES "
                GetSQL_Insert_StockOrderPrePlanning &= " ( "

                GetSQL_Insert_StockOrderPrePlanning &= "  " & typStockOrderPrePlanning.StockOrderLineID
                GetSQL_Insert_StockOrderPrePlanning &= ", " & typStockOrderPrePlanning.BinLocationID
                GetSQL_Insert_StockOrderPrePlanning &= ", " & typStockOrderPrePlanning.Qty

                GetSQL_Insert_StockOrderPrePlanning &= " ) "

            End With

        Catch ex As Exception

            ' Returning a LogCriticalError call instead of "" means a caller that runs the result
            ' logs the failure instead of running an empty command.
            GetSQL_Insert_StockOrderPrePlanning = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    Public Shared Function GetSQL_Update_StockOrderPrePlanning(ByVal typStockOrderPrePlanning As cls_StockOrderPrePlanning, ByVal typConnection As IConnectionVars) As String

        GetSQL_Update_StockOrderPrePlanning = ""

        Try

            With typStockOrderPrePlanning

                GetSQL_Update_StockOrderPrePlanning = " UPDATE [StockOrderPrePlanning] "
                GetSQL_Update_StockOrderPrePlanning &= " SET "

                GetSQL_Update_StockOrderPrePlanning &= "  [StockOrderLineID] = " & typStockOrderPrePlanning.StockOrderLineID
                GetSQL_Update_StockOrderPrePlanning &= ", [BinLocationID] = " & typStockOrderPrePlanning.BinLocationID
                GetSQL_Update_StockOrderPrePlanning &= ", [Qty] = " & typStockOrderPrePlanning.Qty

                GetSQL_Update_StockOrderPrePlanning &= " WHERE "
                GetSQL_Update_StockOrderPrePlanning &= " [ID] "
                GetSQL_Update_StockOrderPrePlanning &= " = "
                GetSQL_Update_StockOrderPrePlanning &= typStockOrderPrePlanning.ID

            End With

        Catch ex As Exception

            GetSQL_Update_StockOrderPrePlanning = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Deletes by ID only, written in the T-SQL form without FROM.
    ''' </summary>
    Public Shared Function GetSQL_Delete_StockOrderPrePlanning(ByVal typStockOrderPrePlanning As cls_StockOrderPrePlanning, ByVal typConnection As IConnectionVars) As String

        GetSQL_Delete_StockOrderPrePlanning = ""

        Try

            GetSQL_Delete_StockOrderPrePlanning = " DELETE [StockOrderPrePlanning] "
            GetSQL_Delete_StockOrderPrePlanning &= " WHERE "

            GetSQL_Delete_StockOrderPrePlanning &= " [ID] = " & typStockOrderPrePlanning.ID

        Catch ex As Exception

            GetSQL_Delete_StockOrderPrePlanning = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' There is no derived table here, so sCondition follows FROM directly, as in " WHERE
    ''' StockOrderLineID = 3", and it can use only the table's own column names.
    ''' </summary>
    Public Shared Function GetSQL_StockOrderPrePlanning(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_StockOrderPrePlanning = ""

        Try

            GetSQL_StockOrderPrePlanning = " SELECT "

            GetSQL_StockOrderPrePlanning &= "  [ID] "
            GetSQL_StockOrderPrePlanning &= ", [StockOrderLineID] "
            GetSQL_StockOrderPrePlanning &= ", [BinLocationID] "
            GetSQL_StockOrderPrePlanning &= ", [Qty] "
            GetSQL_StockOrderPrePlanning &= " FROM [StockOrderPrePlanning] "

            GetSQL_StockOrderPrePlanning &= sCondition

        Catch ex As Exception

            GetSQL_StockOrderPrePlanning = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing when the query reports an error. Otherwise it returns a view over the first
    ''' table, which may have no rows.
    ''' </summary>
    Public Shared Function GetStockOrderPrePlanningLines(ByVal lStockOrderID As Long, ByVal typConnection As IConnectionVars) As DataView

        Dim dtvPrePlanningLines As DataView = Nothing

        Try

            Dim sSQL As String
            sSQL = ""

            ' get SQL command from the grid settings
            sSQL = clsGridInfo.GetSQLStatement(" WHERE Name = " & typConnection.dbcConnector.Str2SQL("grdStockOrderPrePlanningLines"), typConnection).SQL_Statement

            ' replace generic values with actual values
            sSQL = sSQL.Replace("%LangID%", sysInfo.CurrentLanguageID)
            ' Every occurrence of each placeholder is replaced, and the order ID is converted to
            ' its text form before the replace.
            sSQL = sSQL.Replace("%StockOrderID%", lStockOrderID)

            ' get data
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' check for errors
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error

                    ' An error occurred
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                ' Rows or none: an empty view is still returned for binding.
                Case Else

                    gcmlFunction.SetDefault(dtsData, "")
                    gcmlFunction.MakeDefault(dtsData, "")
                    dtvPrePlanningLines = New DataView(dtsData.Tables(0))

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return dtvPrePlanningLines
    End Function

    ''' <summary>
    ''' No transaction is begun here, so the caller must have one open and must commit or roll back
    ''' based on the result. Only the line at iLineCounter is saved.
    ''' </summary>
    Public Shared Function SaveStockOrderPrePlanning(ByVal typStockOrder As cls_StockOrder, ByVal iLineCounter As Integer,
                                                     ByVal typConnection As IConnectionVars, ByVal bEditingReceipted As Boolean) As Boolean

        Try

            Dim bOK As Boolean
            Dim sSQL As String

            bOK = True

            sSQL = ""

            ' Save pre-planning lines placed on the order line
            For Each PrePlanLine In typStockOrder.StockOrderLines(iLineCounter).PrePlanningLines

                ' Each entry is stamped with the saved line's ID first, so inserts and updates
                ' point at the current line even when the line was just created.
                PrePlanLine.StockOrderLineID = typStockOrder.StockOrderLines(iLineCounter).ID

                ' A zero quantity removes a saved entry. An entry that was never saved (ID 0) has
                ' nothing to remove and is skipped.
                If PrePlanLine.Qty = 0 Then

                    If PrePlanLine.ID = 0 Then
                        Continue For
                    End If
                    sSQL = clsStockOrderPrePlanning.GetSQL_Delete_StockOrderPrePlanning(PrePlanLine, typConnection)

                ElseIf PrePlanLine.BinLocationID <= 0 Then
                    sSQL = clsStockOrderPrePlanning.GetSQL_Delete_StockOrderPrePlanning(PrePlanLine, typConnection)

                Else

                    ' ID 0 marks a new entry to insert; any other ID updates the existing row.
                    If PrePlanLine.ID = 0 Then
                        sSQL = clsStockOrderPrePlanning.GetSQL_Insert_StockOrderPrePlanning(PrePlanLine, typConnection) & vbNewLine
                    Else
                        sSQL = clsStockOrderPrePlanning.GetSQL_Update_StockOrderPrePlanning(PrePlanLine, typConnection) & vbNewLine
                    End If

                End If

                ' The first failing statement ends the loop and returns False. The statements run
                ' before it stay in the caller's open transaction until the caller decides.
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bOK = False Then
                    Exit For
                End If
            Next

            Return bOK

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' An exception returns False, so the caller takes the same path as for a failed
            ' statement.
            Return False

        End Try

    End Function

End Class
