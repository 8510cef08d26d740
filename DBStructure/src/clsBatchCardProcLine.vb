' Reads, converts and rewrites the steps of a batch card. GetBatchCardLines loads the steps into a
' DataView, and Populate_VALLATRO_BatchCardProcLine turns one row of such a view into a step
' object. SaveBatchCardProcLines deletes the card's stored steps and inserts each step object in
' one ExecTransaction call.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The steps of batch cards ([VALLATRO_BatchCardProcLine]), copied from the lines of the card's
''' procedure when the card is made.
''' </summary>
Public Class clsBatchCardProcLine

    ''' <summary>
    ''' The steps of a batch card in line order, with OrigQuantity (the quantity as copied). With
    ''' bIncludeReferences the code and description of the step's product join in as
    ''' ReferenceCode and ReferenceDesc.
    ''' </summary>
    Public Shared Function GetBatchCardLines(ByVal lBatchCardID As Long, ByVal typConnection As IConnectionVars, ByVal bIncludeReferences As Boolean) As DataView
        Try
            ' OrigQuantity starts equal to Quantity, so it keeps the loaded value if Quantity is
            ' later edited in the view.
            Dim sSQL As String = " SELECT BPL.[ID], BPL.[BatchCardID], BPL.[LineNumber], BPL.[LineTypeID], BPL.[Description], BPL.[BlockText], BPL.[ProductID], BPL.[CommentID], BPL.[Quantity], BPL.[Quantity] AS [OrigQuantity] "
            If bIncludeReferences Then sSQL &= ", PRD.[Code] AS [ReferenceCode], PRD.[LongDescription] AS [ReferenceDesc] "
            sSQL &= " FROM [VALLATRO_BatchCardProcLine] BPL "
            ' The LEFT JOIN keeps steps that have no matching product; their ReferenceCode and
            ' ReferenceDesc come back NULL.
            If bIncludeReferences Then sSQL &= " LEFT JOIN [Product] PRD ON PRD.[ID] = BPL.[ProductID] "
            sSQL &= " WHERE BPL.[BatchCardID] = @BatchCardID ORDER BY BPL.[LineNumber] "
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@BatchCardID", lBatchCardID}})
            ' A card with no steps still returns a view over its empty result. Only a read error
            ' falls through.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsLines) <> TrueFalseErrorType.Error Then Return New DataView(dtsLines.Tables(0))
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The fallback view's table has no columns, so reading named columns from it fails.
        Return New DataView(New DataSet().Tables.Add("Table"))
    End Function

    ''' <summary>
    ''' Row lRow of a steps view (GetBatchCardLines, or procedure lines merged into it).
    ''' </summary>
    Public Shared Function Populate_VALLATRO_BatchCardProcLine(ByVal dtvLines As DataView, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_VALLATRO_BatchCardProcLine
        Dim typLine As New cls_VALLATRO_BatchCardProcLine
        Try
            With dtvLines(CInt(lRow))
                typLine.ID = CLng(.Item("ID"))
                ' A DBNull BatchCardID, as in merged rows, leaves the field at its default; the
                ' Save method sets it anyway.
                If Not IsDBNull(.Item("BatchCardID")) Then typLine.BatchCardID = CLng(.Item("BatchCardID"))
                typLine.LineNumber = CInt(.Item("LineNumber"))
                typLine.LineTypeID = CLng(.Item("LineTypeID"))
                typLine.Description = .Item("Description").ToString
                typLine.BlockText = .Item("BlockText").ToString
                typLine.ProductID = CLng(.Item("ProductID"))
                typLine.CommentID = CLng(.Item("CommentID"))
                typLine.Quantity = CDbl(.Item("Quantity"))
                ' The reference fields are read only when the view was built with them. A NULL
                ' from the LEFT JOIN becomes "" through ToString.
                If dtvLines.Table.Columns.Contains("ReferenceCode") Then
                    typLine._ReferenceCode = .Item("ReferenceCode").ToString
                    typLine._ReferenceDesc = .Item("ReferenceDesc").ToString
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLine
    End Function

    ''' <summary>
    ''' Replaces the batch card's steps with its BatchProcLines (Nothing leaves them as they are), in
    ''' the caller's transaction.
    ''' </summary>
    Public Shared Function SaveBatchCardProcLines(ByVal typBatchCard As cls_VALLATRO_BatchCard, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Nothing leaves the stored steps untouched, while an empty collection deletes them
            ' all. The ID field of a step is not written by the inserts below.
            If typBatchCard.BatchProcLines Is Nothing Then Return True
            Dim htParameters As New Hashtable From {{"@BatchCardID", typBatchCard.ID}}
            Dim sSQL As String = " DELETE FROM [VALLATRO_BatchCardProcLine] WHERE [BatchCardID] = @BatchCardID " & vbNewLine
            Dim iLine As Integer = 0
            For Each typLine As cls_VALLATRO_BatchCardProcLine In typBatchCard.BatchProcLines
                If typLine Is Nothing Then Continue For
                typLine.BatchCardID = typBatchCard.ID
                ' iLine counts only the steps that are not Nothing, so the parameter suffixes run
                ' 1, 2, 3 with no gaps. The stored LineNumber still comes from each object.
                iLine += 1
                With typLine
                    sSQL &= " INSERT INTO [VALLATRO_BatchCardProcLine] ([BatchCardID], [LineNumber], [LineTypeID], [Description], [BlockText], [ProductID], [CommentID], [Quantity]) VALUES ("
                    sSQL &= String.Format("@BatchCardID, @LineNumber{0}, @LineTypeID{0}, @Description{0}, @BlockText{0}, @ProductID{0}, @CommentID{0}, @Quantity{0}) ", iLine) & vbNewLine
                    ' Assigning through the indexer sets each name once per step. Every insert
                    ' also reuses the single @BatchCardID.
                    htParameters("@LineNumber" & iLine) = .LineNumber
                    htParameters("@LineTypeID" & iLine) = .LineTypeID
                    htParameters("@Description" & iLine) = If(.Description, "")
                    htParameters("@BlockText" & iLine) = If(.BlockText, "")
                    htParameters("@ProductID" & iLine) = .ProductID
                    htParameters("@CommentID" & iLine) = .CommentID
                    htParameters("@Quantity" & iLine) = .Quantity
                End With
            Next
            ' The delete and all the inserts run as one script, and a failure is reported and
            ' returned as False.
            Dim bOK As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return bOK
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
