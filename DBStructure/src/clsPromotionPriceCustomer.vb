Public Class clsPromotionPriceCustomer
    ''' <summary>
    ''' Populate an PromotionPriceCustomer data structure given a DataView, row number and PromotionPriceCustomer system.
    ''' </summary>
    ''' <param name="dtvLines">DataView, result of a SQL execution</param>
    ''' <param name="iRow">Current row to work in</param>
    ''' <param name="typConnection">Current IConnectionVars datatype</param>
    ''' <returns>Populated PromotionPriceCustomer data structure</returns>
    Public Shared Function Populate_PromotionPriceCustomer(ByVal dtvLines As DataView, ByVal iRow As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_PromotionPriceCustomer
        Dim typPromotionPriceCustomer As New LANTAVIA.Entities.cls_PromotionPriceCustomer 'the return value
        Try
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf iRow < dtvLines.Count Then
                'Get the specified row, if available
                Dim drwPromotionPriceCustomer As DataRowView = dtvLines.Item(iRow)

                'Create a PromotionPriceCustomer business object.
                typPromotionPriceCustomer.ID = drwPromotionPriceCustomer("ID")
                typPromotionPriceCustomer.PromotionPriceID = drwPromotionPriceCustomer("PromotionPriceID")
                typPromotionPriceCustomer.CustomerID = drwPromotionPriceCustomer("CustomerID")
                typPromotionPriceCustomer.CustomerGroupID = drwPromotionPriceCustomer("CustomerGroupID")
                typPromotionPriceCustomer.DeliveryRunID = drwPromotionPriceCustomer("DeliveryRunID")
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPromotionPriceCustomer
    End Function

#Region "Update/Insert"
    Public Shared Function UpdatePromotionPriceCustomer(ByVal typPromotionPriceCustomer As LANTAVIA.Entities.cls_PromotionPriceCustomer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        'this function will attempt to UPDATE a record and report an error if it did not update or update properly.
        UpdatePromotionPriceCustomer = False
        Try
            Dim sSQL As String = ""

            'Get the SQL UPDATE statement
            sSQL = GetSQL_Update_PromotionPriceCustomer(typPromotionPriceCustomer, typConnection)

            'Run the SQL statement
            UpdatePromotionPriceCustomer = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not UpdatePromotionPriceCustomer Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Shared Function InsertPromotionPriceCustomer(ByVal typPromotionPriceCustomer As LANTAVIA.Entities.cls_PromotionPriceCustomer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        'this function will attempt to INSERT a record and report an error if it did not insert properly.
        InsertPromotionPriceCustomer = False
        Try
            Dim sSQL As String = ""

            'get SQL insert  statement
            sSQL = GetSQL_Insert_PromotionPriceCustomer(typPromotionPriceCustomer, typConnection)

            'Run the SQL statement
            InsertPromotionPriceCustomer = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not InsertPromotionPriceCustomer Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Shared Function SavePromotionPriceCustomers(ByVal typPromotionPrice As LANTAVIA.Entities.cls_PromotionPrice, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        'this function will save the PromotionPriceCustomer collection.
        Try
            Dim sSQL As String = ""
            Dim bResults As Boolean

            'First, full delete all the Customers
            sSQL = GetSQL_Delete_PromotionPriceCustomer(typPromotionPrice.ID, typConnection)
            bResults = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bResults Then Return False

            'Then insert all PromotionPriceCustomers.
            For Each typPromotionPriceCustomer As LANTAVIA.Entities.cls_PromotionPriceCustomer In typPromotionPrice.Customers
                typPromotionPriceCustomer.PromotionPriceID = typPromotionPrice.ID
                sSQL = GetSQL_Insert_PromotionPriceCustomer(typPromotionPriceCustomer, typConnection)
                bResults = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not bResults Then Exit For
            Next
            Return bResults
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region


#Region "SQL Builders"
    ''' <summary>
    ''' Given an PromotionPriceCustomer data structure, get the SQL INSERT string.
    ''' </summary>
    ''' <param name="typPromotionPriceCustomer">Entity data structure to obtain the data from</param>
    ''' <param name="typConnection">Current IConnectionVars datatype</param>
    ''' <returns>String containing SQL INSERT command</returns>
    Public Shared Function GetSQL_Insert_PromotionPriceCustomer(ByVal typPromotionPriceCustomer As LANTAVIA.Entities.cls_PromotionPriceCustomer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = "" 'the return value

            Try
                With typPromotionPriceCustomer
                    sSQL = " INSERT INTO [PromotionPriceCustomer] "
                    sSQL += " ( "
                    sSQL += "  [PromotionPriceID] "
                    sSQL += ", [CustomerID] "
                    sSQL += ", [CustomerGroupID] "
                    sSQL += ", [DeliveryRunID] "
                    sSQL += " ) "
                    sSQL += " VALUES "
                    sSQL += " ( "
                    sSQL += "  " & .PromotionPriceID
                    sSQL += ", " & .CustomerID
                    sSQL += ", " & .CustomerGroupID
                    sSQL += ", " & .DeliveryRunID
                    sSQL += " ) "
                End With

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Given an PromotionPriceCustomer data structure, get the SQL UPDATE string.
    ''' </summary>
    ''' <param name="typPromotionPriceCustomer">Entity data structure to obtain the data from</param>
    ''' <param name="typConnection">Current IConnectionVars datatype</param>
    ''' <returns>String containing SQL UPDATE command</returns>
    Public Shared Function GetSQL_Update_PromotionPriceCustomer(ByVal typPromotionPriceCustomer As LANTAVIA.Entities.cls_PromotionPriceCustomer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = "" 'the return value

            Try
                With typPromotionPriceCustomer
                    sSQL = " UPDATE [PromotionPriceCustomer] "
                    sSQL += " SET "
                    sSQL += "  [PromotionPriceID] = " & .PromotionPriceID
                    sSQL += ", [CustomerID] = " & .CustomerID
                    sSQL += ", [CustomerGroupID] = " & .CustomerGroupID
                    sSQL += ", [DeliveryRunID] = " & .DeliveryRunID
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
    ''' Given an PromotionPriceCustomer ID, get the SQL DELETE string.
    ''' </summary>
    ''' <param name="lPromotionPriceID">ID of the data we want to delete</param>
    ''' <param name="typConnection">Current IConnectionVars datatype</param>
    ''' <returns>String containing SQL DELETE command</returns>
    Public Shared Function GetSQL_Delete_PromotionPriceCustomer(ByVal lPromotionPriceID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = "" 'the return value
        Try
            sSQL = " DELETE [PromotionPriceCustomer] "
            sSQL += " WHERE "
            sSQL += " [PromotionPriceID] = " & lPromotionPriceID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Given the search clause, search the PromotionPriceCustomer system and retrieve the SQL SELECT string.
    ''' </summary>
    ''' <param name="typConnection">Current IConnectionVars datatype</param>
    ''' <param name="sCondition">The WHERE clause, or which records should we fetch</param>
    ''' <returns>String containing SQL SELECT command</returns>
    Public Shared Function GetSQL_PromotionPriceCustomer(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = "" 'the return value
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [PromotionPriceID] "
            sSQL += ", [CustomerID] "
            sSQL += ", [CustomerGroupID] "
            sSQL += ", [DeliveryRunID] "
            sSQL += " FROM [PromotionPriceCustomer] "
            sSQL += sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region

#Region "Get"
    ''' <summary>
    ''' Given an PromotionPriceCustomer ID, get an PromotionPriceCustomer data structure.
    ''' </summary>
    ''' <param name="lPromotionPriceCustomerID">ID of the data we want to populate</param>
    ''' <param name="typConnection">Current IConnectionVars datatype</param>
    ''' <returns>Populated PromotionPriceCustomer data structure</returns>
    Public Shared Function GetPromotionPriceCustomer(ByVal lPromotionPriceCustomerID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_PromotionPriceCustomer
        Dim typPromotionPriceCustomer As New LANTAVIA.Entities.cls_PromotionPriceCustomer  'the return value

        Try
            typPromotionPriceCustomer = GetPromotionPriceCustomer(" WHERE [ID] = " & lPromotionPriceCustomerID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPromotionPriceCustomer
    End Function
    ''' <summary>
    ''' Given an PromotionPriceCustomer search clause, get an PromotionPriceCustomer data structure.
    ''' </summary>
    ''' <param name="sSearchClause">Retrieval conditions</param>
    ''' <param name="typConnection">Current IConnectionVars datatype</param>
    ''' <returns>Populated PromotionPriceCustomer data structure</returns>
    Public Shared Function GetPromotionPriceCustomer(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_PromotionPriceCustomer
        Dim typPromotionPriceCustomer As New LANTAVIA.Entities.cls_PromotionPriceCustomer  'the return value
        Try
            Dim sSQL As String = "" 'the SQL statement to be used here.

            'get the SQL statement for the PromotionPriceCustomer
            sSQL = GetSQL_PromotionPriceCustomer(typConnection, sSearchClause)

            'fetch the first PromotionPriceCustomer matching the condition given
            typPromotionPriceCustomer = Populate_PromotionPriceCustomer(typConnection.dbcConnector.GetDataView(sSQL), 0, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPromotionPriceCustomer
    End Function
#End Region

End Class
