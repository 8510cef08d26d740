' Reads and writes a product's description record in the ProductDescription table: its description
' type, file type, file contents, and SEO title and description. GetProductDescription selects by
' product ID and fills a new entity from the first row. SaveProductDescription inserts or updates
' depending on the entity's ID, then saves the entity's ProductWebsites for the same product
' through clsProductWebsite. Errors are reported to the connection's error handler instead of
' being thrown.
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Public Class clsProductDescription

#Region "Get Functions"
    ''' <summary>
    ''' The result starts as a new entity, so a product with no description row gets that entity
    ''' back with only default values. A query error or an exception returns Nothing instead. When
    ''' several rows share the product ID, only the first in dataset order is read. ProductID is
    ''' copied from the argument, not selected.
    ''' </summary>
    Public Shared Function GetProductDescription(ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_ProductDescription

        GetProductDescription = New LANTAVIA.Entities.cls_ProductDescription
        Try
            Dim dtsProductDescription As DataSet

            Dim sSQL As String = ""
            sSQL = " SELECT [ID] "
            sSQL &= " , [ProductDescriptionTypeID] "
            sSQL &= " , [FileTypeEnum] "
            sSQL &= " , [FileContents] "
            sSQL &= " , [SEOTitle] "
            sSQL &= " , [SEODescription] "
            sSQL &= " FROM [ProductDescription] "
            sSQL &= " WHERE [ProductID] = " & lProductID

            dtsProductDescription = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsProductDescription)
                Case TrueFalseErrorType.ucError
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return Nothing
                Case TrueFalseErrorType.ucFalse
                    ' Numeric columns go through CLng, which throws on a database null and sends
                    ' control to the Catch; text columns turn a null into an empty string.
                    With dtsProductDescription.Tables(0).Rows(0)
                        GetProductDescription.ID = CLng(.Item("ID"))
                        GetProductDescription.ProductID = lProductID
                        GetProductDescription.ProductDescriptionTypeID = CLng(.Item("ProductDescriptionTypeID"))
                        GetProductDescription.FileTypeEnum = CLng(.Item("FileTypeEnum"))
                        GetProductDescription.FileContents = .Item("FileContents").ToString
                        GetProductDescription.SEOTitle = .Item("SEOTitle").ToString
                        GetProductDescription.SEODescription = .Item("SEODescription").ToString
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                            ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Save Functions"

    ''' <summary>
    ''' An ID of 0 selects an INSERT of all six columns; any other ID updates those columns on the
    ''' row with that ID. Numbers are appended as text, and strings go through Str2SQL.
    ''' </summary>
    Public Shared Function SaveProductDescription(ByVal typProductDescription As cls_ProductDescription,
                                                  typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean

        Try
            Dim sSQL As String = ""
            If typProductDescription.ID = 0 Then
                sSQL = " INSERT INTO [ProductDescription] "
                sSQL &= " ([ProductID] "
                sSQL &= " , [ProductDescriptionTypeID] "
                sSQL &= " , [FileTypeEnum] "
                sSQL &= " , [FileContents] "
                sSQL &= " , [SEOTitle] "
                sSQL &= " , [SEODescription]) "
                sSQL &= " VALUES ( "

                sSQL &= typProductDescription.ProductID & ", "
                sSQL &= typProductDescription.ProductDescriptionTypeID & ", "
                sSQL &= typProductDescription.FileTypeEnum & ", "
                sSQL &= typConnection.dbcConnector.Str2SQL(typProductDescription.FileContents) & ", "
                sSQL &= typConnection.dbcConnector.Str2SQL(typProductDescription.SEOTitle) & ", "
                sSQL &= typConnection.dbcConnector.Str2SQL(typProductDescription.SEODescription) & " )"
            Else
                sSQL = "UPDATE [ProductDescription] "
                sSQL &= "SET [ProductID] = " & typProductDescription.ProductID
                sSQL &= " , [ProductDescriptionTypeID] = " & typProductDescription.ProductDescriptionTypeID
                sSQL &= " , [FileTypeEnum] = " & typProductDescription.FileTypeEnum
                sSQL &= " , [FileContents] = " & typConnection.dbcConnector.Str2SQL(typProductDescription.FileContents)
                sSQL &= " , [SEOTitle] = " & typConnection.dbcConnector.Str2SQL(typProductDescription.SEOTitle)
                sSQL &= " , [SEODEscription] = " & typConnection.dbcConnector.Str2SQL(typProductDescription.SEODescription)
                sSQL &= " WHERE ID = " & typProductDescription.ID
            End If
            ' The websites are saved whatever this call returned, and their result is not part of
            ' the returned value. Only an exception from either step turns the result into False.
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            'save the websites
            clsProductWebsite.SaveProductWebsitesForProduct(typProductDescription.ProductID, typProductDescription.ProductWebsites, typConnection)
            Return bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

End Class
