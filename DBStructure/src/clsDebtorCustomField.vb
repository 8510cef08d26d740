' Maps rows of the DebtorCustomField table to cls_DebtorCustomFields objects and back, using SQL
' strings built by concatenation. Each object carries one cls_DebtorCustomField per numbered
' column, CustomField1 through CustomFieldCount. The Get methods build a SELECT, run it through
' typConnection.dbcConnector, and pass the DataSet to Populate_DebtorCustomFieldList. The write
' methods build INSERT or UPDATE text and run it with ExecSQL. Failures go to
' typConnection.chlHandler.Err_Handler instead of being thrown, so callers see a False, empty or
' default result. All members are Shared and keep no state between calls.
Imports LANTAVIA.Interfaces
Imports System.Reflection
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Public Class clsDebtorCustomField

#Region "Data Access"

    ''' <summary>
    ''' Turns the first table of the DataSet into a list with one entry per row. The list is created
    ''' before the Try and filled row by row, so an exception partway through returns the rows built
    ''' so far.
    ''' </summary>
    Public Shared Function Populate_DebtorCustomFieldList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_DebtorCustomFields)
        Dim mthIsEmpty As TrueFalseErrorType
        Dim rowElement As DataRow

        Populate_DebtorCustomFieldList = New List(Of cls_DebtorCustomFields)
        Try
            mthIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' DatasetIsEmpty has three outcomes. Error is reported, True (no rows) leaves the list
            ' empty, and False (has rows) fills it.
            If mthIsEmpty <> TrueFalseErrorType.Error Then
                If mthIsEmpty = TrueFalseErrorType.False Then
                    For Each rowElement In dtsDataset.Tables(0).Rows
                        Dim typDebtorCustomFields = New cls_DebtorCustomFields()

                        typDebtorCustomFields.ID = rowElement("ID")
                        typDebtorCustomFields.DebtorID = rowElement("DebtorID")
                        ' Reads columns CustomField1..CustomFieldCount by building each name. For
                        ' example, a count of 3 reads CustomField1, CustomField2 and CustomField3.
                        ' Because of ToString, a DBNull column becomes an empty string rather than
                        ' Nothing.
                        For i As Integer = 1 To cls_DebtorCustomField.CustomFieldCount
                            Dim customField = rowElement("CustomField" & i.ToString).ToString
                            ' CustomFieldNo keeps the column number, which the Insert and Update
                            ' builders later turn back into a column name.
                            Dim typDebtorCustomField = New cls_DebtorCustomField() With {.CustomFieldNo = i, .CustomField = customField}
                            typDebtorCustomFields.CustomFieldValues.Add(typDebtorCustomField)
                        Next
                        Populate_DebtorCustomFieldList.Add(typDebtorCustomFields)
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the UPDATE text built below and returns ExecSQL's result. On False, it reports the
    ''' exception held by the connector.
    ''' </summary>
    Public Shared Function UpdateDebtorCustomField(ByVal typDebtorCustomField As cls_DebtorCustomFields, ByVal typConnection As IConnectionVars) As Boolean
        Dim bolReturnValue As Boolean = False
        Try
            Dim sSqlString As String = GetSQL_Update_DebtorCustomField(typDebtorCustomField, typConnection)
            bolReturnValue = typConnection.dbcConnector.ExecSQL(sSqlString)
            If bolReturnValue = False Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolReturnValue
    End Function

    ''' <summary>
    ''' Same flow as the update, but after reporting a failure it clears the connector's stored
    ''' exception.
    ''' </summary>
    Public Shared Function InsertDebtorCustomField(ByVal typDebtorCustomField As cls_DebtorCustomFields, ByVal typConnection As IConnectionVars) As Boolean
        Dim bolReturnValue As Boolean = False
        Try
            Dim sSqlString As String = GetSQL_Insert_DebtorCustomField(typDebtorCustomField, typConnection)
            bolReturnValue = typConnection.dbcConnector.ExecSQL(sSqlString)
            If bolReturnValue = False Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolReturnValue
    End Function

    ''' <summary>
    ''' Chooses between insert and update by looking the record up by its ID. A lookup result whose
    ''' ID is 0, such as the new object returned when no row matches, leads to an insert; anything
    ''' else leads to an update.
    ''' </summary>
    Public Shared Function SaveDebtorCustomField(ByVal typDebtorCustomField As cls_DebtorCustomFields, ByVal typConnection As IConnectionVars) As Boolean
        Dim bolReturnValue As Boolean

        Dim exist = GetDebtorCustomFields(" WHERE ID = " & typDebtorCustomField.ID, typConnection)
        If exist.ID = 0 Then
            bolReturnValue = InsertDebtorCustomField(typDebtorCustomField, typConnection)
        Else
            bolReturnValue = UpdateDebtorCustomField(typDebtorCustomField, typConnection)
        End If
        Return bolReturnValue
    End Function


