Imports System.Reflection
Imports CommonLibrary
Imports LANTAVIA
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

''' <summary>
''' Shared data-access helpers for the POSProduct table. Every method reports failures to
''' typConnection.chlHandler and then returns a default value (False, an empty string, an empty list
''' or a blank entity) instead of letting the exception reach the caller.
''' </summary>
Public Class clsPOSProduct

    ''' <summary>
    ''' Populate POSProduct list based in DataSet returned after executing GetSQL_POSProduct
    ''' </summary>
    ''' <param name="dtsDataset">DynamicDBConnector DataSet returned after executing the query based in GetSQL_POSProduct</param>
    ''' <param name="typConnection">IConnectionVars structure with DB handlers and tables variables names</param>
    ''' <param name="iRow">DataRow on DataSet to populate</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function Populate_POSProduct(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_POSProduct)
        Dim ltypReturnList As New List(Of cls_POSProduct)
        Try
            'ERR: Validate if DataSet is Nothing
            Dim iDatasetIsEmpty As LANTAVIA.Enums.TrueFalseErrorType
            Dim _typPOSProduct As cls_POSProduct
            ''validate the dataset
            iDatasetIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' Err is reported. False means rows exist and are loaded. True means empty, and no
            ' Case handles it, so an empty list is returned.
            Select Case iDatasetIsEmpty
                Case LANTAVIA.Enums.TrueFalseErrorType.Err
                    'ERR: Raise error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    For Each drwrw As DataRow In dtsDataset.Tables(0).Rows
                        'Process each entity result
                        _typPOSProduct = New cls_POSProduct()
                        ' CLng fails on a DBNull ID or ProductID. The catch then reports it, and
                        ' the rows added so far are still returned. A DBNull text column becomes
                        ' "" through ToString.
                        _typPOSProduct.ID = CLng(drwrw("ID"))
                        _typPOSProduct.ProductID = CLng(drwrw("ProductID"))
                        _typPOSProduct.Name = drwrw("Name").ToString
                        _typPOSProduct.Description = drwrw("Description").ToString
                        _typPOSProduct.SQLFilter = drwrw("SQLFilter").ToString
                        ltypReturnList.Add(_typPOSProduct)
                    Next
            End Select
        Catch ex As Exception
            'ERR: Raise error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ltypReturnList
    End Function

    ''' <summary>
    ''' Update values for a cls_POSProduct entity. Make sure you complete all properties.
    ''' </summary>
    ''' <param name="typPOSProduct">cls_POSProduct entity to be updated</param>
    ''' <param name="typConnection">IConnectionVars structure with DB handlers and tables variables names</param>
    ''' <returns>TRUE if update action result is successful.</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdatePOSProduct(ByVal typPOSProduct As cls_POSProduct, ByVal typConnection As IConnectionVars) As Boolean
        Dim bolReturnValue As Boolean = False
        Try
            Dim strSQLCmd As String = ""
            'Begin transaction
            typConnection.dbcConnector.BeginTransaction()
            'Populate the SQL Statement
            strSQLCmd = GetSQL_Update_POSProduct(typPOSProduct, typConnection)
            'Execute the SQL statement
            bolReturnValue = typConnection.dbcConnector.ExecTransaction(strSQLCmd)

            'Commit/Rollaback transaction
            If bolReturnValue Then
                ' Commit only after a successful execute. A failed commit turns bolReturnValue
                ' False and falls into the rollback below.
                bolReturnValue = typConnection.dbcConnector.CommitTransaction()
            End If
            ' Reached for a failed execute or a failed commit.
            If Not (bolReturnValue) Then
                typConnection.dbcConnector.RollbackTransaction()
                'ERR: Raise error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            'ERR: Raise error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolReturnValue
    End Function

    ''' <summary>
    ''' Insert a new record for a cls_POSProduct entity. Make sure you complete all required properties.
    ''' </summary>
    ''' <param name="typPOSProduct">cls_POSProduct entity to be inserted</param>
    ''' <param name="typConnection">IConnectionVars structure with DB handlers and tables variables names</param>
    ''' <returns>TRUE if insert action result is successful.</returns>
    ''' <remarks></remarks>
    Public Shared Function InsertPOSProduct(ByVal typPOSProduct As cls_POSProduct, ByVal typConnection As IConnectionVars) As Boolean
        Dim bolReturnValue As Boolean = False
        Try
            Dim strSQLCmd As String = ""
            'Begin transaction
            typConnection.dbcConnector.BeginTransaction()
            'Populate the SQL Statement
            strSQLCmd = GetSQL_Insert_POSProduct(typPOSProduct, typConnection)
            'Execute the SQL statement
            bolReturnValue = typConnection.dbcConnector.ExecTransaction(strSQLCmd)
            'Get the las inserted ID
            typPOSProduct.ID = typConnection.dbcConnector.Identity

            'Get reference ID for Reference
            typPOSProduct.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", LANTAVIA.Enums.ReturnTypes.NumField1, LANTAVIA.Enums.ePOSAttributeReference.POSProduct, False).ID

            'Add all the ordered attributes
            For Each _typPOSAttribute As cls_POSAttribute In typPOSProduct.AttributeList
                _typPOSAttribute.ReferenceID = typPOSProduct.ID
                _typPOSAttribute.ReferenceTypeID = typPOSProduct.ReferenceTypeID
                clsPOSAttribute.InsertPOSAttribute(_typPOSAttribute, typConnection)
            Next

            'Commit/Rollaback transaction
            If bolReturnValue Then
                bolReturnValue = typConnection.dbcConnector.CommitTransaction()
            End If
            ' Covers both a failed execute and a failed commit.
            If Not (bolReturnValue) Then
                typConnection.dbcConnector.RollbackTransaction()
                'ERR: Raise error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                'ERR: Clear error exceptions
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            ' BeginTransaction is the first step in the Try, so any exception raised here comes
            ' after the transaction was opened, and it is rolled back.
            typConnection.dbcConnector.RollbackTransaction()
            'ERR: Raise error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolReturnValue
    End Function

    ''' <summary>
    ''' Delete a record from DB for a specific cls_POSProduct entity
    ''' </summary>
    ''' <param name="typPOSProduct">Specific cls_POSProduct entity to be deleted</param>
    ''' <param name="typConnection">IConnectionVars structure with DB handlers and tables variables names</param>
    ''' <returns>TRUE if delete action result is successful.</returns>
    ''' <remarks></remarks>
    Public Shared Function DeletePOSProduct(ByVal typPOSProduct As cls_POSProduct, ByVal typConnection As IConnectionVars) As Boolean
        Dim bolReturnValue As Boolean = False
        Try
            Dim strSQLCmd As String = ""
            'Begin transaction
            typConnection.dbcConnector.BeginTransaction()
            'Populate the SQL Statement
            strSQLCmd = GetSQL_Delete_POSProduct(typPOSProduct, typConnection)
            'Execute the SQL statement
            bolReturnValue = typConnection.dbcConnector.ExecTransaction(strSQLCmd)
            'Commit/Rollaback transaction
            If bolReturnValue Then
                bolReturnValue = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not (bolReturnValue) Then
                typConnection.dbcConnector.RollbackTransaction()
                'ERR: Raise error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                'ERR: Clear error exceptions
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            'ERR: Raise error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolReturnValue
    End Function

    ''' <summary>
    ''' Create the SQL statement needed to perform an insert action for a cls_POSProduct entity.
    ''' </summary>
    ''' <param name="typPOSProduct">cls_POSProduct entity to be used for insert SQL statemente creation.</param>
    ''' <param name="typConnection">IConnectionVars structure with DB handlers and tables variables names</param>
    ''' <returns>String with the SQL statement to be used in a Insert action</returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetSQL_Insert_POSProduct(ByVal typPOSProduct As cls_POSProduct, ByVal typConnection As IConnectionVars) As String
        Dim strReturnSQL As String = ""
        Try
            Dim _typPOSProduct As cls_POSProduct = typPOSProduct
            ' [ID] is not in the column list. The database assigns it, and InsertPOSProduct reads
            ' it back through Identity.
            strReturnSQL = " INSERT INTO [POSProduct] "
            strReturnSQL &= " ( "
            strReturnSQL &= "  [ProductID] "
            strReturnSQL &= ", [Name] "
            strReturnSQL &= ", [Description] "
            strReturnSQL &= ", [SQLFilter] "
            strReturnSQL &= " ) "
            strReturnSQL &= " VALUES "
            strReturnSQL &= " ( "
            ' ProductID is appended as a bare number, while the text fields go through Str2SQL.
            ' ProductID 5 produces "  5" inside VALUES.
            strReturnSQL &= "  " & _typPOSProduct.ProductID
            strReturnSQL &= ", " & typConnection.dbcConnector.Str2SQL(_typPOSProduct.Name)
            strReturnSQL &= ", " & typConnection.dbcConnector.Str2SQL(_typPOSProduct.Description)
            strReturnSQL &= ", " & typConnection.dbcConnector.Str2SQL(_typPOSProduct.SQLFilter)
            strReturnSQL &= " ) "
            ' This clears only the local reference; the caller's entity is untouched.
            _typPOSProduct = Nothing
        Catch ex As Exception
            'ERR: Raise error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' On error the statement is empty, and callers still pass it to ExecTransaction.
            strReturnSQL = ""
        End Try
        Return strReturnSQL
    End Function

    ''' <summary>
    ''' Create the SQL statement needed to perform an update action for a cls_POSProduct entity.
    ''' </summary>
    ''' <param name="typPOSProduct">cls_POSProduct entity to be used for update SQL statemente creation.</param>
    ''' <param name="typConnection">IConnectionVars structure with DB handlers and tables variables names</param>
    ''' <returns>String with the SQL statement to be used in a Update action</returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetSQL_Update_POSProduct(ByVal typPOSProduct As cls_POSProduct, ByVal typConnection As IConnectionVars) As String
        Dim strReturnSQL As String = ""
        Try
            Dim _typPOSProduct As cls_POSProduct = typPOSProduct
            strReturnSQL = " UPDATE [POSProduct] "
            strReturnSQL &= " SET "
            ' Numbers are appended bare and text goes through Str2SQL. ProductID 5 and ID 12 give
            ' " SET  [ProductID] = 5, … WHERE  [ID]  = 12".
            strReturnSQL &= "  [ProductID] = " & _typPOSProduct.ProductID
            strReturnSQL &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(_typPOSProduct.Name)
            strReturnSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(_typPOSProduct.Description)
            strReturnSQL &= ", [SQLFilter] = " & typConnection.dbcConnector.Str2SQL(_typPOSProduct.SQLFilter)
            strReturnSQL &= " WHERE "
            strReturnSQL &= " [ID] "
            strReturnSQL &= " = "
            ' The WHERE clause uses only ID, so the entity must already hold the ID of the row
            ' being changed.
            strReturnSQL &= _typPOSProduct.ID
            _typPOSProduct = Nothing
        Catch ex As Exception
            'ERR: Raise error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strReturnSQL = ""
        End Try
        Return strReturnSQL
    End Function

    ''' <summary>
    ''' Create the SQL statement needed to perform delete action for a cls_POSProduct entity.
    ''' </summary>
    ''' <param name="typPOSProduct">cls_POSProduct entity to be deleted</param>
    ''' <param name="typConnection">IConnectionVars structure with DB handlers and tables variables names</param>
    ''' <returns>String with the SQL statement to be used in a Delete action</returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetSQL_Delete_POSProduct(ByVal typPOSProduct As cls_POSProduct, ByVal typConnection As IConnectionVars) As String
        Dim strReturnSQL As String = ""
        Try
            ' T-SQL accepts DELETE without FROM. Only ID is used, so the other properties of the
            ' entity do not matter here.
            strReturnSQL = " DELETE [POSProduct] "
            strReturnSQL &= " WHERE "
            strReturnSQL &= " [ID] = " & typPOSProduct.ID
        Catch ex As Exception
            'ERR: Raise error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strReturnSQL = ""
        End Try
        Return strReturnSQL
    End Function

    ''' <summary>
    ''' Create the SQL statement needed to perform a select action for a cls_POSProduct entity.
    ''' </summary>
    ''' <param name="typConnection">IConnectionVars structure with DB handlers and tables variables names</param>
    ''' <param name="sCondition">Condition or additional clauses to make a specific search.</param>
    ''' <returns>String with the SQL statement to be used in a Select action</returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetSQL_POSProduct(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strReturnSQL As String = ""
        Try
            'Select Clause
            strReturnSQL = " SELECT "
            ' These names must match the columns read by Populate_POSProduct.
            strReturnSQL &= "  [ID] "
            strReturnSQL &= ", [ProductID] "
            strReturnSQL &= ", [Name] "
            strReturnSQL &= ", [Description] "
            strReturnSQL &= ", [SQLFilter] "
            'From Clause
            strReturnSQL &= " FROM [POSProduct] "
            'Condition Clause (If apply)
            strReturnSQL &= sCondition
        Catch ex As Exception
            'ERR: Raise error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strReturnSQL = ""
        End Try
        Return strReturnSQL
    End Function

    ''' <summary>
    ''' Refresh the information of a specific cls_POSProduct entity
    ''' </summary>
    ''' <param name="lPOSProductID">Specific cls_POSProduct ID to be searched</param>
    ''' <param name="typConnection">IConnectionVars structure with DB handlers and tables variables names</param>
    ''' <returns>cls_POSProduct entity based in ID</returns>
    ''' <remarks></remarks>
    Public Shared Function GetPOSProduct(ByVal lPOSProductID As Long, ByVal typConnection As IConnectionVars) As cls_POSProduct
        Dim _typReturnValue As New cls_POSProduct
        Try
            ' The ID is appended as a bare number, so 42 gives " WHERE [ID] = 42". A missing row
            ' yields the blank entity from the string overload.
            _typReturnValue = GetPOSProduct(" WHERE [ID] = " & lPOSProductID, typConnection)
        Catch ex As Exception
            'ERR: Raise error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return _typReturnValue
    End Function

    ''' <summary>
    ''' Retrieve the  information of a cls_POSProduct entity using a free criteria condition. 
    ''' </summary>
    ''' <param name="sSearchClause">SQL conditions to limit the returning record from DB</param>
    ''' <param name="typConnection">IConnectionVars structure with DB handlers and tables variables names</param>
    ''' <returns>cls_POSProduct entity. If more than one cls_POSProduct match the condition, returns one (the first)</returns>
    ''' <remarks></remarks>
    Public Shared Function GetPOSProduct(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_POSProduct
        Dim _typReturnValue As New cls_POSProduct
        Try
            Dim strSQLStatement As String = ""
            'Populate the SQL Statement
            strSQLStatement = GetSQL_POSProduct(typConnection, sSearchClause)
            ' Takes the first row only. When nothing matches, Populate_POSProduct returns an empty
            ' list and indexing (0) throws. The catch below reports it, and the blank entity
            ' created above is returned.
            _typReturnValue = Populate_POSProduct(typConnection.dbcConnector.GetDataSet(strSQLStatement), typConnection, 0)(0)
        Catch ex As Exception
            'ERR: Raise error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return _typReturnValue
    End Function

    ''' <summary>
    ''' Retrieve the list of cls_POSProduct entities based in a free criteria condition. 
    ''' </summary>
    ''' <param name="sSearchClause">SQL conditions to limit the returning record from DB</param>
    ''' <param name="typConnection">IConnectionVars structure with DB handlers and tables variables names</param>
    ''' <returns>LIST(OF cls_POSProduct) with all entities the matched the search criteria.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetPOSProductList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_POSProduct)
        Dim _ltypReturnValue As New List(Of cls_POSProduct)
        Try
            Dim strSQLStatement As String = ""
            'Populate the SQL Statement
            strSQLStatement = GetSQL_POSProduct(typConnection, sSearchClause)
            ' Populate_POSProduct already returns an empty list when there are no rows or an error
            ' occurs, so this never yields Nothing.
            _ltypReturnValue = Populate_POSProduct(typConnection.dbcConnector.GetDataSet(strSQLStatement), typConnection, 0)
        Catch ex As Exception
            'ERR: Raise error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return _ltypReturnValue
    End Function

    ''' <summary>
    ''' Verify if a specific cls_POSProduct name exists on POSProduct table
    ''' </summary>
    ''' <param name="sCode">cls_POSProduct name to be searched</param>
    ''' <param name="typConnection">IConnectionVars structure with DB handlers and tables variables names</param>
    ''' <param name="lExceptID">POSProduct ID to be excluded in the search</param>
    ''' <returns>TRUE if name is found on POSProduct table</returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function IsExist_POSProduct(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bolReturnValue As Boolean = False
        Try
            Dim strSQLCmd As String = ""
            ' Pass the entity's own ID when editing so that its current name does not count as a
            ' duplicate. For "Soda" with lExceptID 12 this builds " WHERE [Name] = " &
            ' Str2SQL("Soda") & " AND [ID] <> 12". The default 0 is compared like any other ID.
            strSQLCmd = GetSQL_POSProduct(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsDSCount As DataSet = typConnection.dbcConnector.GetDataSet(strSQLCmd)
            'Validate dataset
            Dim iDatasetIsEmpty As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDSCount)
            Select Case iDatasetIsEmpty
                Case LANTAVIA.Enums.TrueFalseErrorType.Err
                    'ERR: Raise error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' A database error returns False, the same as "name not found", so callers
                    ' cannot tell the two apart from the result.
                    Return False
                ' Any matching row, even more than one, counts as the name existing.
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    'If DB has values, then the name exists
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            'ERR: Raise error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, and returns False.
        Return bolReturnValue
    End Function

End Class
