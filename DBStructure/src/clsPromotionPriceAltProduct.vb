''' <summary>
''' Maps rows of the PromotionPriceAltProduct table to and from entity objects by building SQL text
''' and running it through the connection's dbcConnector, and reports failures to
''' chlHandler.Err_Handler. The GetSQL_ builders produce the statements. Insert and Update each wrap
''' one statement in a transaction of their own. SavePromotionPriceAltProducts replaces a
''' promotion's whole set by deleting its rows and inserting the list again, inside a transaction
''' the caller owns. Reads go from GetSQL_PromotionPriceAltProduct through GetDataView to
''' Populate_PromotionPriceAltProduct, which turns one DataView row into an entity.
''' </summary>
Public Class clsPromotionPriceAltProduct
#Region "Populate Data"

    ''' <summary>
    ''' Builds one entity from row iRow of the view. A missing view or table reports the connector's
    ''' last stored error. An iRow at or past Count is not treated as an error. Both cases return a
    ''' fresh entity with default values, which the caller cannot tell apart from a populated one by
    ''' the return value alone. If a column value cannot be converted to its property, the exception
    ''' is reported and the partly filled entity is still returned.
    ''' </summary>
    Public Shared Function Populate_PromotionPriceAltProduct(ByVal dtvLines As DataView, ByVal iRow As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_PromotionPriceAltProduct
        Dim typPromotionPriceAltProduct As New LANTAVIA.Entities.cls_PromotionPriceAltProduct

        Try
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            ElseIf dtvLines.Count > iRow Then
                With dtvLines.Item(iRow)
                    typPromotionPriceAltProduct.ID = .Item("ID")
                    typPromotionPriceAltProduct.PromotionPriceID = .Item("PromotionPriceID")
                    typPromotionPriceAltProduct.ProductID = .Item("ProductID")
                    typPromotionPriceAltProduct.ProductGroupID = .Item("ProductGroupID")
                    typPromotionPriceAltProduct.UOMID = .Item("UOMID")
                    typPromotionPriceAltProduct.ProductStyleID = .Item("ProductStyleID")
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typPromotionPriceAltProduct
    End Function
#End Region


#Region "Update"
    ''' <summary>
    ''' Runs the UPDATE in a transaction of its own, and commits only after the statement succeeded.
    ''' The commit result overwrites bResult, so a failed commit also leads to rollback and an error
    ''' report. Returns False on any failure; the entity's ID selects the row to change.
    ''' </summary>
    Public Shared Function UpdatePromotionPriceAltProduct(ByVal typPromotionPriceAltProduct As LANTAVIA.Entities.cls_PromotionPriceAltProduct, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bResult As Boolean = False

        Try
            Dim strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Update_PromotionPriceAltProduct(typPromotionPriceAltProduct, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bResult = True Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bResult
    End Function
#End Region


#Region "Insert"
    ''' <summary>
    ''' Same transaction pattern as UpdatePromotionPriceAltProduct, but after reporting a failure it
    ''' also clears the connector's stored error, which the update path does not do. The new row's
    ''' ID is not read back into the entity.
    ''' </summary>
    Public Shared Function InsertPromotionPriceAltProduct(ByVal typPromotionPriceAltProduct As LANTAVIA.Entities.cls_PromotionPriceAltProduct, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bResult As Boolean = False

        Try
            Dim strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Insert_PromotionPriceAltProduct(typPromotionPriceAltProduct, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bResult = True Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Replaces all alternative products of one promotion with typPromotionPrice.AltProducts: it
    ''' first deletes every existing row for its ID, then inserts each item. It calls
    ''' ExecTransaction without BeginTransaction or CommitTransaction, so the caller opens the
    ''' transaction and commits or rolls back based on the returned value. The catch here only
    ''' reports and returns False.
    ''' </summary>
    Public Shared Function SavePromotionPriceAltProducts(ByVal typPromotionPrice As LANTAVIA.Entities.cls_PromotionPrice, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""


            strSQL = GetSQL_Delete_PromotionPriceAltProduct(typPromotionPrice.ID, typConnection)
            Dim bResult As Boolean = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bResult Then
                ' A Nothing AltProducts list throws here, after the delete has already run, and
                ' ends in the catch with False.
                For Each altProduct As LANTAVIA.Entities.cls_PromotionPriceAltProduct In typPromotionPrice.AltProducts
                    ' Stamps the parent ID onto each item, changing the caller's objects, so items
                    ' need not carry it beforehand.
                    altProduct.PromotionPriceID = typPromotionPrice.ID
                    strSQL = GetSQL_Insert_PromotionPriceAltProduct(altProduct, typConnection)
                    bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                    ' Stops at the first failed insert and returns False; rows already inserted
                    ' stay in the caller's transaction until it rolls back. With an empty list the
                    ' method returns True after the delete alone, leaving the promotion with no
                    ' alternative products.
                    If Not bResult Then Exit For
                Next
            End If

            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function
#End Region

#Region "Gets..."

    ''' <summary>
    ''' Loads every alternative product of one promotion, one entity per view row in view order. On
    ''' a failed query the error is reported and an empty list is returned, the same result as a
    ''' promotion with no rows.
    ''' </summary>
    Public Shared Function GetPromotionAltProducts(lPromotionPriceID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_PromotionPriceAltProduct)
        Dim lstPromotionAltProduct As New List(Of LANTAVIA.Entities.cls_PromotionPriceAltProduct)

        Try
            Dim strSQL As String = ""
            ' The ID is concatenated as a number, e.g. 42 gives "WHERE PromotionPriceID = 42",
            ' appended right after the FROM clause.
            strSQL = GetSQL_PromotionPriceAltProduct(typConnection, "WHERE PromotionPriceID = " & lPromotionPriceID)
            Dim dtvResult As DataView = typConnection.dbcConnector.GetDataView(strSQL)

            If dtvResult Is Nothing OrElse dtvResult.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Exit Try
            End If

            Dim promotionPriceAltProduct As LANTAVIA.Entities.cls_PromotionPriceAltProduct
            For i As Integer = 0 To dtvResult.Count - 1
                promotionPriceAltProduct = Populate_PromotionPriceAltProduct(dtvResult, i, typConnection)
                lstPromotionAltProduct.Add(promotionPriceAltProduct)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return lstPromotionAltProduct
    End Function
#End Region

#Region "SQL..."
#Region "Get..."
#Region "SQL Inserts"
    ''' <summary>
    ''' Builds the INSERT text. ID is left out of the column list, so the table must supply it. Each
    ''' value is appended as the property's plain text without quotes, so every property must render
    ''' as a number. For example, PromotionPriceID 12, ProductID 340, ProductGroupID 0, UOMID 2 and
    ''' ProductStyleID 0 end the text with VALUES (  12, 340, 0, 2, 0 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_PromotionPriceAltProduct(ByVal typPromotionPriceAltProduct As LANTAVIA.Entities.cls_PromotionPriceAltProduct, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typPromotionPriceAltProduct
                strSQL = " INSERT INTO [PromotionPriceAltProduct] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [PromotionPriceID] "
                strSQL = strSQL & ", [ProductID] "
                strSQL = strSQL & ", [ProductGroupID] "
                strSQL = strSQL & ", [UOMID] "
                strSQL = strSQL & ", [ProductStyleID] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  " & .PromotionPriceID
                strSQL = strSQL & ", " & .ProductID
                strSQL = strSQL & ", " & .ProductGroupID
                strSQL = strSQL & ", " & .UOMID
                strSQL = strSQL & ", " & .ProductStyleID
                strSQL = strSQL & " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text becomes an EXEC LogCriticalError call carrying this
            ' method's name, so whatever executes the result runs that call instead of an INSERT.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL
    End Function
#End Region

#Region "SQL Updates"
    ''' <summary>
    ''' Builds an UPDATE that rewrites all five data columns, PromotionPriceID included, for the row
    ''' whose ID matches. For example, ID 7 ends the text with "WHERE  [ID]  = 7".
    ''' </summary>
    Public Shared Function GetSQL_Update_PromotionPriceAltProduct(ByVal typPromotionPriceAltProduct As LANTAVIA.Entities.cls_PromotionPriceAltProduct, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typPromotionPriceAltProduct
                strSQL = " UPDATE [PromotionPriceAltProduct] "
                strSQL = strSQL & " SET "
                strSQL = strSQL & "  [PromotionPriceID] = " & .PromotionPriceID
                strSQL = strSQL & ", [ProductID] = " & .ProductID
                strSQL = strSQL & ", [ProductGroupID] = " & .ProductGroupID
                strSQL = strSQL & ", [UOMID] = " & .UOMID
                strSQL = strSQL & ", [ProductStyleID] = " & .ProductStyleID
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [ID] "
                strSQL = strSQL & " = "
                strSQL = strSQL & .ID
            End With
        Catch ex As Exception
            ' Same fallback as the insert builder: the returned text becomes an EXEC
            ' LogCriticalError call with this method's name.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL
    End Function
#End Region
#End Region

#Region "Get SQL..."

    ''' <summary>
    ''' Deletes by PromotionPriceID, not by ID, so it removes every alternative product of that
    ''' promotion. SavePromotionPriceAltProducts relies on this to clear the set before inserting it
    ''' again.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PromotionPriceAltProduct(ByVal lPromotionPriceID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [PromotionPriceAltProduct] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [PromotionPriceID] = " & lPromotionPriceID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Builds the SELECT of the six columns that Populate_PromotionPriceAltProduct reads by name.
    ''' sCondition is appended right after "FROM [PromotionPriceAltProduct] ", so it must be a
    ''' complete clause such as "WHERE [ID] = 5". The empty default selects every row.
    ''' </summary>
    Public Shared Function GetSQL_PromotionPriceAltProduct(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                           Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [PromotionPriceID] "
            strSQL = strSQL & ", [ProductID] "
            strSQL = strSQL & ", [ProductGroupID] "
            strSQL = strSQL & ", [UOMID] "
            strSQL = strSQL & ", [ProductStyleID] "
            strSQL = strSQL & " FROM [PromotionPriceAltProduct] "
            strSQL = strSQL & sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL
    End Function
#End Region

#Region "Get Complete Object..."
    ''' <summary>
    ''' Fetches one entity by ID through the string overload, passing " WHERE [ID] = n". An ID with
    ''' no row yields a default entity, not Nothing.
    ''' </summary>
    Public Shared Function GetPromotionPriceAltProduct(ByVal lPromotionPriceAltProductID As Long,
                                                       ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_PromotionPriceAltProduct
        Dim typPromotionPriceAltProduct As New LANTAVIA.Entities.cls_PromotionPriceAltProduct

        Try
            typPromotionPriceAltProduct = GetPromotionPriceAltProduct(" WHERE [ID] = " & lPromotionPriceAltProductID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typPromotionPriceAltProduct
    End Function

    ''' <summary>
    ''' Runs the SELECT with the caller's clause and populates from row 0 only. Further matching
    ''' rows are ignored, and no match gives a default entity. A Nothing view from GetDataView is
    ''' reported inside Populate_PromotionPriceAltProduct.
    ''' </summary>
    Public Shared Function GetPromotionPriceAltProduct(ByVal sSearchClause As String,
                                                       ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_PromotionPriceAltProduct
        Dim typPromotionPriceAltProduct As New LANTAVIA.Entities.cls_PromotionPriceAltProduct

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_PromotionPriceAltProduct(typConnection, sSearchClause)
            typPromotionPriceAltProduct = Populate_PromotionPriceAltProduct(typConnection.dbcConnector.GetDataView(strSQL), 0, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typPromotionPriceAltProduct
    End Function
#End Region

#End Region

End Class
