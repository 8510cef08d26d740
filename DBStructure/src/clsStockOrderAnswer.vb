' Writes to [StockOrderAnswer] the answers held three levels down a stock order: its lines, their
' batch lines, and each batch's answers. Only answers with ID 0 are inserted, and each one gets
' its ID after the insert, so saving the same order again inserts none of them a second time.
' Every INSERT runs through ExecTransaction, so the caller needs a transaction open and decides
' what to do with it after a False.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The answers to receipt questions recorded against a stock order's batch lines
''' ([StockOrderAnswer]).
''' </summary>
Public Class clsStockOrderAnswer

    ''' <summary>
    ''' Inserts, in the caller's open transaction, the answers held on the order's batch lines that
    ''' have no ID yet (an answer is recorded once); each takes its new ID. False on the first
    ''' failure.
    ''' </summary>
    Public Shared Function SaveStockOrderAnswers(typStockOrder As cls_StockOrder, typConnection As IConnectionVars) As Boolean
        ' Starts True so an order with nothing to insert reports success.
        Dim bSave As Boolean = True
        Try
            ' A Nothing list at any level is skipped, not treated as an error.
            If typStockOrder.StockOrderLines Is Nothing Then Return True
            For Each typLine As cls_StockOrderLine In typStockOrder.StockOrderLines
                If typLine.BatchDetailLines Is Nothing Then Continue For
                For Each typBatch As cls_StockOrderBatchDetail In typLine.BatchDetailLines
                    If typBatch.StockOrderAnswers Is Nothing Then Continue For
                    For Each typAnswer As cls_StockOrderAnswer In typBatch.StockOrderAnswers
                        ' Answers already stored keep their row; nothing here updates them.
                        If typAnswer.ID <> 0 Then Continue For
                        ' The parent IDs are copied from the line and batch as they stand now, so
                        ' a parent not yet given its ID would leave 0 in the answer.
                        typAnswer.StockOrderID = typStockOrder.ID
                        typAnswer.StockOrderLineID = typLine.ID
                        typAnswer.StockOrderBatchDetailID = typBatch.ID
                        Dim htParameters As New Hashtable
                        htParameters("@StockOrderID") = typAnswer.StockOrderID
                        htParameters("@StockOrderLineID") = typAnswer.StockOrderLineID
                        htParameters("@StockOrderBatchDetailID") = typAnswer.StockOrderBatchDetailID
                        htParameters("@QuestionID") = typAnswer.QuestionID
                        htParameters("@DisplayOrder") = typAnswer.DisplayOrder
                        ' An unset time (Date.MinValue) becomes the client's Now, while
                        ' LastUpdated in the SQL takes the server's GETDATE().
                        htParameters("@AnswerTime") = If(typAnswer.AnswerTime = Date.MinValue, Now, typAnswer.AnswerTime)
                        htParameters("@AnswerType") = typAnswer.AnswerType
                        htParameters("@TextAnswer") = If(typAnswer.TextAnswer, "")
                        htParameters("@NumericAnswer") = typAnswer.NumericAnswer
                        ' An answer with no EnteredByID is credited to the current user;
                        ' LastUserID is the current user on every insert.
                        htParameters("@EnteredByID") = If(typAnswer.EnteredByID = 0, typConnection.chlHandler.UserID, typAnswer.EnteredByID)
                        htParameters("@EnteredByDate") = If(typAnswer.EnteredByDate = Date.MinValue, Now, typAnswer.EnteredByDate)
                        htParameters("@LastUserID") = typConnection.chlHandler.UserID
                        ' The Boolean is stored as 1 or 0.
                        htParameters("@IncorrectAnswer") = If(typAnswer.IncorrectAnswer, 1, 0)
                        htParameters("@PackageID") = typAnswer.PackageID
                        bSave = typConnection.dbcConnector.ExecTransaction("INSERT INTO [StockOrderAnswer] ([StockOrderID], [StockOrderLineID], [StockOrderBatchDetailID], [QuestionID], [DisplayOrder], [AnswerTime], [AnswerType], " &
                                                                           " [TextAnswer], [NumericAnswer], [EnteredByID], [EnteredByDate], [LastUpdated], [LastUserID], [IncorrectAnswer], [PackageID]) " &
                                                                           " VALUES (@StockOrderID, @StockOrderLineID, @StockOrderBatchDetailID, @QuestionID, @DisplayOrder, @AnswerTime, @AnswerType, " &
                                                                           " @TextAnswer, @NumericAnswer, @EnteredByID, @EnteredByDate, GETDATE(), @LastUserID, @IncorrectAnswer, @PackageID) ", htParameters)
                        ' The first failed insert returns at once, and the failing answer keeps ID
                        ' 0; answers inserted earlier in this call are left to the caller's
                        ' transaction.
                        If Not bSave Then Return False
                        typAnswer.ID = typConnection.dbcConnector.Identity()
                    Next
                Next
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' An exception also ends in False after the handler has reported it.
            bSave = False
        End Try
        Return bSave
    End Function

End Class
