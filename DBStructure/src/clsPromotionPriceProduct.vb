Public Class clsPromotionPriceProduct
    ''' <summary>
    ''' Populate an PromotionPriceProduct data structure given a DataView, row number and PromotionPriceProduct system.
    ''' </summary>
    ''' <param name="dtvLines">DataView, result of a SQL execution</param>
    ''' <param name="iRow">Current row to work in</param>
    ''' <param name="typConnection">Current IConnectionVars datatype</param>
    ''' <returns>Populated PromotionPriceProduct data structure</returns>
    Public Shared Function Populate_PromotionPriceProduct(ByVal dtvLines As DataView, ByVal iRow As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_PromotionPriceProduct
        Dim typPromotionPriceProduct As New LANTAVIA.Entities.cls_PromotionPriceProduct 'the return value
        Try
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf iRow < dtvLines.Count Then
                'Get the specified row, if available
                Dim drwPromotionPriceProduct As DataRowView = dtvLines.Item(iRow)

                'Create a PromotionPriceProduct business object.
                typPromotionPriceProduct.ID = drwPromotionPriceProduct("ID")
                typPromotionPriceProduct.PromotionPriceID = drwPromotionPriceProduct("PromotionPriceID")
                typPromotionPriceProduct.ProductID = drwPromotionPriceProduct("ProductID")
                typPromotionPriceProduct.ProductGroupID = drwPromotionPriceProduct("ProductGroupID")
                typPromotionPriceProduct.UOMID = drwPromotionPriceProduct("UOMID")
                typPromotionPriceProduct.Multiplier = drwPromotionPriceProduct("Multiplier")
                typPromotionPriceProduct.MinOrderDays = drwPromotionPriceProduct("MinOrderDays")
                typPromotionPriceProduct.Quantity = drwPromotionPriceProduct("Quantity")
                typPromotionPriceProduct.ProductStyleID = drwPromotionPriceProduct("ProductStyleID")
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPromotionPriceProduct
    End Function

#Region "Update/Insert"
    Public Shared Function UpdatePromotionPriceProduct(ByVal typPromotionPriceProduct As LANTAVIA.Entities.cls_PromotionPriceProduct, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        'this function will attempt to UPDATE a record and report an error if it did not update or update properly.
        UpdatePromotionPriceProduct = False
        Try
            Dim sSQL As String = ""

            'Get the SQL UPDATE statement
            sSQL = GetSQL_Update_PromotionPriceProduct(typPromotionPriceProduct, typConnection)

            'Run the SQL statement
            UpdatePromotionPriceProduct = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not UpdatePromotionPriceProduct Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Shared Function InsertPromotionPriceProduct(ByVal typPromotionPriceProduct As LANTAVIA.Entities.cls_PromotionPriceProduct, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        'this function will attempt to INSERT a record and report an error if it did not insert properly.
        InsertPromotionPriceProduct = False
        Try
            Dim sSQL As String = ""

            'get SQL insert  statement
            sSQL = GetSQL_Insert_PromotionPriceProduct(typPromotionPriceProduct, typConnection)

            'Run the SQL statement
            InsertPromotionPriceProduct = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not InsertPromotionPriceProduct Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Shared Function SavePromotionProducts(ByVal typPromotionPrice As LANTAVIA.Entities.cls_PromotionPrice, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        'this function will save the PromotionPriceProduct collection.
        Try
            Dim sSQL As String = ""
            Dim bResults As Boolean

            'First, full delete all the Products
            sSQL = GetSQL_Delete_PromotionPriceProduct(typPromotionPrice.ID, typConnection)
            bResults = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bResults Then Return False

            'Then insert all PromotionPriceProducts.
            For Each typPromotionPriceProduct As LANTAVIA.Entities.cls_PromotionPriceProduct In typPromotionPrice.Products
                typPromotionPriceProduct.PromotionPriceID = typPromotionPrice.ID
                sSQL = GetSQL_Insert_PromotionPriceProduct(typPromotionPriceProduct, typConnection)
                bResults = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not bResults Then Exit For
            Next
            Return bResults
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    Public Shared Function GetPromotionProducts(ByVal lPromotionProductID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_PromotionPriceProduct)
        Dim cPromotionPriceProduct As New List(Of LANTAVIA.Entities.cls_PromotionPriceProduct)

        Try
            Dim typPromotionPriceProduct As LANTAVIA.Entities.cls_PromotionPriceProduct
            Dim sSQL As String = "" 'the SQL statement to be used here.

            'get the SQL statement for the PromotionPrice
            sSQL = GetSQL_PromotionPriceProduct(typConnection, "WHERE PromotionPriceID = " & lPromotionProductID)

            'fetch all PromotionPriceProducts matching the condition given
            Dim dtvPromotionPrices As DataView = typConnection.dbcConnector.GetDataView(sSQL)
            If dtvPromotionPrices Is Nothing OrElse dtvPromotionPrices.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                For i As Integer = 0 To dtvPromotionPrices.Count - 1
                    'Fill the PromotionPrice data structure with data from one of the rows (record) of our DataView
                    typPromotionPriceProduct = Populate_PromotionPriceProduct(dtvPromotionPrices, i, typConnection)
                    cPromotionPriceProduct.Add(typPromotionPriceProduct)
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cPromotionPriceProduct
    End Function

#End Region


#Region "SQL Builders"
    ''' <summary>
    ''' Given an PromotionPriceProduct data structure, get the SQL INSERT string.
    ''' </summary>
    ''' <param name="typPromotionPriceProduct">Entity data structure to obtain the data from</param>
    ''' <param name="typConnection">Current IConnectionVars datatype</param>
    ''' <returns>String containing SQL INSERT command</returns>
    Public Shared Function GetSQL_Insert_PromotionPriceProduct(ByVal typPromotionPriceProduct As LANTAVIA.Entities.cls_PromotionPriceProduct, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = "" 'the return value

            Try
                With typPromotionPriceProduct
                    sSQL = " INSERT INTO [PromotionPriceProduct] "
                    sSQL += " ( "
                    sSQL += "  [PromotionPriceID] "
                    sSQL += ", [ProductID] "
                    sSQL += ", [ProductGroupID] "
                    sSQL += ", [UOMID] "
                    sSQL += ", [Multiplier] "
                    sSQL += ", [MinOrderDays] "
                    sSQL += ", [Quantity] "
                    sSQL += ", [ProductStyleID] "
                    sSQL += " ) "
                    sSQL += " VALUES "
                    sSQL += " ( "
                    sSQL += "  " & .PromotionPriceID
                    sSQL += ", " & .ProductID
                    sSQL += ", " & .ProductGroupID
                    sSQL += ", " & .UOMID
                    sSQL += ", " & .Multiplier
                    sSQL += ", " & .MinOrderDays
                    sSQL += ", " & .Quantity
                    sSQL += ", " & .ProductStyleID
                sSQL += " ) "
                End With

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Given an PromotionPriceProduct data structure, get the SQL UPDATE string.
    ''' </summary>
    ''' <param name="typPromotionPriceProduct">Entity data structure to obtain the data from</param>
    ''' <param name="typConnection">Current IConnectionVars datatype</param>
    ''' <returns>String containing SQL UPDATE command</returns>
    Public Shared Function GetSQL_Update_PromotionPriceProduct(ByVal typPromotionPriceProduct As LANTAVIA.Entities.cls_PromotionPriceProduct, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = "" 'the return value

            Try
                With typPromotionPriceProduct
                    sSQL = " UPDATE [PromotionPriceProduct] "
                    sSQL += " SET "
                    sSQL += "  [PromotionPriceID] = " & .PromotionPriceID
                    sSQL += ", [ProductID] = " & .ProductID
                    sSQL += ", [ProductGroupID] = " & .ProductGroupID
                    sSQL += ", [UOMID] = " & .UOMID
                    sSQL += ", [Multiplier] = " & .Multiplier
                    sSQL += ", [MinOrderDays] = " & .MinOrderDays
                    sSQL += ", [Quantity] = " & .Quantity
                    sSQL += ", [ProductStyleID] = " & .ProductStyleID
                    sSQL += " WHERE "
                    sSQL += " [ID] "
                    sSQL += " = "
                    sSQL &= .ID
                End With

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Given an PromotionPriceProduct ID, get the SQL DELETE string.
    ''' </summary>
    ''' <param name="lPromotionPriceID">ID of the data we want to delete</param>
    ''' <param name="typConnection">Current IConnectionVars datatype</param>
    ''' <returns>String containing SQL DELETE command</returns>
    Public Shared Function GetSQL_Delete_PromotionPriceProduct(ByVal lPromotionPriceID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = "" 'the return value
        Try
            sSQL = " DELETE [PromotionPriceProduct] "
            sSQL += " WHERE "
            sSQL += " [PromotionPriceID] = " & lPromotionPriceID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Given the search clause, search the PromotionPriceProduct system and retrieve the SQL SELECT string.
    ''' </summary>
    ''' <param name="typConnection">Current IConnectionVars datatype</param>
    ''' <param name="sCondition">The WHERE clause, or which records should we fetch</param>
    ''' <returns>String containing SQL SELECT command</returns>
    Public Shared Function GetSQL_PromotionPriceProduct(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = "" 'the return value
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [PromotionPriceID] "
            sSQL += ", [ProductID] "
            sSQL += ", [ProductGroupID] "
            sSQL += ", [UOMID] "
            sSQL += ", [Multiplier] "
            sSQL += ", [MinOrderDays] "
            sSQL += ", [Quantity] "
            sSQL += ", [ProductStyleID] "
            sSQL += " FROM [PromotionPriceProduct] "
            sSQL += sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region

#Region "Get"
    ''' <summary>
    ''' Given an PromotionPriceProduct ID, get an PromotionPriceProduct data structure.
    ''' </summary>
    ''' <param name="lPromotionPriceProductID">ID of the data we want to populate</param>
    ''' <param name="typConnection">Current IConnectionVars datatype</param>
    ''' <returns>Populated PromotionPriceProduct data structure</returns>
    Public Shared Function GetPromotionPriceProduct(ByVal lPromotionPriceProductID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_PromotionPriceProduct
        Dim typPromotionPriceProduct As New LANTAVIA.Entities.cls_PromotionPriceProduct  'the return value

        Try
            typPromotionPriceProduct = GetPromotionPriceProduct(" WHERE [ID] = " & lPromotionPriceProductID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPromotionPriceProduct
    End Function
    ''' <summary>
    ''' Given an PromotionPriceProduct search clause, get an PromotionPriceProduct data structure.
    ''' </summary>
    ''' <param name="sSearchClause">Retrieval conditions</param>
    ''' <param name="typConnection">Current IConnectionVars datatype</param>
    ''' <returns>Populated PromotionPriceProduct data structure</returns>
    Public Shared Function GetPromotionPriceProduct(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_PromotionPriceProduct
        Dim typPromotionPriceProduct As New LANTAVIA.Entities.cls_PromotionPriceProduct  'the return value
        Try
            Dim sSQL As String = "" 'the SQL statement to be used here.

            'get the SQL statement for the PromotionPriceProduct
            sSQL = GetSQL_PromotionPriceProduct(typConnection, sSearchClause)

            'fetch the first PromotionPriceProduct matching the condition given
            typPromotionPriceProduct = Populate_PromotionPriceProduct(typConnection.dbcConnector.GetDataView(sSQL), 0, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPromotionPriceProduct
    End Function
#End Region

End Class
