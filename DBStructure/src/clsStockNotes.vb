' Reads, inserts and updates single rows of [WMS_StockNotes] by ID. Each method takes the
' IConnectionVars whose connector runs the parameterised SQL and whose handler reports errors.
' None of the three lets an exception reach the caller: the read hands back whatever entity it
' managed to fill, and the writes return False. Insert and update run either on their own or, with
' bWithinTxn, inside a transaction the caller has already opened.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The free-text notes stock is held under ([WMS_StockNotes]); stock rows and transactions refer
''' to them by StockNotesID.
''' </summary>
Public Class clsStockNotes

    ''' <summary>The notes with this ID (a blank entry when there is none).</summary>
    Public Shared Function GetWMS_StockNotes(ByVal lStockNotesID As Long, ByVal typConnection As IConnectionVars) As cls_WMS_StockNotes
        ' Created before the query so every path, including an error or no matching row, returns
        ' an entity rather than Nothing.
        Dim typNotes As New cls_WMS_StockNotes
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [ID], [Notes] FROM [WMS_StockNotes] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lStockNotesID}})
            ' DatasetIsEmpty splits three ways, and the empty case (_True) has no branch here, so
            ' an ID with no row leaves the entity as it was created.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    ' Only the first row is read.
                    typNotes.ID = CLng(dtsDataset.Tables(0).Rows(0).Item("ID"))
                    typNotes.Notes = dtsDataset.Tables(0).Rows(0).Item("Notes").ToString
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typNotes
    End Function

    ''' <summary>Inserts the notes (in the open transaction when bWithinTxn); they take their new ID.</summary>
    Public Shared Function InsertWMS_StockNotes(ByVal typNotes As cls_WMS_StockNotes, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Try
            ' A Nothing Notes is sent as an empty string so the parameter always carries a value.
            Dim htParameters As New Hashtable From {{"@Notes", If(typNotes.Notes, "")}}
            Dim sSQL As String = "INSERT INTO [WMS_StockNotes] ([Notes]) VALUES (@Notes)"
            ' With bWithinTxn the statement goes through ExecTransaction and joins the caller's
            ' transaction; otherwise ExecSQL runs it alone. A False from either returns before the
            ' ID is touched.
            If Not If(bWithinTxn, typConnection.dbcConnector.ExecTransaction(sSQL, htParameters), typConnection.dbcConnector.ExecSQL(sSQL, htParameters)) Then Return False
            ' Set only after a successful insert, from the connector's Identity.
            typNotes.ID = typConnection.dbcConnector.Identity
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>Updates the notes' text (in the open transaction when bWithinTxn).</summary>
    Public Shared Function UpdateWMS_StockNotes(ByVal typNotes As cls_WMS_StockNotes, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Try
            Dim htParameters As New Hashtable From {{"@Notes", If(typNotes.Notes, "")}, {"@ID", typNotes.ID}}
            Dim sSQL As String = "UPDATE [WMS_StockNotes] SET [Notes] = @Notes WHERE [ID] = @ID"
            ' The executor's result is passed straight back; a False from it is not reported
            ' through the handler here, only exceptions are.
            Return If(bWithinTxn, typConnection.dbcConnector.ExecTransaction(sSQL, htParameters), typConnection.dbcConnector.ExecSQL(sSQL, htParameters))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
