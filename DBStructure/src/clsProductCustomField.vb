' Maps rows of the ProductCustomField table to and from cls_ProductCustomFields entities. Each row
' holds an ID, a product ID and forty numbered text columns. Reads build a SELECT with
' GetSQL_ProductCustomField, run it through the connection's dataset call, and pass the result to
' Populate_ProductCustomFieldList, which turns each row into an entity with one value object per
' column. Writes go through SaveProductCustomField, which looks the ID up and then takes the
' insert or update path; each path builds its statement text and hands it to ExecSQL. Failures
' inside the builders and query methods are reported to the connection's error handler rather than
' thrown, so callers see empty, default or False results.
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Public Class clsProductCustomField

#Region "Properties"
    ''' <summary>
    ''' Number of numbered custom columns the table is read with. The SELECT builder and the row
    ''' reader both loop from 1 to this value, so the constant and the table's columns must change
    ''' together.
    ''' </summary>
    Const MAX_CUSTOM_FIELD_COUNT As Integer = 40
#End Region

#Region "Populate Function"

    ''' <summary>
    ''' Turns the first table of a query result into entities. An empty result gives an empty list,
    ''' and so does an error from the emptiness check, which is also reported. Each row must have
    ''' ID, ProductID and CustomField1 to CustomField40 columns. A missing column or a null ID
    ''' throws and is reported, and the rows converted before it are still returned.
    ''' </summary>
    Public Shared Function Populate_ProductCustomFieldList(ByVal dtsDataset As DataSet,
ByVal typConnection As IConnectionVars) As List(Of cls_ProductCustomFields)

        Dim lstProductCustomFields As New List(Of cls_ProductCustomFields)
        Try

            Dim typTrueFalseError As TrueFalseErrorType

            typTrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case typTrueFalseError
                Case TrueFalseErrorType.ucError
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.ucFalse
                    For Each dtr As DataRow In dtsDataset.Tables(0).Rows
                        Dim objProductCustomField As New cls_ProductCustomFields
                        objProductCustomField.ID = CLng(dtr("ID"))
                        objProductCustomField.ProductID = CLng(dtr("ProductID"))
                        ' Values are built in column order, so CustomFieldValues(0) holds
                        ' CustomField1 and each CustomFieldNo matches its column number. A
                        ' database null becomes an empty string through ToString.
                        For lCounter As Integer = 1 To MAX_CUSTOM_FIELD_COUNT
                            Dim objCustomFieldValue As New cls_ProductCustomField
                            objCustomFieldValue.CustomFieldNo = lCounter
                            objCustomFieldValue.CustomField = dtr("CustomField" & lCounter.ToString).ToString
                            objProductCustomField.CustomFieldValues.Add(objCustomFieldValue)
                        Next
                        lstProductCustomFields.Add(objProductCustomField)
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, MsgBoxStyle.Critical)
        End Try
        Return lstProductCustomFields

    End Function

#End Region

#Region "Manipulation Functions"

    ''' <summary>
    ''' Builds an UPDATE keyed on the entity's ID and runs it. When ExecSQL gives False, the
    ''' connector's stored exception is reported and False is returned.
    ''' </summary>
    Public Shared Function UpdateProductCustomField(ByVal typProductCustomField As cls_ProductCustomFields,
ByVal typConnection As IConnectionVars) As Boolean

        Dim bRet As Boolean = False

        Try
            Dim sSQL As String
            sSQL = GetSQL_Update_ProductCustomField(typProductCustomField, typConnection)
            bRet = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bRet Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, MsgBoxStyle.Critical)

        End Try
        Return bRet

    End Function

    Public Shared Function InsertProductCustomField(ByVal typProductCustomField As cls_ProductCustomFields,
ByVal typConnection As IConnectionVars) As Boolean

        Dim bRet As Boolean = False
        Try
            Dim sSQL As String
            sSQL = GetSQL_Insert_ProductCustomField(typProductCustomField, typConnection)
            bRet = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bRet Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, MsgBoxStyle.Critical)

        End Try
        Return bRet

    End Function

    ''' <summary>
    ''' Chooses insert or update by looking the entity's ID up in the table. When no row matches,
    ''' the lookup returns a new entity, and an ID of 0 on that result selects the insert; any
    ''' matching row selects the update.
    ''' </summary>
    Public Shared Function SaveProductCustomField(ByVal typProductCustomField As cls_ProductCustomFields,
ByVal typConnection As IConnectionVars) As Boolean

        Dim bRet As Boolean
        Dim typExistingProductCustomField As cls_ProductCustomFields
        typExistingProductCustomField = GetProductCustomFields(" WHERE ID = " & typProductCustomField.ID, typConnection)
        If typExistingProductCustomField.ID = 0 Then
            bRet = InsertProductCustomField(typProductCustomField, typConnection)
        Else
            bRet = UpdateProductCustomField(typProductCustomField, typConnection)
        End If
        Return bRet

    End Function

