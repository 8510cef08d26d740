Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The serial numbers and batches traced out on a document ([WMS_ProductBatch]): one row per
''' document line, batch and bin, with its quantity (DocumentType is an eWMS_DocumentType).
''' </summary>
Public Class clsProductBatch

    ''' <summary>The eWMS_DocumentType stored for a document of this reference type.</summary>
    Private Shared Function GetDocumentType(ByVal eReferenceType As ReferenceType) As eWMS_DocumentType
        Select Case eReferenceType
            Case ReferenceType.STOCKORDER
                Return eWMS_DocumentType.StockReceipt
            Case Else
                Return eWMS_DocumentType.CustomerOrder
        End Select
    End Function

    ''' <summary>
    ''' The document's batch rows (DocumentLineID, ProductID, SerialBatch, Quantity, GradeID,
    ''' BinLocationID, AuthorisedUserID), by line; Nothing on an error.
    ''' </summary>
    Public Shared Function GetDocumentBatches(ByVal eReferenceType As ReferenceType, ByVal lDocumentID As Long, ByVal typConnection As IConnectionVars) As DataSet
        Try
            Dim sSQL As String = " SELECT * FROM [WMS_ProductBatch] WHERE [DocumentType] = @DocumentType" &
                                 " AND [DocumentID] = @DocumentID ORDER BY [DocumentLineID] "
            Return typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@DocumentType", CInt(GetDocumentType(eReferenceType))}, {"@DocumentID", lDocumentID}})
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Inserts the batch rows, in the open transaction when bWithinTxn, else in one of its own.
    ''' False on the first failure.
    ''' </summary>
    Public Shared Function InsertProductBatches(ByVal lstProductBatches As List(Of cls_WMS_ProductBatch), ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bOK As Boolean = True
        Try
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()
            For Each typBatch As cls_WMS_ProductBatch In lstProductBatches
                Dim htParameters As New Hashtable From {
                    {"@DocumentType", typBatch.DocumentType}, {"@DocumentID", typBatch.DocumentID}, {"@ProductID", typBatch.ProductID},
                    {"@SerialBatch", If(typBatch.SerialBatch, "")}, {"@DocumentLineID", typBatch.DocumentLineID}, {"@Quantity", typBatch.Quantity},
                    {"@GradeID", typBatch.GradeID}, {"@BinLocationID", typBatch.BinLocationID}, {"@AuthorisedUserID", typBatch.AuthorisedUserID}}
                bOK = typConnection.dbcConnector.ExecTransaction(" INSERT INTO [WMS_ProductBatch] ([DocumentType], [DocumentID], [ProductID], [SerialBatch], [DocumentLineID], [Quantity], [GradeID], [BinLocationID], [AuthorisedUserID]) " &
                                                                 " VALUES (@DocumentType, @DocumentID, @ProductID, @SerialBatch, @DocumentLineID, @Quantity, @GradeID, @BinLocationID, @AuthorisedUserID) ", htParameters)
                If Not bOK Then Exit For
            Next
            If Not bWithinTxn Then
                If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
                If Not bOK Then typConnection.dbcConnector.RollbackTransaction()
            End If
        Catch ex As Exception
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bOK = False
        End Try
        Return bOK
    End Function

End Class
