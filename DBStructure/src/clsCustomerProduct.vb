' Reads and writes rows of the WMS_CustomerProduct table by assembling SQL text and running it
' through typConnection.dbcConnector. The GetSQL_ builders produce statements, and the string
' overload of GetWMS_CustomerProduct pairs the SELECT builder with Populate_WMS_CustomerProduct,
' which maps one row onto a cls_WMS_CustomerProduct. The ID overload and the customer-and-product
' overload only build WHERE clauses for that string overload. Errors go to chlHandler.Err_Handler
' and are not rethrown. Callers therefore detect a missing row by ID = 0 and a failed write by a
' False result.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Public Class clsCustomerProduct
    'Gets a Customer Product By Customer and ProductID
    Public Shared Function GetWMS_CustomerProduct(ByVal lCustomerID As Long, ByVal lProductID As Long, ByVal typConnection As IConnectionVars, Optional bDoNotUseParentProduct As Boolean = False) As cls_WMS_CustomerProduct
        Dim typWMS_CustomerProduct As New cls_WMS_CustomerProduct
        Try
            typWMS_CustomerProduct = clsCustomerProduct.GetWMS_CustomerProduct(" WHERE ProductID = " & lProductID & " AND CustomerID = " & lCustomerID, typConnection)
            ' ID = 0 is taken to mean no matching row, because Populate_WMS_CustomerProduct leaves
            ' the new object untouched on an empty result.
            If typWMS_CustomerProduct.ID = 0 And bDoNotUseParentProduct = False Then
                Dim typDebtor As cls_Debtor
                typDebtor = clsDebtor.GetDebtor(lCustomerID, typConnection, True, False)
                ' Only one level of parent is tried; the parent's own ParentID is never consulted.
                If typDebtor.ParentID > 0 Then
                    typWMS_CustomerProduct = clsCustomerProduct.GetWMS_CustomerProduct(" WHERE ProductID = " & lProductID & " AND CustomerID = " & typDebtor.ParentID, typConnection)
                End If
            End If

        Catch Ex As Exception
            ' On an exception the caller gets whatever the variable held at that point: the blank
            ' object or the result of the first lookup.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_CustomerProduct
    End Function

    ''' <summary>
    ''' lRow selects the row within Tables(0). A row index beyond the table raises an exception,
    ''' which the Catch reports, and the blank object is returned.
    ''' </summary>
    Public Shared Function Populate_WMS_CustomerProduct(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_CustomerProduct
        Dim typWMS_CustomerProduct As New cls_WMS_CustomerProduct
        Dim drwCurrentRow As DataRow
        Dim enmResult As TrueFalseErrorType

        Try
            enmResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case enmResult
                ' An empty result is not treated as an error: the blank object is returned
                ' silently, which is how the lookups end up with ID 0.
                Case TrueFalseErrorType.True_Flagged

                Case TrueFalseErrorType.Not_Flagged
                    With dtsDataset.Tables(0)
                        drwCurrentRow = .Rows.Item(lRow)
                        With drwCurrentRow
                            ' Non-text columns are assigned directly, so a DBNull here raises a
                            ' conversion exception. The fields set before it keep their values and
                            ' the rest stay at their defaults. Text columns use ToString, which
                            ' turns DBNull into an empty string.
                            typWMS_CustomerProduct.ID = .Item("ID")
                            typWMS_CustomerProduct.CustomerID = .Item("CustomerID")
                            typWMS_CustomerProduct.ProductID = .Item("ProductID")
                            typWMS_CustomerProduct.ProductCode = .Item("ProductCode").ToString
                            typWMS_CustomerProduct.ProductDescription = .Item("ProductDescription").ToString
                            typWMS_CustomerProduct.Comments = .Item("Comments").ToString
                            typWMS_CustomerProduct.Active = .Item("Active")
                            ' LastUpdated is the only column checked for NULL; when it is NULL the
                            ' object's default value is kept.
                            If Not IsDBNull(.Item("LastUpdated")) Then typWMS_CustomerProduct.LastUpdated = .Item("LastUpdated")
                            typWMS_CustomerProduct.MinTrolleyLevel = .Item("MinTrolleyLevel")
                            typWMS_CustomerProduct.ShowOnWebFlag = .Item("ShowOnWebFlag")
                        End With
                    End With
                Case TrueFalseErrorType.Error_Flagged
                    ' The connector's stored exception is reported, and the blank object is still
                    ' returned.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_CustomerProduct
    End Function

    ''' <summary>
    ''' Writes every editable column, including the text fields, through
    ''' clsCommonFunctions.CompleteTransaction. The result is whatever that call returns, or False
    ''' if an exception is caught here.
    ''' </summary>
    Public Shared Function UpdateWMS_CustomerProduct(ByVal typWMS_CustomerProduct As cls_WMS_CustomerProduct, ByVal typConnection As IConnectionVars) As Boolean
        Dim bCompleted As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = clsCustomerProduct.GetSQL_Update_WMS_CustomerProduct(typWMS_CustomerProduct, typConnection)
            ' If the builder failed, sSQL holds its EXEC LogCriticalError text, so that statement
            ' is what gets run.
            bCompleted = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return bCompleted
    End Function

    ''' <summary>
    ''' Runs the INSERT directly through ExecSQL rather than CompleteTransaction. The new row's ID
    ''' is not read back, so the passed object's ID is unchanged after a successful insert.
    ''' </summary>
    Public Shared Function InsertWMS_CustomerProduct(ByVal typWMS_CustomerProduct As cls_WMS_CustomerProduct, ByVal typConnection As IConnectionVars) As Boolean
        Dim bCompleted As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = clsCustomerProduct.GetSQL_Insert_WMS_CustomerProduct(typWMS_CustomerProduct, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                bCompleted = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return bCompleted
    End Function
    ''' <summary>
    ''' The column list and the VALUES list must keep the same order, entry for entry. ID is left
    ''' out of both lists. LastUpdated comes from the server's getdate() and not from the object.
    ''' Text fields go through Str2SQL, and the other fields are concatenated as VB converts them to
    ''' strings.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_CustomerProduct(ByVal typWMS_CustomerProduct As cls_WMS_CustomerProduct, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            Dim strv As cls_WMS_CustomerProduct
            strv = typWMS_CustomerProduct
            strSQL = " INSERT INTO [WMS_CustomerProduct] "
            strSQL = strSQL & " ( "
            strSQL = strSQL & "  [CustomerID] "
            strSQL = strSQL & ", [ProductID] "
            strSQL = strSQL & ", [ProductCode] "
            strSQL = strSQL & ", [ProductDescription] "
            strSQL = strSQL & ", [Comments] "
            strSQL = strSQL & ", [Active] "
            strSQL = strSQL & ", [LastUpdated] "
            strSQL = strSQL & ", [MinTrolleyLevel] "
            strSQL = strSQL & ", [ShowOnWebFlag] "
            strSQL = strSQL & " ) "
            strSQL = strSQL & " VALUES "
            strSQL = strSQL & " ( "
            strSQL = strSQL & "  " & strv.CustomerID
            strSQL = strSQL & ", " & strv.ProductID
            strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(strv.ProductCode)
            strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(strv.ProductDescription)
            strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(strv.Comments)
            strSQL = strSQL & ", " & strv.Active
            strSQL = strSQL & ", getdate() "
            strSQL = strSQL & ", " & strv.MinTrolleyLevel
            strSQL = strSQL & ", " & strv.ShowOnWebFlag
            strSQL = strSQL & " ) "

            ' Clears only this local reference; the caller's object is not affected.
            strv = Nothing
        Catch Ex As Exception
            ' On failure the method returns an EXEC LogCriticalError statement naming this method
            ' instead of an empty string, so a caller that executes the result runs that
            ' procedure.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Rewrites every column except ID from the object. Any field the object holds at its default
    ''' therefore overwrites the stored value. The row is chosen only by the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_CustomerProduct(ByVal typWMS_CustomerProduct As cls_WMS_CustomerProduct, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            Dim typWMSCP As cls_WMS_CustomerProduct
            typWMSCP = typWMS_CustomerProduct

            strSQL = " UPDATE [WMS_CustomerProduct] "
            strSQL = strSQL & " SET "
            strSQL = strSQL & "  [CustomerID] = " & typWMSCP.CustomerID
            strSQL = strSQL & ", [ProductID] = " & typWMSCP.ProductID
            strSQL = strSQL & ", [ProductCode] = " & typConnection.dbcConnector.Str2SQL(typWMSCP.ProductCode)
            strSQL = strSQL & ", [ProductDescription] = " & typConnection.dbcConnector.Str2SQL(typWMSCP.ProductDescription)
            strSQL = strSQL & ", [Comments] = " & typConnection.dbcConnector.Str2SQL(typWMSCP.Comments)
            strSQL = strSQL & ", [Active] = " & typWMSCP.Active
            ' The object's LastUpdated value is ignored; the server time is stored instead.
            strSQL = strSQL & ", [LastUpdated] = getdate() "
            strSQL = strSQL & ", [MinTrolleyLevel] = " & typWMSCP.MinTrolleyLevel
            strSQL = strSQL & ", [ShowOnWebFlag] = " & typWMSCP.ShowOnWebFlag
            strSQL = strSQL & " WHERE "
            ' These fragments produce, for ID 37, " WHERE  [ID]  = 37".
            strSQL = strSQL & " [ID] "
            strSQL = strSQL & " = "
            strSQL = strSQL & typWMSCP.ID

            typWMSCP = Nothing
        Catch Ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Same statement as GetSQL_Update_WMS_CustomerProduct, except that ProductCode,
    ''' ProductDescription and Comments are left as stored.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_CustomerProduct_NonML(ByVal typWMS_CustomerProduct As cls_WMS_CustomerProduct, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            Dim typWMSCP As cls_WMS_CustomerProduct
            typWMSCP = typWMS_CustomerProduct

            strSQL = " UPDATE [WMS_CustomerProduct] "
            strSQL = strSQL & " SET "
            strSQL = strSQL & "  [CustomerID] = " & typWMSCP.CustomerID
            strSQL = strSQL & ", [ProductID] = " & typWMSCP.ProductID
            strSQL = strSQL & ", [Active] = " & typWMSCP.Active
            strSQL = strSQL & ", [LastUpdated] = getdate() "
            strSQL = strSQL & ", [MinTrolleyLevel] = " & typWMSCP.MinTrolleyLevel
            strSQL = strSQL & ", [ShowOnWebFlag] = " & typWMSCP.ShowOnWebFlag
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] "
            strSQL = strSQL & " = "
            strSQL = strSQL & typWMSCP.ID

            typWMSCP = Nothing
        Catch Ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Returns text only; the caller must execute it. Only the object's ID is read.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_CustomerProduct(ByVal typWMS_CustomerProduct As cls_WMS_CustomerProduct, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [WMS_CustomerProduct] "
            strSQL = strSQL & " WHERE "
            ' For ID 37 the result is " DELETE [WMS_CustomerProduct]  WHERE  [ID] = 37".
            strSQL = strSQL & " [ID] = " & typWMS_CustomerProduct.ID
        Catch Ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM, so it must begin with a space and a clause
    ''' such as WHERE. An empty condition selects every row. The selected column names must match
    ''' the names Populate_WMS_CustomerProduct reads.
    ''' </summary>
    Public Shared Function GetSQL_WMS_CustomerProduct(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [CustomerID] "
            strSQL = strSQL & ", [ProductID] "
            strSQL = strSQL & ", [ProductCode] "
            strSQL = strSQL & ", [ProductDescription] "
            strSQL = strSQL & ", [Comments] "
            strSQL = strSQL & ", [Active] "
            strSQL = strSQL & ", [LastUpdated] "
            strSQL = strSQL & ", [MinTrolleyLevel] "
            strSQL = strSQL & ", [ShowOnWebFlag] "
            strSQL = strSQL & " FROM [WMS_CustomerProduct] "
            strSQL = strSQL & sCondition
        Catch Ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    Public Shared Function GetWMS_CustomerProduct(ByVal lWMS_CustomerProductID As Long, ByVal typConnection As IConnectionVars) As cls_WMS_CustomerProduct
        Dim typWMS_CustomerProduct As New cls_WMS_CustomerProduct
        Try
            ' Example: ID 37 becomes the clause " WHERE [ID] = 37".
            typWMS_CustomerProduct = clsCustomerProduct.GetWMS_CustomerProduct(" WHERE [ID] = " & lWMS_CustomerProductID, typConnection)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_CustomerProduct
    End Function

    ''' <summary>
    ''' Only row 0 of the result is mapped. A clause matching several rows returns just the first
    ''' one, in whatever order the database returns them, because no ORDER BY is added.
    ''' </summary>
    Public Shared Function GetWMS_CustomerProduct(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_WMS_CustomerProduct
        Dim typWMS_CustomerProduct As New cls_WMS_CustomerProduct
        Try
            Dim sSQLStatement As String = ""
            sSQLStatement = clsCustomerProduct.GetSQL_WMS_CustomerProduct(typConnection, sSearchClause)
            typWMS_CustomerProduct = clsCustomerProduct.Populate_WMS_CustomerProduct(typConnection.dbcConnector.GetDataSet(sSQLStatement), typConnection, 0)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_CustomerProduct
    End Function

End Class
