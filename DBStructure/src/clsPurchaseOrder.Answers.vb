' Builds the SQL for reading, inserting, updating and deleting purchase order answer rows, turns
' one DataView row into a cls_PurchaseOrderAnswer, and saves all answers of a purchase order.
' GetSQL_PurchaseOrderAnswer selects the same six columns that Populate_PurchaseOrderAnswer reads.
' SavePurchaseOrderAnswers deletes every stored answer of the order first. It then walks order
' lines, batch detail lines and answers, stamping each answer with its parent IDs before building
' and running its insert. Each SQL builder reports a failure through chlHandler and returns an
' EXEC LogCriticalError call in place of its statement.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports AdvancedTextBox

Partial Public Class clsPurchaseOrder
    Implements iGetDetails

End Class

Public Class clsPurchaseOrderAnswer
    ''' <summary>
    ''' Loads the values from the data view into a new cls_PurchaseOrderAnswer object
    ''' </summary>
    Public Shared Function Populate_PurchaseOrderAnswer(ByVal dtvLines As DataView, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_PurchaseOrderAnswer
        ' The object is created before the Try, so a null view, an out-of-range row or a
        ' conversion error still returns an answer, holding only whatever fields were set.
        Dim typThisPurchaseOrderAnswer As New cls_PurchaseOrderAnswer
        Try

            ' There is no thrown exception here, so the connector's last exception is what gets
            ' reported.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                With dtvLines
                    ' An out-of-range iRow is not an error. For example, with Count 2 and iRow 2
                    ' the object comes back with default values and nothing is reported.
                    If .Count > iRow Then
                        With .Item(iRow)
                            ' CLng and CDbl throw on DBNull. If QuestionID is null, then ID,
                            ' PurchaseOrderID and PurchaseOrderBatchDetailID are already filled
                            ' while the rest stay at their defaults.
                            typThisPurchaseOrderAnswer.ID = CLng(.Item("ID"))
                            typThisPurchaseOrderAnswer.PurchaseOrderID = CLng(.Item("PurchaseOrderID"))
                            typThisPurchaseOrderAnswer.PurchaseOrderBatchDetailID = CLng(.Item("PurchaseOrderBatchDetailID"))
                            typThisPurchaseOrderAnswer.QuestionID = CLng(.Item("QuestionID"))
                            typThisPurchaseOrderAnswer.NumericAnswer = CDbl(.Item("NumericAnswer"))
                            typThisPurchaseOrderAnswer.TextAnswer = .Item("TextAnswer").ToString()
                        End With
                    End If
                End With

            End If
        Catch ex As Exception
            ' The error is reported, not rethrown, so callers cannot tell a partly filled object
            ' from a complete one.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typThisPurchaseOrderAnswer
    End Function

    ''' <summary>
    ''' returns the insert sql for the cls_PurchaseOrderAnswer object 
    ''' </summary>
    Public Shared Function GetSQL_Insert_PurchaseOrderAnswer(ByVal typPurchaseOrderAnswer As cls_PurchaseOrderAnswer, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPurchaseOrderAnswer
                ' ID is not in the column list, so the object's ID is never written by an insert.
                sSQL = " INSERT INTO [PurchaseOrderAnswer] "
                sSQL &= " ( "
                sSQL &= "  [PurchaseOrderID] "
                sSQL &= ", [PurchaseOrderBatchDetailID] "
                sSQL &= ", [QuestionID] "
                sSQL &= ", [NumericAnswer] "
                sSQL &= ", [TextAnswer] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' The numeric IDs are concatenated unquoted, straight into the VALUES list.
                sSQL &= "  " & .PurchaseOrderID
                sSQL &= ", " & .PurchaseOrderBatchDetailID
                sSQL &= ", " & .QuestionID
                ' The invariant culture keeps '.' as the decimal separator. 2.5 stays "2.5"
                ' instead of "2,5", which would read as two separate values in the list.
                sSQL &= ", " & .NumericAnswer.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' TextAnswer is the only value passed through Str2SQL.
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextAnswer)
                sSQL &= " ) "

            End With
        Catch ex As Exception
            ' The caller receives a runnable statement naming this method rather than a half-built
            ' INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' returns the update string for the cls_PurchaseOrderAnswer table
    ''' </summary>
    ''' <param name="typPurchaseOrderAnswer">cls_PurchaseOrderAnswer object</param>
    ''' <param name="typConnection">LANTAVIA.Interfaces.IConnectionVars object</param>
    Public Shared Function GetSQL_Update_PurchaseOrderAnswer(ByVal typPurchaseOrderAnswer As cls_PurchaseOrderAnswer,
                                          ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typPurchaseOrderAnswer

                sSQL = " UPDATE [PurchaseOrderAnswer] "
                sSQL &= " SET "

                ' Every column except ID is rewritten. ID is used only to pick the row in the
                ' WHERE clause.
                sSQL &= "  [PurchaseOrderID] = " & .PurchaseOrderID
                sSQL &= ", [PurchaseOrderBatchDetailID] = " & .PurchaseOrderBatchDetailID
                sSQL &= ", [QuestionID] = " & .QuestionID
                sSQL &= ", [NumericAnswer] = " & .NumericAnswer.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [TextAnswer] = " & typConnection.dbcConnector.Str2SQL(.TextAnswer)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' An unsaved object with ID 0 produces "WHERE [ID] = 0".
                sSQL &= .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' returns the delete sql for the answers of a purchase order
    ''' </summary>
    ''' <param name="lPurchaseOrderID">Long  lPurchaseOrderID</param>
    ''' <param name="typConnection">LANTAVIA.Interfaces.IConnectionVars object</param>
    ''' <returns>Returns a String</returns>
    Public Shared Function GetSQL_Delete_PurchaseOrderAnswer(ByVal lPurchaseOrderID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' This removes the answers of every batch detail of the order, not just one.
            sSQL = " DELETE [PurchaseOrderAnswer] "
            sSQL &= " WHERE "
            sSQL &= " [PurchaseOrderID] = " & lPurchaseOrderID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the property enabled sql for cls_PurchaseOrderAnswer objects
    ''' </summary>
    ''' <param name="typConnection">An LANTAVIA.Interfaces.IConnectionVars object</param>
    ''' <param name="sCondition">the where condition for the query</param>
    ''' <returns>a sql string</returns>
    Public Shared Function GetSQL_PurchaseOrderAnswer(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [PurchaseOrderID] "
            sSQL &= ", [PurchaseOrderBatchDetailID] "
            sSQL &= ", [QuestionID] "
            sSQL &= ", [NumericAnswer] "
            sSQL &= ", [TextAnswer] "
            sSQL &= " FROM [PurchaseOrderAnswer] "
            ' sCondition is appended as given, so it must bring its own leading space and keyword,
            ' e.g. " WHERE [PurchaseOrderID] = 5". Leaving it empty selects the whole table.
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Saves by delete-then-reinsert, so the stored answers end up matching exactly what the object
    ''' graph holds now. Returns False as soon as any statement fails.
    ''' </summary>
    Public Shared Function SavePurchaseOrderAnswers(ByVal typPurchaseOrder As LANTAVIA.Entities.cls_PurchaseOrder, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim bSuccess As Boolean

            ' Deleting first means answers dropped from the object disappear and re-saving does
            ' not duplicate the ones kept.
            sSQL = clsPurchaseOrderAnswer.GetSQL_Delete_PurchaseOrderAnswer(typPurchaseOrder.ID, typConnection)
            ' Each statement runs through its own ExecTransaction call. A failure after the delete
            ' stops the loop with the earlier statements already sent.
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bSuccess Then Return False


            For iLine As Integer = 0 To typPurchaseOrder.PurchaseOrderLines.Count - 1
                With typPurchaseOrder.PurchaseOrderLines(iLine)
                    For iBatchLine As Integer = 0 To .BatchDetailLines.Count - 1
                        For iAnswerLine As Integer = 0 To .BatchDetailLines(iBatchLine).PurchaseOrderAnswers.Count - 1
                            With .BatchDetailLines(iBatchLine)
                                ' The answers are stamped here so each insert carries the current
                                ' order ID and batch detail ID. Values set when the answer was
                                ' created do not matter.
                                .PurchaseOrderAnswers(iAnswerLine).PurchaseOrderID = typPurchaseOrder.ID
                                .PurchaseOrderAnswers(iAnswerLine).PurchaseOrderBatchDetailID = .ID
                                sSQL = clsPurchaseOrderAnswer.GetSQL_Insert_PurchaseOrderAnswer(.PurchaseOrderAnswers(iAnswerLine), typConnection)
                                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                                If Not bSuccess Then Return False
                            End With
                        Next
                    Next
                End With
            Next

            ' With no answers at all, this is simply the result of the delete.
            Return bSuccess

        Catch ex As Exception
            ' The exception is reported and converted to False, matching the failure result of the
            ' statement checks.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class

Public Class clsPurchaseOrderBatch

End Class

Public Class clsPurchaseOrderBatchBin

End Class