#End Region

#Region "Generic Functions"

    ''' <summary>
    ''' Lists columns and values from the entity's own CustomFieldValues, so the statement covers
    ''' only the fields present rather than all forty, and each column name comes from
    ''' CustomFieldNo. For ProductID 7 with fields numbered 1 and 2, the text reads INSERT INTO
    ''' [ProductCustomField] ( [ProductID], [CustomField1], [CustomField2] ) VALUES ( 7, a, b ),
    ''' where a and b are the values passed through Str2SQL. ID is not written.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ProductCustomField(ByVal typProductCustomFields As cls_ProductCustomFields, ByVal typConnection As IConnectionVars) As String

        Dim sSQLStmt As String = ""
        Try
            Dim objCustomFields As cls_ProductCustomFields = typProductCustomFields

            sSQLStmt = " INSERT INTO [ProductCustomField] "
            sSQLStmt &= " ( "
            sSQLStmt &= "  [ProductID] "
            For Each objCustomField In objCustomFields.CustomFieldValues
                sSQLStmt &= ", [CustomField" & objCustomField.CustomFieldNo.ToString & "] "
            Next
            sSQLStmt &= " ) "
            sSQLStmt &= " VALUES "
            sSQLStmt &= " ( "
            sSQLStmt &= "  " & objCustomFields.ProductID
            ' Values are walked in the same order as the column list above, so the nth value lands
            ' in the nth named column.
            For Each objCustomField In objCustomFields.CustomFieldValues
                sSQLStmt &= ", " & typConnection.dbcConnector.Str2SQL(objCustomField.CustomField)
            Next
            sSQLStmt &= " ) "

            objCustomFields = Nothing

        Catch ex As Exception
            ' On failure the caller gets a call to the LogCriticalError procedure, named after
            ' this method, instead of a partial statement. Executing the returned text then runs
            ' that call rather than incomplete SQL.
            sSQLStmt = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLStmt

    End Function

    ''' <summary>
    ''' Sets ProductID and each custom field present in CustomFieldValues, leaves other numbered
    ''' columns as they are, and targets the row by ID. For ID 5, ProductID 7 and field 3 with value
    ''' v, the text ends SET [ProductID] = 7, [CustomField3] = v WHERE [ID] = 5, with v passed
    ''' through Str2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Update_ProductCustomField(ByVal typProductCustomFields As cls_ProductCustomFields, ByVal typConnection As IConnectionVars) As String

        Dim sSQLStmt As String = ""
        Try
            Dim objCustomFields As cls_ProductCustomFields = typProductCustomFields

            sSQLStmt = " UPDATE [ProductCustomField] "
            sSQLStmt &= " SET "
            sSQLStmt &= " [ProductID] = " & objCustomFields.ProductID
            For Each objCustomField In objCustomFields.CustomFieldValues
                sSQLStmt &= ", [CustomField" & objCustomField.CustomFieldNo.ToString & "] = " & typConnection.dbcConnector.Str2SQL(objCustomField.CustomField)
            Next
            sSQLStmt &= " WHERE "
            sSQLStmt &= " [ID] "
            sSQLStmt &= " = "
            sSQLStmt &= objCustomFields.ID

            objCustomFields = Nothing

        Catch ex As Exception
            sSQLStmt = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLStmt

    End Function

    ''' <summary>
    ''' Builds the delete by ID only; this class does not execute it, so running it is up to the
    ''' caller.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ProductCustomField(ByVal typProductCustomField As cls_ProductCustomFields, ByVal typConnection As IConnectionVars) As String
        Dim sSQLStmt As String
        Try
            sSQLStmt = " DELETE [ProductCustomField] "
            sSQLStmt &= " WHERE "
            sSQLStmt &= " [ID] = " & typProductCustomField.ID
        Catch ex As Exception
            sSQLStmt = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLStmt
    End Function

    ''' <summary>
    ''' Builds the SELECT of ID, ProductID and all forty custom columns, then appends sCondition
    ''' exactly as given. The condition must therefore carry its own leading WHERE and spacing. With
    ''' the default empty string, every row is selected.
    ''' </summary>
    Public Shared Function GetSQL_ProductCustomField(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQLStmt As String
        Try
            sSQLStmt = " SELECT "
            sSQLStmt &= "  [ID] "
            sSQLStmt &= ", [ProductID] "
            For lCounter As Integer = 1 To MAX_CUSTOM_FIELD_COUNT
                sSQLStmt &= ", [CustomField" & lCounter.ToString & "] "
            Next
            sSQLStmt &= " FROM [ProductCustomField] "
            sSQLStmt &= sCondition
        Catch ex As Exception
            sSQLStmt = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLStmt
    End Function

    ''' <summary>
    ''' Looks a record up by its key through the search-clause overload; if nothing matches, the
    ''' result is a new, unfilled entity.
    ''' </summary>
    Public Shared Function GetProductCustomFields(ByVal lProductCustomFieldID As Long, ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_ProductCustomFields
        Dim typProductCustomFields As New LANTAVIA.Entities.cls_ProductCustomFields
        Try
            typProductCustomFields = GetProductCustomFields(" WHERE [ID] = " & lProductCustomFieldID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, MsgBoxStyle.Critical)
        End Try
        Return typProductCustomFields
    End Function

    ''' <summary>
    ''' Runs the search and keeps only the first row in the dataset's order. Any further rows are
    ''' dropped, and with no match a new entity is returned.
    ''' </summary>
    Public Shared Function GetProductCustomFields(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_ProductCustomFields
        Try
            Dim sSQL As String
            sSQL = GetSQL_ProductCustomField(typConnection, sSearchClause)
            Dim lstProductCustomFields As List(Of cls_ProductCustomFields) = Populate_ProductCustomFieldList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If lstProductCustomFields.Count > 0 Then
                Return lstProductCustomFields(0)
            End If
            GetProductCustomFields = New LANTAVIA.Entities.cls_ProductCustomFields
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as the single-record lookup but returns every converted row. The result
    ''' starts as an empty list, so a failure before the assignment still gives an empty list.
    ''' </summary>
    Public Shared Function GetProductCustomFieldList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_ProductCustomFields)
        GetProductCustomFieldList = New List(Of cls_ProductCustomFields)
        Try
            Dim sSQL As String
            sSQL = GetSQL_ProductCustomField(typConnection, sSearchClause)
            GetProductCustomFieldList = Populate_ProductCustomFieldList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Tells whether any record other than lExceptID has CustomField1 equal to sCode. A non-empty
    ''' result gives True. An empty result, a reported query error or an exception gives False. With
    ''' the default lExceptID of 0, only a row whose ID is 0 is left out.
    ''' </summary>
    Public Shared Function IsExist_ProductCustomField(ByVal sCode As String,
ByVal typConnection As IConnectionVars,
Optional ByVal lExceptID As Long = 0) As Boolean

        Dim bRetVal As Boolean = False
        Try
            Dim sSQL As String
            sSQL = GetSQL_ProductCustomField(typConnection, " WHERE [CustomField1] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsDataset As DataSet
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.ucError
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.ucFalse
                    Return True
                Case TrueFalseErrorType.ucTrue
                    Return False

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, MsgBoxStyle.Critical)
        End Try

        Return bRetVal
    End Function

#End Region

End Class
