' Maps rows of the CreditorCustomField table to cls_CreditorCustomFields objects and builds and
' runs the SQL that reads and writes them. GetSQL_CreditorCustomField builds a SELECT of ID,
' CreditorID and the numbered CustomField columns, plus a caller's clause. The dataset that query
' returns goes to Populate_CreditorCustomFieldList, which turns its rows into objects.
' SaveCreditorCustomField looks the record up by ID and then calls the insert or update path, each
' of which builds its SQL text and runs it through ExecSQL. All shared state comes in through the
' IConnectionVars argument, and errors go to chlHandler.Err_Handler while the method returns a
' default value instead of throwing.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports System.Windows.Forms

Public Class clsCreditorCustomField
  
    ''' <summary>
    ''' DatasetIsEmpty gives three outcomes, and only the not-empty case reads rows, all from
    ''' Tables(0). Each row gives one object whose CustomFieldValues get entries numbered 1 to
    ''' CustomFieldCount. For example, a count of 3 reads columns CustomField1, CustomField2 and
    ''' CustomField3 and adds entries numbered 1, 2 and 3.
    ''' </summary>
    Public Shared Function Populate_CreditorCustomFieldList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(of cls_CreditorCustomFields)

        Dim typCreditorCustomFieldList As New List(of cls_CreditorCustomFields)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Error
                    'There was an error in the code - Return of true indicates that error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    'The dataset isn't empty

                    For Each rowItem As DataRow In dtsDataset.Tables(0).Rows
                        Dim typCreditorCustomField As New cls_CreditorCustomFields
                        With typCreditorCustomField
                            ' ID and CreditorID are assigned without conversion, so a null in
                            ' either column throws and the Catch below stops the loop, keeping
                            ' only the rows already added.
                            .ID = rowItem("ID")
                            .CreditorID = rowItem("CreditorID")

                            For i As Integer = 1 To cls_CreditorCustomField.CustomFieldCount
                                ' Each value is read with ToString, so a database null becomes an
                                ' empty string rather than an error.
                                Dim objCustomField As New cls_CreditorCustomField With {
                                    .CustomFieldNo = i,
                                    .CustomField = rowItem("CustomField" & i.ToString).ToString
                                }
                                .CustomFieldValues.Add(objCustomField)
                            Next
                        End With

                        typCreditorCustomFieldList.Add(typCreditorCustomField)
                    Next

                ' An empty result adds nothing, so the caller gets an empty list, the same as
                ' after an error.
                Case TrueFalseErrorType.True
                    'The dataset is empty

            End Select

        Catch objException As Exception
            'An error occured
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typCreditorCustomFieldList
    End Function

    ''' <summary>
    ''' Returns ExecSQL's success flag, and a failed execution is passed to the error handler with
    ''' the connector's stored exception.
    ''' </summary>
    Public Shared Function UpdateCreditorCustomField(ByVal typCreditorCustomField As cls_CreditorCustomFields, _
                                                    ByVal typConnection As IConnectionVars) As Boolean

        Dim bTempResult As Boolean = False

        Try
            Dim strSQL As String
            ' If building the SQL failed, the builder returns an EXEC LogCriticalError statement,
            ' and that statement is what gets executed here.
            strSQL = GetSQL_Update_CreditorCustomField(typCreditorCustomField, typConnection)


            bTempResult = typConnection.dbcConnector.ExecSQL(strSQL)

            If bTempResult = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

        Catch objException As Exception
            'An error occured 
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return bTempResult
    End Function

    ''' <summary>
    ''' Same flow as the update path, except that it resets the connector's stored error after
    ''' reporting a failed execution.
    ''' </summary>
    Public Shared Function InsertCreditorCustomField(ByVal typCreditorCustomField As cls_CreditorCustomFields, _
                                                    ByVal typConnection As IConnectionVars) As Boolean
        Dim bTempResult As Boolean = False

        Try
            Dim strSQL As String
            strSQL = GetSQL_Insert_CreditorCustomField(typCreditorCustomField, typConnection)


            bTempResult = typConnection.dbcConnector.ExecSQL(strSQL)

            If bTempResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch objException As Exception
            'An error occured
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return bTempResult

    End Function

    ''' <summary>
    ''' The choice rests on the lookup returning ID 0 when no row matches, because
    ''' GetCreditorCustomFields returns a new object on no match or on error. A new record with ID 0
    ''' finds no row for WHERE ID = 0 and is inserted. An ID of 5 that exists is updated.
    ''' </summary>
    Public Shared Function SaveCreditorCustomField(ByVal typCreditorCustomField As cls_CreditorCustomFields,
                                            ByVal typConnection As IConnectionVars) As Boolean
        If GetCreditorCustomFields(" WHERE ID = " & typCreditorCustomField.ID, typConnection).ID = 0 Then
            Return InsertCreditorCustomField(typCreditorCustomField, typConnection)
        Else
            Return UpdateCreditorCustomField(typCreditorCustomField, typConnection)
        End If
    End Function

    ''' <summary>
    ''' The column list and the value list both walk CustomFieldValues in the same order, so they
    ''' line up, and only the entries present are written; ID is left out. For example, CreditorID 7
    ''' with entries 1 and 2 gives INSERT INTO [CreditorCustomField] ( [CreditorID], [CustomField1],
    ''' [CustomField2] ) VALUES ( 7, a, b ), where a and b are the values passed through Str2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_CreditorCustomField(ByVal typCreditorCustomFields As cls_CreditorCustomFields, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typCreditorCustomFields

                strSQL = " INSERT INTO [CreditorCustomField] "
                strSQL &= " ( "
                strSQL &= "  [CreditorID] "
                For Each oCustomField In .CustomFieldValues
                    strSQL &= ", [CustomField" & oCustomField.CustomFieldNo.ToString & "] "

                Next

                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & CStr(.CreditorID)

                For Each oCustomField In .CustomFieldValues
                    strSQL &= ", " & typConnection.dbcConnector.Str2SQL((oCustomField.CustomField))

                Next

                strSQL &= " ) "
            End With

        Catch objException As Exception
            'An error occured
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Sets CreditorID and the column for each entry present, keyed on the object's ID. Columns
    ''' with no entry in CustomFieldValues keep their stored values.
    ''' </summary>
    Public Shared Function GetSQL_Update_CreditorCustomField(ByVal typCreditorCustomFields As cls_CreditorCustomFields, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typCreditorCustomFields

                strSQL = " UPDATE [CreditorCustomField] "
                strSQL &= " SET "
                strSQL &= " [CreditorID] = " & CStr(.CreditorID)
                For Each oCustomField In .CustomFieldValues
                    strSQL &= ", [CustomField" & oCustomField.CustomFieldNo.ToString & "] = " & typConnection.dbcConnector.Str2SQL(oCustomField.CustomField)

                Next

                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= Cstr(.ID)

            End With

        Catch objException As Exception
            'An error occured
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Only builds the text and does not run it. T-SQL accepts DELETE without FROM.
    ''' </summary>
    Public Shared Function GetSQL_Delete_CreditorCustomField(ByVal typCreditorCustomField As cls_CreditorCustomFields, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String
        Try

            strSQL = " DELETE [CreditorCustomField] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & CStr(typCreditorCustomField.ID)

        Catch objException As Exception
            'An error occured
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM, so it must bring its own leading space and
    ''' keyword, as in " WHERE [ID] = 3". With a count of 2 this yields SELECT [ID], [CreditorID],
    ''' [CustomField1], [CustomField2] FROM [CreditorCustomField] followed by the condition. These
    ''' are the column names the populate method reads.
    ''' </summary>
    Public Shared Function GetSQL_CreditorCustomField(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String
        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [CreditorID] "
            For i As Integer = 1 To cls_CreditorCustomField.CustomFieldCount
                strSQL &= ", [CustomField" & (i).ToString & "] "
            Next
            strSQL &= " FROM [CreditorCustomField] "
            strSQL &= sCondition

        Catch objException As Exception
            'An error occured
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Convenience overload that turns the ID into a WHERE clause for the string overload.
    ''' </summary>
    Public Shared Function GetCreditorCustomFields(ByVal lCreditorCustomFieldID As Long,
                                            ByVal typConnection As IConnectionVars) As cls_CreditorCustomFields
        Dim typCreditorCustomFields As New cls_CreditorCustomFields
        Try
            typCreditorCustomFields = GetCreditorCustomFields(" WHERE [ID] = " & CStr(lCreditorCustomFieldID), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex,
                                                 MsgBoxStyle.Critical)
        End Try
        Return typCreditorCustomFields
    End Function

    ''' <summary>
    ''' Returns the first row's object, or a new empty object when nothing matches or an error
    ''' occurs. Without an ORDER BY in the clause, which row comes first among several is up to the
    ''' database.
    ''' </summary>
    Public Shared Function GetCreditorCustomFields(ByVal sSearchClause As String,
                                            ByVal typConnection As IConnectionVars) As cls_CreditorCustomFields
        Dim lstCreditorCustomFields As List(Of cls_CreditorCustomFields)
        Try

            Dim strSQL = GetSQL_CreditorCustomField(typConnection, sSearchClause)

            lstCreditorCustomFields = Populate_CreditorCustomFieldList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

            If lstCreditorCustomFields.Count > 0 Then Return lstCreditorCustomFields(0)

            Return New cls_CreditorCustomFields
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return New cls_CreditorCustomFields
    End Function

    ''' <summary>
    ''' Returns every matching row, or an empty list after an error.
    ''' </summary>
    Public Shared Function GetCreditorCustomFieldList(ByVal sSearchClause As String, _
                                                ByVal typConnection As IConnectionVars) As List(of cls_CreditorCustomFields)
        Dim lstCreditorCustomFields As New List(Of cls_CreditorCustomFields)
        Try
            Dim strSQL = GetSQL_CreditorCustomField(typConnection, sSearchClause)

            lstCreditorCustomFields = Populate_CreditorCustomFieldList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch objException As Exception
            'An error occured
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return lstCreditorCustomFields
    End Function

    ''' <summary>
    ''' Reports whether any row other than lExceptID has CustomField1 equal to sCode; passing the
    ''' record's own ID lets an edit skip itself. With the default of 0, the exclusion only drops a
    ''' row whose ID is 0. At least one match gives True, and an error gives False.
    ''' </summary>
    Public Shared Function IsExist_CreditorCustomField(ByVal sCode As String, _
                                ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bResult As Boolean = False

        Try

            Dim strSQL = GetSQL_CreditorCustomField(typConnection, " WHERE [CustomField1] = " & _
                typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)


            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    'An error occured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False

            End Select

        Catch objException As Exception
            'An error occured
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        ' Reached only after a caught exception, since every Select branch returns, so the result
        ' is False.
        Return bResult
    End Function
End Class
