Partial Public Class clsCommonFunctions


    ' Function checks to see if your data for each field is the same length as in the database
    ' if not, it will create an error and return false, otherwise returns true
    Public Shared Function CheckFieldLength(ByVal objClass As Object, ByVal sTableName As String, ByVal typConnection As clsConnectionVars) As Boolean

        ' Returns True only when every value fits; each field that is too long is reported
        ' separately, and a failed schema read or any exception also returns False.
        Dim ds As DataSet                   'Holds your dataset
        Dim lstFields As List(Of System.Reflection.FieldInfo)   'Holds the fields of the class being checked
        Dim sSQL As String                  'Holds the SQL statement for the select
        Dim sFieldName As String            'Connotes the field name that is currently being checked for length.
        Dim iLen As Integer                 'Connotes the field length that is currently being checked for length against your data.
        Dim eTrueFalseError As LANTAVIA.Enums.TrueFalseErrorType        'Returns an enumerator connoting a true, false or an error.
        Dim iTargetLen As Integer           'Connotes the length of your data that is being compared to the database.
        Dim sTargetData As String           'Connotes your data that is being compared to the database.

        ' Starts True, so a table with no matching nvarchar columns, or no matching fields,
        ' passes.
        Dim bFieldLengthOK As Boolean = True     'Connotes an error has not occured in terms of length.

        Try

            'The line of code below retrieves the external class properties with the names
            'of the fields and their values. Basically we are converting the class into something we can enumerate over.
            lstFields = objClass.GetType().GetFields().ToList()


            'returns sql statement for the table being passed through with character type nvarchar and the length is greater than 0
            sSQL = GetSQL_Select_NVarchar_Fields(sTableName, typConnection)
            ds = typConnection.dbcConnector.GetDataSet(sSQL)
            eTrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(ds)

            If eTrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.True_ Then
                'Dataset is empty and no error occured, do nothing
            ElseIf eTrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.False_ Then
                'There was no error, so continue processing the data set

                For Each dr As DataRow In ds.Tables(0).Rows

                    'This line of code assigns the name of the field currently being examined to the 'sFieldName' variable.
                    sFieldName = dr("ColumnName").ToString()

                    'This line of code assigns the data type of the field currently being examined to the 'sDataType' variable.
                    Dim sDataType As String = dr("DataType").ToString()

                    'This line of code assigns the max length of the field currently being examined to the 'iLen' variable.
                    iLen = CInt(dr("MaxLength"))

                    ' Columns are matched to public fields by exact, case-sensitive name;
                    ' properties, and fields whose casing differs from the column, are never
                    ' checked.
                    For Each objField As System.Reflection.FieldInfo In lstFields
                        If objField.Name = sFieldName Then

                            ' For a string field Len counts characters and gives 0 for Nothing, so
                            ' a null field always passes; with MaxLength 50, a 51-character value
                            ' fails.
                            If Len(objField.GetValue(objClass)) > iLen Then
                                sTargetData = CStr(objField.GetValue(objClass))
                                iTargetLen = Len(sTargetData)
                                ' Once False it stays False, but later columns are still checked
                                ' so each over-length field gets its own message.
                                bFieldLengthOK = False

                                ' With messages suppressed the problem goes to the error handler
                                ' as an exception instead of a message box; both carry table,
                                ' column, limit, actual length and the value.
                                If typConnection.chlHandler.SuppressMessages Then
                                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("stdFieldLength", New String() {sTableName, sFieldName, CStr(iLen), CStr(iTargetLen), sTargetData})), MsgBoxStyle.Critical)
                                Else
                                    'This Else clause is also found in the generic save function for the appropriate field.
                                    typConnection.chlHandler.MLMsg_Handler("stdFieldLength", MsgBoxStyle.Exclamation, New String() {sTableName, sFieldName, CStr(iLen), CStr(iTargetLen), sTargetData})
                                End If
                                ' Leaves only the field loop; the outer loop continues with the
                                ' next column.
                                Exit For
                            End If

                        End If
                    Next

                Next
            ElseIf eTrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.Error_ Then
                'There was an error, so handle it

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                bFieldLengthOK = False

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bFieldLengthOK = False
        End Try

        Return bFieldLengthOK

    End Function

    ''' <summary>
    ''' Returns only nvarchar columns with a positive maximum length; SQL Server reports
    ''' nvarchar(max) as -1, so those columns, and varchar or char columns, are never
    ''' length-checked.
    ''' </summary>
    Public Shared Function GetSQL_Select_NVarchar_Fields(ByVal sTableName As String, ByVal typConnection As clsConnectionVars) As String
        'Purpose:
        'Pass Field Name and Table will return column names and data type for all NVarchar Fields and their Max Length
        'This proc was created to be used by clsGenericSave Function CheckFieldLength. 

        Dim sSQL As String = ""

        Try
            sSQL += " SELECT " + Chr(13) + Chr(10)
            sSQL += "     column_name AS ColumnName " + Chr(13) + Chr(10)
            sSQL += "   , data_type AS DataType " + Chr(13) + Chr(10)
            sSQL += "   , character_maximum_length AS MaxLength " + Chr(13) + Chr(10)
            sSQL += " FROM information_schema.columns " + Chr(13) + Chr(10)
            ' Only table_name is filtered, not the schema, so same-named tables in different
            ' schemas all contribute their columns.
            sSQL += " WHERE table_name = " + typConnection.dbcConnector.Str2SQL(sTableName) + Chr(13) + Chr(10)
            sSQL += " AND character_maximum_length > 0 " + Chr(13) + Chr(10)
            sSQL += " AND DATA_TYPE = 'nvarchar' " + Chr(13) + Chr(10)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL


    End Function

    ''' <summary>
    ''' Values combine with Or, so IPv4 Or IPv6 is 3; SysPrefDefault is 0, the value when neither
    ''' bit is set.
    ''' </summary>
    <Flags()>
    Public Enum enumIPAddressType As Integer
        SysPrefDefault = 0
        IPv4 = 1
        IPv6 = 2
    End Enum

    ''' <summary>
    ''' The text of column sColumn of a row; "" when the row has no such column or it is NULL.
    ''' </summary>
    Friend Shared Function ColumnValue(ByVal drwRow As DataRow, ByVal sColumn As String) As String
        If Not drwRow.Table.Columns.Contains(sColumn) OrElse IsDBNull(drwRow(sColumn)) Then Return ""
        Return drwRow(sColumn).ToString
    End Function

    ''' <summary>
    ''' A date read from the database; an empty date (Date.MinValue) for NULL or what is no date.
    ''' </summary>
    Friend Shared Function ColumnDate(ByVal oValue As Object) As Date
        If oValue Is Nothing OrElse IsDBNull(oValue) OrElse Not IsDate(oValue) Then Return Nothing
        Return CDate(oValue)
    End Function
End Class
