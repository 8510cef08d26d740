''' <summary>
''' Maps the StockReOrderDocuments table, whose rows link a stock re-order to a document and a
''' document type, between SQL text and cls_StockReOrderDocuments entities. Reads build a query with
''' GetSQL_StockReOrderDocuments, fetch a DataSet through the connector held by the IConnectionVars
''' argument, and turn its rows into entities with Populate_StockReOrderDocumentsList. Saving
''' replaces a re-order's whole set: SaveStockReOrderDocuments deletes every row for the re-order
''' ID, then inserts one row per entry in MultipleDocuments using the insert builder. The GetSQL_
''' builders only return strings and leave execution to the caller. Every catch reports through the
''' same connection's chlHandler.
''' </summary>
Public Class clsStockReOrderDocuments

    ''' <summary>
    ''' Builds one entity per row of the DataSet's first table, in row order. DatasetIsEmpty has
    ''' three outcomes: True returns a fresh empty list, and Error reports the connector's stored
    ''' exception and then falls through to return the still-empty list. False fills the list. If
    ''' reading a column throws, the exception is reported and the entities added before that row
    ''' are returned.
    ''' </summary>
    Public Shared Function Populate_StockReOrderDocumentsList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_StockReOrderDocuments)
        Dim lstStockReOrderDocuments As New List(Of LANTAVIA.Entities.cls_StockReOrderDocuments)

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return New List(Of LANTAVIA.Entities.cls_StockReOrderDocuments) 'return empty list

                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        With dtrRow
                            Dim typStockReOrderDocuments As New LANTAVIA.Entities.cls_StockReOrderDocuments

                            'populate
                            typStockReOrderDocuments.ID = .Item("ID")
                            typStockReOrderDocuments.StockReOrderID = .Item("StockReOrderID")
                            typStockReOrderDocuments.DocumentID = .Item("DocumentID")
                            typStockReOrderDocuments.DocumentTypeID = .Item("DocumentTypeID")

                            ' DocumentTypeTable only comes from the Param join in
                            ' GetSQL_StockReOrderDocuments, so this check lets a dataset with just
                            ' the four base columns load; on such rows the field keeps the
                            ' entity's default.
                            If dtrRow.Table.Columns.Contains("DocumentTypeTable") Then typStockReOrderDocuments._DocumentTypeTable = .Item("DocumentTypeTable")

                            'add object to collection
                            lstStockReOrderDocuments.Add(typStockReOrderDocuments)
                        End With
                    Next

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstStockReOrderDocuments
    End Function

    ''' <summary>
    ''' Returns False if the delete fails, and in that case no insert is attempted. The first failed
    ''' insert stops the loop and returns False, so later entries are not attempted. With an empty
    ''' MultipleDocuments only the delete runs, and a True result then means the re-order has no
    ''' document rows left.
    ''' </summary>
    Public Shared Function SaveStockReOrderDocuments(ByVal typStockReOrder As LANTAVIA.Entities.cls_StockReOrder, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQL As String

            'delete current stock reOrderDocuments
            sSQL = "DELETE FROM StockReOrderDocuments WHERE StockReOrderID = " & typStockReOrder.ID
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bOK = False Then Exit Function

            For Each typStockReOrderDocuments As LANTAVIA.Entities.cls_StockReOrderDocuments In typStockReOrder.MultipleDocuments
                ' The insert reads StockReOrderID from the entity, so this ties every entry to the
                ' re-order being saved whatever it held before; the objects in MultipleDocuments
                ' are changed in place.
                typStockReOrderDocuments.StockReOrderID = typStockReOrder.ID
                sSQL = clsStockReOrderDocuments.GetSQL_Insert_StockReOrderDocuments(typStockReOrderDocuments, typConnection)
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bOK = False Then Exit For
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

#Region "StockReOrderDocuments"
    ''' <summary>
    ''' Values are concatenated as literals, and ID is not written. For example, StockReOrderID 12,
    ''' DocumentID 305 and DocumentTypeID 4 give "INSERT INTO [StockReOrderDocuments] (
    ''' [StockReOrderID], [DocumentID], [DocumentTypeID] ) VALUES ( 12, 305, 4 )". On an exception
    ''' the returned text is instead an EXEC of LogCriticalError with this method's name, so a
    ''' caller that runs the result runs that call instead.
    ''' </summary>
    Public Shared Function GetSQL_Insert_StockReOrderDocuments(ByVal typStockReOrderDocuments As LANTAVIA.Entities.cls_StockReOrderDocuments, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typStockReOrderDocuments
                sSQL = " INSERT INTO [StockReOrderDocuments] "
                sSQL &= " ( "
                sSQL &= "  [StockReOrderID] "
                sSQL &= ", [DocumentID] "
                sSQL &= ", [DocumentTypeID] "
                sSQL &= " ) "
                sSQL &= " VALUES "

                sSQL &= " ( "
                sSQL &= "  " & .StockReOrderID
                sSQL &= ", " & .DocumentID
                sSQL &= ", " & .DocumentTypeID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites all three link columns of the row matched by ID. It uses the same
    ''' LogCriticalError fallback text on an exception.
    ''' </summary>
    Public Shared Function GetSQL_Update_StockReOrderDocuments(ByVal typStockReOrderDocuments As LANTAVIA.Entities.cls_StockReOrderDocuments, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typStockReOrderDocuments
                sSQL = " UPDATE [StockReOrderDocuments] "
                sSQL &= " SET "
                sSQL &= " [StockReOrderID] = " & .StockReOrderID
                sSQL &= ", [DocumentID] = " & .DocumentID
                sSQL &= ", [DocumentTypeID] = " & .DocumentTypeID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Removes a single row by its ID. This differs from SaveStockReOrderDocuments, which deletes
    ''' by StockReOrderID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_StockReOrderDocuments(ByVal typStockReOrderDocuments As LANTAVIA.Entities.cls_StockReOrderDocuments, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String

        Try
            sSQL = " DELETE [StockReOrderDocuments] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typStockReOrderDocuments.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended as raw SQL after the derived-table alias, for example " WHERE
    ''' [StockReOrderID] = 12", so it can filter on the joined DocumentTypeTable column as well as
    ''' the base columns. The default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_StockReOrderDocuments(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String

        Try
            'start sql
            sSQL = " SELECT * FROM ("

            'actual sql
            sSQL &= " SELECT "
            sSQL &= "  [StockReOrderDocuments].[ID] "
            sSQL &= ", [StockReOrderDocuments].[StockReOrderID] "
            sSQL &= ", [StockReOrderDocuments].[DocumentID] "
            sSQL &= ", [StockReOrderDocuments].[DocumentTypeID] "

            sSQL &= ", P_DocumentType.Code AS [DocumentTypeTable]"
            sSQL &= " FROM [StockReOrderDocuments] "
            ' The LEFT JOIN keeps rows whose DocumentTypeID has no matching Param row; their
            ' DocumentTypeTable comes back NULL.
            sSQL &= " LEFT JOIN Param AS P_DocumentType ON P_DocumentType.ID = [StockReOrderDocuments].[DocumentTypeID] "

            'end sql
            sSQL &= ") AS StockReOrderDocuments "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Delegates to the clause overload with " WHERE [ID] = n". When no row matches, the caller
    ''' gets a new default entity rather than Nothing.
    ''' </summary>
    Public Shared Function GetStockReOrderDocuments(ByVal lStockReOrderDocumentsID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_StockReOrderDocuments
        Dim typStockReOrderDocuments As New LANTAVIA.Entities.cls_StockReOrderDocuments

        Try
            typStockReOrderDocuments = GetStockReOrderDocuments(" WHERE [ID] = " & lStockReOrderDocumentsID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStockReOrderDocuments
    End Function

    ''' <summary>
    ''' Only the first returned row is used, and any further matches are discarded. After a caught
    ''' exception the function reaches its end without a Return, so it yields Nothing.
    ''' </summary>
    Public Shared Function GetStockReOrderDocuments(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_StockReOrderDocuments
        Try
            Dim lstStockReOrderDocuments As List(Of LANTAVIA.Entities.cls_StockReOrderDocuments)
            Dim sSQL As String = GetSQL_StockReOrderDocuments(typConnection, sSearchClause)

            lstStockReOrderDocuments = Populate_StockReOrderDocumentsList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If lstStockReOrderDocuments.Count > 0 Then Return lstStockReOrderDocuments(0)
            Return New LANTAVIA.Entities.cls_StockReOrderDocuments
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns every matching row. If the query or GetDataSet throws, the assignment never happens
    ''' and the empty list created above is returned.
    ''' </summary>
    Public Shared Function GetStockReOrderDocumentsList(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_StockReOrderDocuments)
        Dim lstStockReOrderDocuments As New List(Of LANTAVIA.Entities.cls_StockReOrderDocuments)
        Try
            Dim sSQL As String = GetSQL_StockReOrderDocuments(typConnection, sSearchClause)
            lstStockReOrderDocuments = Populate_StockReOrderDocumentsList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstStockReOrderDocuments
    End Function

#End Region

End Class