#End Region

#Region "SQL Statements"
    ''' <summary>
    ''' Writes DebtorID plus only the custom fields present in CustomFieldValues; ID is not written.
    ''' Both loops walk the same list in the same order, so each column lines up with its value. For
    ''' example, fields 1 and 2 with DebtorID 5 give ([DebtorID], [CustomField1], [CustomField2])
    ''' VALUES (5, v1, v2).
    ''' </summary>
    Public Shared Function GetSQL_Insert_DebtorCustomField(ByVal typDebtorCustomFields As cls_DebtorCustomFields, ByVal typConnection As IConnectionVars) As String
        Dim strReturnValue As String = ""

        Try
            With typDebtorCustomFields
                strReturnValue = " INSERT INTO [DebtorCustomField] "
                strReturnValue = strReturnValue & " ( "
                strReturnValue = strReturnValue & "  [DebtorID] "
                For Each customField In .CustomFieldValues
                    strReturnValue = strReturnValue & ", [CustomField" & customField.CustomFieldNo.ToString & "] "
                Next
                strReturnValue = strReturnValue & " ) "
                strReturnValue = strReturnValue & " VALUES "
                strReturnValue = strReturnValue & " ( "
                ' DebtorID is appended as a bare number, while custom field text goes through
                ' Str2SQL.
                strReturnValue = strReturnValue & "  " & .DebtorID
                For Each customField In .CustomFieldValues
                    strReturnValue = strReturnValue & ", " & typConnection.dbcConnector.Str2SQL(customField.CustomField)
                Next
                strReturnValue = strReturnValue & " ) "
            End With
        Catch ex As Exception
            ' On error, returns a call to the LogCriticalError procedure naming this method
            ' instead of a half-built statement, so a caller that executes the result runs that
            ' call. The other builders do the same.
            strReturnValue = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Sets DebtorID and each listed custom field on the row whose ID matches the object's ID.
    ''' Fields missing from CustomFieldValues keep their stored values.
    ''' </summary>
    Public Shared Function GetSQL_Update_DebtorCustomField(ByVal typDebtorCustomFields As cls_DebtorCustomFields, ByVal typConnection As IConnectionVars) As String
        Dim strReturnValue As String = ""

        Try
            With typDebtorCustomFields
                strReturnValue = " UPDATE [DebtorCustomField] "
                strReturnValue = strReturnValue & " SET "
                strReturnValue = strReturnValue & " [DebtorID] = " & .DebtorID
                For Each customField In .CustomFieldValues
                    strReturnValue = strReturnValue & ", [CustomField" & customField.CustomFieldNo.ToString & "] = " & typConnection.dbcConnector.Str2SQL(customField.CustomField)
                Next
                strReturnValue = strReturnValue & " WHERE "
                strReturnValue = strReturnValue & " [ID] "
                strReturnValue = strReturnValue & " = "
                strReturnValue = strReturnValue & .ID
            End With
        Catch ex As Exception
            strReturnValue = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Builds a DELETE for the single row matching the object's ID; no other method here calls it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DebtorCustomField(ByVal typDebtorCustomField As cls_DebtorCustomFields, ByVal typConnection As IConnectionVars) As String
        Dim strReturnValue As String
        Try
            strReturnValue = " DELETE [DebtorCustomField] "
            strReturnValue = strReturnValue & " WHERE "
            strReturnValue = strReturnValue & " [ID] = " & typDebtorCustomField.ID
        Catch ex As Exception
            strReturnValue = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Lists ID, DebtorID and every numbered custom field in the same order Populate reads them.
    ''' sCondition is appended verbatim, so it must begin with a space and its own WHERE or ORDER
    ''' BY. The empty default selects every row.
    ''' </summary>
    Public Shared Function GetSQL_DebtorCustomField(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strReturnValue As String
        Try
            strReturnValue = " SELECT "
            strReturnValue = strReturnValue & "  [ID] "
            strReturnValue = strReturnValue & ", [DebtorID] "
            For i As Integer = 1 To cls_DebtorCustomField.CustomFieldCount
                strReturnValue = strReturnValue & ", [CustomField" & i.ToString & "] "
            Next
            strReturnValue = strReturnValue & " FROM [DebtorCustomField] "
            strReturnValue = strReturnValue & sCondition
        Catch ex As Exception
            strReturnValue = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturnValue
    End Function

#End Region

#Region "Get Entities"

    ''' <summary>
    ''' Convenience overload that wraps the ID in a WHERE [ID] clause and delegates to the string
    ''' overload.
    ''' </summary>
    Public Shared Function GetDebtorCustomFields(ByVal lDebtorCustomFieldID As Long, ByVal typConnection As IConnectionVars) As cls_DebtorCustomFields
        Dim typReturnValue As cls_DebtorCustomFields = New cls_DebtorCustomFields
        Try
            typReturnValue = GetDebtorCustomFields(" WHERE [ID] = " & lDebtorCustomFieldID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturnValue
    End Function

    ''' <summary>
    ''' Returns only the first row the search clause yields, or a new empty object when nothing
    ''' matches. Without an ORDER BY in the clause, which row comes first is left to the database.
    ''' </summary>
    Public Shared Function GetDebtorCustomFields(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_DebtorCustomFields
        Dim lstDebtorCustomFields As List(Of cls_DebtorCustomFields)

        Try
            Dim sSqlString As String = GetSQL_DebtorCustomField(typConnection, sSearchClause)
            lstDebtorCustomFields = Populate_DebtorCustomFieldList(typConnection.dbcConnector.GetDataSet(sSqlString), typConnection)
            If lstDebtorCustomFields.Count > 0 Then
                Return lstDebtorCustomFields(0)
            Else
                Return New cls_DebtorCustomFields
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' List form of the lookup. It returns every matching row, or an empty list when the query
    ''' fails or finds nothing.
    ''' </summary>
    Public Shared Function GetDebtorCustomFieldList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_DebtorCustomFields)
        GetDebtorCustomFieldList = New List(Of cls_DebtorCustomFields)
        Try
            Dim sSqlString As String = GetSQL_DebtorCustomField(typConnection, sSearchClause)
            GetDebtorCustomFieldList = Populate_DebtorCustomFieldList(typConnection.dbcConnector.GetDataSet(sSqlString), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "IsExist functions"
    ''' <summary>
    ''' Reports whether any row other than lExceptID has CustomField1 equal to sCode. Passing the
    ''' record's own ID lets an edit skip matching itself, while the default 0 adds only an [ID]
    ''' &lt;&gt; 0 filter.
    ''' </summary>
    Public Shared Function IsExist_DebtorCustomField(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bolReturnValue As Boolean = False
        Try
            Dim sSqlString As String = GetSQL_DebtorCustomField(typConnection, " WHERE [CustomField1] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSqlString)
            ' The result inverts DatasetIsEmpty: a non-empty DataSet means a match exists. A query
            ' error is reported and then counts as no match.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolReturnValue
    End Function

#End Region

End Class
