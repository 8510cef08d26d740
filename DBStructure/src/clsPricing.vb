' Builds and runs the SQL behind pricing: a PricingHeader row keyed by a pricing code plus twelve
' table-type/table-ID pairs, its PricingEffectiveDate rows and their quantity breaks. Most
' functions only assemble SQL text from property values for the caller to execute. Lookups run
' queries through the connection's database object and copy rows into entity objects. Save paths
' first call IsExist and GetPricingHeaderID_JustHeader, which write found IDs back into the passed
' objects, then adjust neighbouring date ranges before appending insert or save SQL. Price lookups
' resolve an effective-date record for a search, then a quantity break or fixed value.
Imports LANTAVIA
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary

''' <summary>
''' Holds only Shared functions and keeps no state of its own. Every call gets its database access,
''' parameters and error handler from the IConnectionVars or handler it is given. Results travel
''' back through return values or by changing the entity objects passed in.
''' </summary>
Public Class clsPricing

#Region "PricingHeader - Get Collection, Property Bag and Validate"

    ''' <summary>
    ''' Copies row lRow of the first table into a new cls_PricingHeader. The object is created
    ''' before the Try, so callers receive an object in every case. On an empty dataset or a dataset
    ''' error it is blank. After an exception part-way through the column copies it is partly
    ''' filled.
    ''' </summary>
    Friend Shared Function Populate_PricingHeader(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Int64 = 0) As cls_PricingHeader
        'Summary:       Populates a property bag class with matching dataset
        Populate_PricingHeader = New cls_PricingHeader
        Try
            Dim drwLocalRow As DataRow = Nothing

            'Macro code here to populate the structure 
            Select Case typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    'Populate the structure from the record
                    drwLocalRow = dtsDataset.Tables(0).Rows(lRow)
                    With Populate_PricingHeader
                        .ID = drwLocalRow("ID")
                        .PricingCodeID = drwLocalRow("PricingCodeID")
                        .PricingTableTypeID_1 = drwLocalRow("PricingTableTypeID_1")
                        .PricingTableID_1 = drwLocalRow("PricingTableID_1")
                        .PricingTableTypeID_2 = drwLocalRow("PricingTableTypeID_2")
                        .PricingTableID_2 = drwLocalRow("PricingTableID_2")
                        .PricingTableTypeID_3 = drwLocalRow("PricingTableTypeID_3")
                        .PricingTableID_3 = drwLocalRow("PricingTableID_3")
                        .PricingTableTypeID_4 = drwLocalRow("PricingTableTypeID_4")
                        .PricingTableID_4 = drwLocalRow("PricingTableID_4")
                        .PricingTableTypeID_5 = drwLocalRow("PricingTableTypeID_5")
                        .PricingTableID_5 = drwLocalRow("PricingTableID_5")
                        .PricingTableTypeID_6 = drwLocalRow("PricingTableTypeID_6")
                        .PricingTableID_6 = drwLocalRow("PricingTableID_6")
                        .PricingTableTypeID_7 = drwLocalRow("PricingTableTypeID_7")
                        .PricingTableID_7 = drwLocalRow("PricingTableID_7")
                        .PricingTableTypeID_8 = drwLocalRow("PricingTableTypeID_8")
                        .PricingTableID_8 = drwLocalRow("PricingTableID_8")
                        .PricingTableTypeID_9 = drwLocalRow("PricingTableTypeID_9")
                        .PricingTableID_9 = drwLocalRow("PricingTableID_9")
                        .PricingTableTypeID_10 = drwLocalRow("PricingTableTypeID_10")
                        .PricingTableID_10 = drwLocalRow("PricingTableID_10")
                        .PricingTableTypeID_11 = drwLocalRow("PricingTableTypeID_11")
                        .PricingTableID_11 = drwLocalRow("PricingTableID_11")
                        .PricingTableTypeID_12 = drwLocalRow("PricingTableTypeID_12")
                        .PricingTableID_12 = drwLocalRow("PricingTableID_12")
                        ' LastUpdated is the only column tested for DBNull here. When it is null
                        ' the property keeps whatever value the new object started with.
                        If Not IsDBNull(drwLocalRow("LastUpdated")) Then
                            .LastUpdated = drwLocalRow("LastUpdated")
                        End If
                        .PricingTypeID = drwLocalRow("PricingTypeID")
                    End With
                    drwLocalRow = Nothing

                Case TrueFalseErrorType.True
                    'Nop, as no record(s) found
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns an INSERT statement for one header row but does not execute it. The values are
    ''' written as bare text, so each property must render as a numeric literal. The column list and
    ''' VALUES list must stay in the same order, 27 entries each. On an exception the result is an
    ''' empty string.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_PricingHeader(ByVal typPricingHeader As cls_PricingHeader, ByVal typConnection As IConnectionVars) As String
        'Summary:       Produces a SQL string for the PricingHeader table 
        GetSQL_Insert_PricingHeader = ""
        Try
            'Dimension the variables and objects 
            Dim strSQL As String = ""
            Dim typPricingHeaderTemp As cls_PricingHeader

            'Convert to Local Object
            typPricingHeaderTemp = typPricingHeader

            'Build initial SQL string
            strSQL = " INSERT INTO [PricingHeader] " & vbNewLine
            strSQL += " ( " & vbNewLine
            strSQL += "  [PricingCodeID] " & vbNewLine
            strSQL += ", [PricingTableTypeID_1] " & vbNewLine
            strSQL += ", [PricingTableID_1] " & vbNewLine
            strSQL += ", [PricingTableTypeID_2] " & vbNewLine
            strSQL += ", [PricingTableID_2] " & vbNewLine
            strSQL += ", [PricingTableTypeID_3] " & vbNewLine
            strSQL += ", [PricingTableID_3] " & vbNewLine
            strSQL += ", [PricingTableTypeID_4] " & vbNewLine
            strSQL += ", [PricingTableID_4] " & vbNewLine
            strSQL += ", [PricingTableTypeID_5] " & vbNewLine
            strSQL += ", [PricingTableID_5] " & vbNewLine
            strSQL += ", [PricingTableTypeID_6] " & vbNewLine
            strSQL += ", [PricingTableID_6] " & vbNewLine
            strSQL += ", [PricingTableTypeID_7] " & vbNewLine
            strSQL += ", [PricingTableID_7] " & vbNewLine
            strSQL += ", [PricingTableTypeID_8] " & vbNewLine
            strSQL += ", [PricingTableID_8] " & vbNewLine
            strSQL += ", [PricingTableTypeID_9] " & vbNewLine
            strSQL += ", [PricingTableID_9] " & vbNewLine
            strSQL += ", [PricingTableTypeID_10] " & vbNewLine
            strSQL += ", [PricingTableID_10] " & vbNewLine
            strSQL += ", [PricingTableTypeID_11] " & vbNewLine
            strSQL += ", [PricingTableID_11] " & vbNewLine
            strSQL += ", [PricingTableTypeID_12] " & vbNewLine
            strSQL += ", [PricingTableID_12] " & vbNewLine
            strSQL += ", [LastUpdated] " & vbNewLine
            strSQL += ", [PricingTypeID] " & vbNewLine
            strSQL += " ) "

            ' Each value below lines up with the column in the same position above, so adding a
            ' column means adding a value at the same position.
            strSQL += " VALUES "
            strSQL += " ( "
            strSQL += "  " & typPricingHeader.PricingCodeID
            strSQL += ", " & typPricingHeader.PricingTableTypeID_1
            strSQL += ", " & typPricingHeader.PricingTableID_1
            strSQL += ", " & typPricingHeader.PricingTableTypeID_2
            strSQL += ", " & typPricingHeader.PricingTableID_2
            strSQL += ", " & typPricingHeader.PricingTableTypeID_3
            strSQL += ", " & typPricingHeader.PricingTableID_3
            strSQL += ", " & typPricingHeader.PricingTableTypeID_4
            strSQL += ", " & typPricingHeader.PricingTableID_4
            strSQL += ", " & typPricingHeader.PricingTableTypeID_5
            strSQL += ", " & typPricingHeader.PricingTableID_5
            strSQL += ", " & typPricingHeader.PricingTableTypeID_6
            strSQL += ", " & typPricingHeader.PricingTableID_6
            strSQL += ", " & typPricingHeader.PricingTableTypeID_7
            strSQL += ", " & typPricingHeader.PricingTableID_7
            strSQL += ", " & typPricingHeader.PricingTableTypeID_8
            strSQL += ", " & typPricingHeader.PricingTableID_8
            strSQL += ", " & typPricingHeader.PricingTableTypeID_9
            strSQL += ", " & typPricingHeader.PricingTableID_9
            strSQL += ", " & typPricingHeader.PricingTableTypeID_10
            strSQL += ", " & typPricingHeader.PricingTableID_10
            strSQL += ", " & typPricingHeader.PricingTableTypeID_11
            strSQL += ", " & typPricingHeader.PricingTableID_11
            strSQL += ", " & typPricingHeader.PricingTableTypeID_12
            strSQL += ", " & typPricingHeader.PricingTableID_12
            ' LastUpdated is stamped with the database server's clock through getdate(), not with
            ' any value on the object.
            strSQL += ", getdate() "
            strSQL += ", " & typPricingHeader.PricingTypeID
            strSQL += " ) "

            'Null out unused object
            typPricingHeaderTemp = Nothing

            'Return value
            GetSQL_Insert_PricingHeader = strSQL
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns an UPDATE that rewrites every header column except ID and stamps LastUpdated with
    ''' getdate(). The object's ID chooses the WHERE clause. A positive ID targets that single row.
    ''' Otherwise rows are found by their pricing code and all twenty-four table-type and table-ID
    ''' values.
    ''' </summary>
    Friend Shared Function GetSQL_Update_PricingHeader(ByVal typPricingHeader As cls_PricingHeader, ByVal typConnection As IConnectionVars) As String
        'Summary:       Produces a SQL string for the PricingHeader table 
        GetSQL_Update_PricingHeader = ""
        Try
            'Dimension the variables and objects 
            Dim strSQL As String = ""
            Dim typPricingHeaderTemp As cls_PricingHeader

            'Convert to Local Object
            typPricingHeaderTemp = typPricingHeader

            'Build initial SQL string
            strSQL = " UPDATE [PricingHeader] " & vbNewLine
            strSQL += " SET " & vbNewLine
            ' Values are concatenated unquoted, as in the INSERT, so these columns take numeric
            ' literals.
            strSQL += " [PricingCodeID] = " & typPricingHeader.PricingCodeID & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_1] = " & typPricingHeader.PricingTableTypeID_1 & ", " & vbNewLine
            strSQL += " [PricingTableID_1] = " & typPricingHeader.PricingTableID_1 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_2] = " & typPricingHeader.PricingTableTypeID_2 & ", " & vbNewLine
            strSQL += " [PricingTableID_2] = " & typPricingHeader.PricingTableID_2 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_3] = " & typPricingHeader.PricingTableTypeID_3 & ", " & vbNewLine
            strSQL += " [PricingTableID_3] = " & typPricingHeader.PricingTableID_3 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_4] = " & typPricingHeader.PricingTableTypeID_4 & ", " & vbNewLine
            strSQL += " [PricingTableID_4] = " & typPricingHeader.PricingTableID_4 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_5] = " & typPricingHeader.PricingTableTypeID_5 & ", " & vbNewLine
            strSQL += " [PricingTableID_5] = " & typPricingHeader.PricingTableID_5 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_6] = " & typPricingHeader.PricingTableTypeID_6 & ", " & vbNewLine
            strSQL += " [PricingTableID_6] = " & typPricingHeader.PricingTableID_6 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_7] = " & typPricingHeader.PricingTableTypeID_7 & ", " & vbNewLine
            strSQL += " [PricingTableID_7] = " & typPricingHeader.PricingTableID_7 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_8] = " & typPricingHeader.PricingTableTypeID_8 & ", " & vbNewLine
            strSQL += " [PricingTableID_8] = " & typPricingHeader.PricingTableID_8 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_9] = " & typPricingHeader.PricingTableTypeID_9 & ", " & vbNewLine
            strSQL += " [PricingTableID_9] = " & typPricingHeader.PricingTableID_9 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_10] = " & typPricingHeader.PricingTableTypeID_10 & ", " & vbNewLine
            strSQL += " [PricingTableID_10] = " & typPricingHeader.PricingTableID_10 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_11] = " & typPricingHeader.PricingTableTypeID_11 & ", " & vbNewLine
            strSQL += " [PricingTableID_11] = " & typPricingHeader.PricingTableID_11 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_12] = " & typPricingHeader.PricingTableTypeID_12 & ", " & vbNewLine
            strSQL += " [PricingTableID_12] = " & typPricingHeader.PricingTableID_12 & ", " & vbNewLine
            strSQL += " [LastUpdated] = getdate(), " & vbNewLine
            strSQL += " [PricingTypeID] = " & typPricingHeader.PricingTypeID & " " & vbNewLine
            strSQL += " WHERE " & vbNewLine

            ' Update_PricingHeader refuses an ID of 0, so through that caller the matching branch
            ' below is only reached for a negative ID.
            If typPricingHeader.ID > 0 Then
                strSQL += " [ID] " & vbNewLine
                strSQL += " = " & vbNewLine
                strSQL += typPricingHeader.ID & vbNewLine
            Else
                strSQL += " [PricingCodeID] = " & typPricingHeader.PricingCodeID & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_1] = " & typPricingHeader.PricingTableTypeID_1 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_1] = " & typPricingHeader.PricingTableID_1 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_2] = " & typPricingHeader.PricingTableTypeID_2 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_2] = " & typPricingHeader.PricingTableID_2 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_3] = " & typPricingHeader.PricingTableTypeID_3 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_3] = " & typPricingHeader.PricingTableID_3 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_4] = " & typPricingHeader.PricingTableTypeID_4 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_4] = " & typPricingHeader.PricingTableID_4 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_5] = " & typPricingHeader.PricingTableTypeID_5 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_5] = " & typPricingHeader.PricingTableID_5 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_6] = " & typPricingHeader.PricingTableTypeID_6 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_6] = " & typPricingHeader.PricingTableID_6 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_7] = " & typPricingHeader.PricingTableTypeID_7 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_7] = " & typPricingHeader.PricingTableID_7 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_8] = " & typPricingHeader.PricingTableTypeID_8 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_8] = " & typPricingHeader.PricingTableID_8 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_9] = " & typPricingHeader.PricingTableTypeID_9 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_9] = " & typPricingHeader.PricingTableID_9 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_10] = " & typPricingHeader.PricingTableTypeID_10 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_10] = " & typPricingHeader.PricingTableID_10 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_11] = " & typPricingHeader.PricingTableTypeID_11 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_11] = " & typPricingHeader.PricingTableID_11 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_12] = " & typPricingHeader.PricingTableTypeID_12 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_12] = " & typPricingHeader.PricingTableID_12 & " " & vbNewLine

            End If

            'Null out unused object
            typPricingHeaderTemp = Nothing

            'Return value
            GetSQL_Update_PricingHeader = strSQL
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns an UPDATE that writes only the twelve table-type IDs. The table IDs, pricing code
    ''' and LastUpdated are left as they are. The row is always targeted by ID, so an ID of 0 yields
    ''' WHERE [ID] = 0.
    ''' </summary>
    Friend Shared Function GetSQL_Update_PricingHeader_TableTypes(ByVal typPricingHeader As cls_PricingHeader, ByVal typConnection As IConnectionVars) As String
        'Summary:       Produces a SQL string for the PricingHeader table 
        GetSQL_Update_PricingHeader_TableTypes = ""
        Try
            'Dimension the variables and objects 
            Dim strSQL As String = ""
            Dim typPricingHeaderTemp As cls_PricingHeader

            'Convert to Local Object
            typPricingHeaderTemp = typPricingHeader

            'Build initial SQL string
            strSQL = " UPDATE [PricingHeader] " & vbNewLine
            strSQL += " SET " & vbNewLine
            strSQL += " [PricingTableTypeID_1] = " & typPricingHeader.PricingTableTypeID_1 & vbNewLine
            strSQL += ", [PricingTableTypeID_2] = " & typPricingHeader.PricingTableTypeID_2 & vbNewLine
            strSQL += ", [PricingTableTypeID_3] = " & typPricingHeader.PricingTableTypeID_3 & vbNewLine
            strSQL += ", [PricingTableTypeID_4] = " & typPricingHeader.PricingTableTypeID_4 & vbNewLine
            strSQL += ", [PricingTableTypeID_5] = " & typPricingHeader.PricingTableTypeID_5 & vbNewLine
            strSQL += ", [PricingTableTypeID_6] = " & typPricingHeader.PricingTableTypeID_6 & vbNewLine
            strSQL += ", [PricingTableTypeID_7] = " & typPricingHeader.PricingTableTypeID_7 & vbNewLine
            strSQL += ", [PricingTableTypeID_8] = " & typPricingHeader.PricingTableTypeID_8 & vbNewLine
            strSQL += ", [PricingTableTypeID_9] = " & typPricingHeader.PricingTableTypeID_9 & vbNewLine
            strSQL += ", [PricingTableTypeID_10] = " & typPricingHeader.PricingTableTypeID_10 & vbNewLine
            strSQL += ", [PricingTableTypeID_11] = " & typPricingHeader.PricingTableTypeID_11 & vbNewLine
            strSQL += ", [PricingTableTypeID_12] = " & typPricingHeader.PricingTableTypeID_12 & vbNewLine
            strSQL += " WHERE [ID] = " & typPricingHeader.ID

            'Null out unused object
            typPricingHeaderTemp = Nothing

            'Return value
            GetSQL_Update_PricingHeader_TableTypes = strSQL
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs either the full header update or the table-type-only update, chosen by bTableTypesOnly,
    ''' through dbcConnector.ExecSQL and returns its result. An ID of 0 returns False before any SQL
    ''' is built. An exception is reported and also returns False.
    ''' </summary>
    Public Shared Function Update_PricingHeader(ByVal typPricingHeader As cls_PricingHeader, ByVal bTableTypesOnly As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        'Summary:       Updates a PricingHeader record
        Update_PricingHeader = False
        Try
            'Dimension variables
            Dim strSQL As String = ""
            Dim bSuccess As Boolean = False

            'check ID is not missing
            If typPricingHeader.ID = 0 Then Exit Function

            If bTableTypesOnly = False Then
                'Get SQL
                strSQL = GetSQL_Update_PricingHeader(typPricingHeader, typConnection)
            Else
                'Get SQL
                strSQL = GetSQL_Update_PricingHeader_TableTypes(typPricingHeader, typConnection)
            End If

            ' If the chosen SQL builder hit an exception it returned an empty string, and that
            ' empty string is still passed to ExecSQL.
            bSuccess = typConnection.dbcConnector.ExecSQL(strSQL)

            'Return value
            Update_PricingHeader = bSuccess
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns a SELECT of every PricingHeader column with sCondition appended verbatim after the
    ''' FROM clause. The condition must carry its own WHERE and leading space, and an empty
    ''' condition selects all headers. GetSQL_GetPricing embeds the result as a derived table, so
    ''' the text must stay a single SELECT without ORDER BY.
    ''' </summary>
    Friend Shared Function GetSQL_PricingHeader(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        'Summary:       Produces the SQL string for pulling back all columns from the PricingHeader table 
        GetSQL_PricingHeader = ""
        Try
            'SQL string to get records from the database
            GetSQL_PricingHeader = " SELECT " & vbNewLine
            GetSQL_PricingHeader += "  [ID] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingCodeID] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableTypeID_1] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableID_1] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableTypeID_2] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableID_2] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableTypeID_3] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableID_3] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableTypeID_4] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableID_4] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableTypeID_5] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableID_5] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableTypeID_6] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableID_6] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableTypeID_7] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableID_7] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableTypeID_8] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableID_8] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableTypeID_9] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableID_9] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableTypeID_10] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableID_10] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableTypeID_11] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableID_11] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableTypeID_12] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTableID_12] " & vbNewLine
            GetSQL_PricingHeader += ", [LastUpdated] " & vbNewLine
            GetSQL_PricingHeader += ", [PricingTypeID] " & vbNewLine
            GetSQL_PricingHeader += " FROM [PricingHeader] " & vbNewLine
            GetSQL_PricingHeader += sCondition


        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Loads one header by ID by building a WHERE clause and handing it to the other overload. The
    ''' argument is a String, so overload resolution picks the search-clause version rather than
    ''' recursing.
    ''' </summary>
    Public Shared Function GetPricingHeader(ByVal lPricingHeaderID As Int64, ByVal typConnection As IConnectionVars) As cls_PricingHeader
        'Summary:       Populates the property bag with data from the PricingHeader table
        GetPricingHeader = New cls_PricingHeader
        Try
            'Get a single entity with the supplied ID
            GetPricingHeader = GetPricingHeader(" WHERE [ID] = " & lPricingHeaderID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the header SELECT with the given clause and fills the object from the first row only;
    ''' extra matching rows are ignored. When nothing matches, the fresh object from
    ''' Populate_PricingHeader comes back with its properties at their starting values.
    ''' </summary>
    Public Shared Function GetPricingHeader(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_PricingHeader
        'Summary:       Populates the property bag with data from the PricingHeader table
        GetPricingHeader = New cls_PricingHeader
        Try
            'Dimension the variables and objects 
            Dim strSQL As String = ""

            'SQL string to get records from the database
            strSQL = GetSQL_PricingHeader(typConnection, sSearchClause)

            'Populate the Class
            GetPricingHeader = Populate_PricingHeader(typConnection.chlHandler.DatabaseObject.GetDataSet(strSQL), typConnection, 0)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region " Methods "

#Region " ------- Retrieve or insert data from three tables: PricingHeader, PricingEffectiveDate, PricingQuantityBreak - Create, Read, Edit, Save"
    ''' <summary>
    ''' Returns SQL that sets header columns together with FixedValue, MinimumValue and ReviewDate
    ''' from the attached PricingEffectiveDate, over the header joined to its effective-date rows.
    ''' The WHERE follows the same rule as GetSQL_Update_PricingHeader: the header ID when positive,
    ''' otherwise the twenty-five identifying columns.
    ''' </summary>
    Friend Shared Function GetSQL_Update_Pricing(ByVal typPricingHeader As cls_PricingHeader, ByVal typConnection As IConnectionVars) As String
        'Summary:       Produces a SQL string for the PricingHeader and PricingEffectiveDate table 
        GetSQL_Update_Pricing = ""
        Try
            'Dimension the variables and objects 
            Dim strSQL As String = ""
            Dim typPricingHeaderTemp As cls_PricingHeader

            'Convert to Local Object
            typPricingHeaderTemp = typPricingHeader

            'Build initial SQL string
            strSQL = " UPDATE [PH], [PED] " & vbNewLine
            strSQL += " SET " & vbNewLine
            strSQL += " [PricingCodeID] = " & typPricingHeader.PricingCodeID & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_1] = " & typPricingHeader.PricingTableTypeID_1 & ", " & vbNewLine
            strSQL += " [PricingTableID_1] = " & typPricingHeader.PricingTableID_1 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_2] = " & typPricingHeader.PricingTableTypeID_2 & ", " & vbNewLine
            strSQL += " [PricingTableID_2] = " & typPricingHeader.PricingTableID_2 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_3] = " & typPricingHeader.PricingTableTypeID_3 & ", " & vbNewLine
            strSQL += " [PricingTableID_3] = " & typPricingHeader.PricingTableID_3 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_4] = " & typPricingHeader.PricingTableTypeID_4 & ", " & vbNewLine
            strSQL += " [PricingTableID_4] = " & typPricingHeader.PricingTableID_4 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_5] = " & typPricingHeader.PricingTableTypeID_5 & ", " & vbNewLine
            strSQL += " [PricingTableID_5] = " & typPricingHeader.PricingTableID_5 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_6] = " & typPricingHeader.PricingTableTypeID_6 & ", " & vbNewLine
            strSQL += " [PricingTableID_6] = " & typPricingHeader.PricingTableID_6 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_7] = " & typPricingHeader.PricingTableTypeID_7 & ", " & vbNewLine
            strSQL += " [PricingTableID_7] = " & typPricingHeader.PricingTableID_7 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_8] = " & typPricingHeader.PricingTableTypeID_8 & ", " & vbNewLine
            strSQL += " [PricingTableID_8] = " & typPricingHeader.PricingTableID_8 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_9] = " & typPricingHeader.PricingTableTypeID_9 & ", " & vbNewLine
            strSQL += " [PricingTableID_9] = " & typPricingHeader.PricingTableID_9 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_10] = " & typPricingHeader.PricingTableTypeID_10 & ", " & vbNewLine
            strSQL += " [PricingTableID_10] = " & typPricingHeader.PricingTableID_10 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_11] = " & typPricingHeader.PricingTableTypeID_11 & ", " & vbNewLine
            strSQL += " [PricingTableID_11] = " & typPricingHeader.PricingTableID_11 & ", " & vbNewLine
            strSQL += " [PricingTableTypeID_12] = " & typPricingHeader.PricingTableTypeID_12 & ", " & vbNewLine
            strSQL += " [PricingTableID_12] = " & typPricingHeader.PricingTableID_12 & ", " & vbNewLine
            strSQL += " [FixedValue] = " & typPricingHeader.PricingEffectiveDate.FixedValue & ", " & vbNewLine
            strSQL += " [MinimumValue] = " & typPricingHeader.PricingEffectiveDate.MinimumValue & ", " & vbNewLine
            ' The date is rendered by the connector's Date2SQL rather than concatenated directly
            ' like the numeric values around it.
            strSQL += " [ReviewDate] = " & typConnection.dbcConnector.Date2SQL(typPricingHeader.PricingEffectiveDate.ReviewDate) & ", " & vbNewLine
            strSQL += " [LastUpdated] = getdate(), " & vbNewLine
            strSQL += " [PricingTypeID] = " & typPricingHeader.PricingTypeID & " " & vbNewLine
            strSQL += " FROM " & vbNewLine
            strSQL += "   [PricingHeader] AS [PH] " & vbNewLine
            strSQL += "   INNER JOIN " & vbNewLine
            strSQL += "   [PricingEffectiveDate] AS [PED] " & vbNewLine
            strSQL += "   ON PH.ID = PED.PricingHeaderID " & vbNewLine
            strSQL += " WHERE " & vbNewLine

            ' PH.[ID] carries the alias because the effective-date side has its own ID column, as
            ' the PED.ID filter in GetSQL_GetPricing shows.
            If typPricingHeader.ID > 0 Then
                strSQL += " PH.[ID] " & vbNewLine
                strSQL += " = " & vbNewLine
                strSQL += typPricingHeader.ID & vbNewLine
            Else
                strSQL += " [PricingCodeID] = " & typPricingHeader.PricingCodeID & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_1] = " & typPricingHeader.PricingTableTypeID_1 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_1] = " & typPricingHeader.PricingTableID_1 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_2] = " & typPricingHeader.PricingTableTypeID_2 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_2] = " & typPricingHeader.PricingTableID_2 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_3] = " & typPricingHeader.PricingTableTypeID_3 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_3] = " & typPricingHeader.PricingTableID_3 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_4] = " & typPricingHeader.PricingTableTypeID_4 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_4] = " & typPricingHeader.PricingTableID_4 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_5] = " & typPricingHeader.PricingTableTypeID_5 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_5] = " & typPricingHeader.PricingTableID_5 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_6] = " & typPricingHeader.PricingTableTypeID_6 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_6] = " & typPricingHeader.PricingTableID_6 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_7] = " & typPricingHeader.PricingTableTypeID_7 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_7] = " & typPricingHeader.PricingTableID_7 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_8] = " & typPricingHeader.PricingTableTypeID_8 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_8] = " & typPricingHeader.PricingTableID_8 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_9] = " & typPricingHeader.PricingTableTypeID_9 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_9] = " & typPricingHeader.PricingTableID_9 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_10] = " & typPricingHeader.PricingTableTypeID_10 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_10] = " & typPricingHeader.PricingTableID_10 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_11] = " & typPricingHeader.PricingTableTypeID_11 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_11] = " & typPricingHeader.PricingTableID_11 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableTypeID_12] = " & typPricingHeader.PricingTableTypeID_12 & " " & vbNewLine
                strSQL += " AND " & vbNewLine
                strSQL += " [PricingTableID_12] = " & typPricingHeader.PricingTableID_12 & " " & vbNewLine

            End If

            'Null out unused object
            typPricingHeaderTemp = Nothing

            'Return value
            GetSQL_Update_Pricing = strSQL
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns a query joining the headers that match the object's pricing code and twenty-four
    ''' table values to all of their effective-date rows. The output carries the header's
    ''' LastUpdated, the header ID renamed PricingHeaderID, and every effective-date column. A
    ''' column named ID in the result is therefore the effective-date ID, which IsExist relies on.
    ''' Unless bSuppressDateCheck is set, only effective-date rows on the same calendar day as the
    ''' object's EffectiveDate are kept, optionally narrowed to one effective-date ID.
    ''' </summary>
    Friend Shared Function GetSQL_GetPricing(ByVal typPricingHeader As cls_PricingHeader, ByVal typConnection As IConnectionVars, Optional ByVal bSuppressDateCheck As Boolean = False, Optional ByVal lPricingEffectiveDateID As Int64 = 0) As String
        'Summary:       Produces a SQL string for the PricingHeader and PricingEffectiveDate table 
        GetSQL_GetPricing = ""
        Try
            Dim strSQL As String = ""
            Dim strSubSQL As String = ""
            Dim typPricingHeaderTemp As cls_PricingHeader

            'Convert to Local Object
            typPricingHeaderTemp = typPricingHeader

            ' This clause is passed to GetSQL_PricingHeader as its condition, so the header filter
            ' is applied inside the derived table before the join.
            strSubSQL = " WHERE " & vbNewLine
            strSubSQL += " [PricingCodeID] = " & typPricingHeader.PricingCodeID & vbNewLine
            strSubSQL += " AND [PricingTableTypeID_1] = " & typPricingHeader.PricingTableTypeID_1 & vbNewLine
            strSubSQL += " AND [PricingTableID_1] = " & typPricingHeader.PricingTableID_1 & vbNewLine
            strSubSQL += " AND [PricingTableTypeID_2] = " & typPricingHeader.PricingTableTypeID_2 & vbNewLine
            strSubSQL += " AND [PricingTableID_2] = " & typPricingHeader.PricingTableID_2 & vbNewLine
            strSubSQL += " AND [PricingTableTypeID_3] = " & typPricingHeader.PricingTableTypeID_3 & vbNewLine
            strSubSQL += " AND [PricingTableID_3] = " & typPricingHeader.PricingTableID_3 & vbNewLine
            strSubSQL += " AND [PricingTableTypeID_4] = " & typPricingHeader.PricingTableTypeID_4 & vbNewLine
            strSubSQL += " AND [PricingTableID_4] = " & typPricingHeader.PricingTableID_4 & vbNewLine
            strSubSQL += " AND [PricingTableTypeID_5] = " & typPricingHeader.PricingTableTypeID_5 & vbNewLine
            strSubSQL += " AND [PricingTableID_5] = " & typPricingHeader.PricingTableID_5 & vbNewLine
            strSubSQL += " AND [PricingTableTypeID_6] = " & typPricingHeader.PricingTableTypeID_6 & vbNewLine
            strSubSQL += " AND [PricingTableID_6] = " & typPricingHeader.PricingTableID_6 & vbNewLine
            strSubSQL += " AND [PricingTableTypeID_7] = " & typPricingHeader.PricingTableTypeID_7 & vbNewLine
            strSubSQL += " AND [PricingTableID_7] = " & typPricingHeader.PricingTableID_7 & vbNewLine
            strSubSQL += " AND [PricingTableTypeID_8] = " & typPricingHeader.PricingTableTypeID_8 & vbNewLine
            strSubSQL += " AND [PricingTableID_8] = " & typPricingHeader.PricingTableID_8 & vbNewLine
            strSubSQL += " AND [PricingTableTypeID_9] = " & typPricingHeader.PricingTableTypeID_9 & vbNewLine
            strSubSQL += " AND [PricingTableID_9] = " & typPricingHeader.PricingTableID_9 & vbNewLine
            strSubSQL += " AND [PricingTableTypeID_10] = " & typPricingHeader.PricingTableTypeID_10 & vbNewLine
            strSubSQL += " AND [PricingTableID_10] = " & typPricingHeader.PricingTableID_10 & vbNewLine
            strSubSQL += " AND [PricingTableTypeID_11] = " & typPricingHeader.PricingTableTypeID_11 & vbNewLine
            strSubSQL += " AND [PricingTableID_11] = " & typPricingHeader.PricingTableID_11 & vbNewLine
            strSubSQL += " AND [PricingTableTypeID_12] = " & typPricingHeader.PricingTableTypeID_12 & vbNewLine
            strSubSQL += " AND [PricingTableID_12] = " & typPricingHeader.PricingTableID_12 & vbNewLine

            strSQL += " SELECT " & vbNewLine
            strSQL += "     PH.LastUpdated AS [LastUpdated] " & vbNewLine
            strSQL += "   , PH.ID AS [PricingHeaderID] " & vbNewLine
            strSQL += "   , PED.* " & vbNewLine
            strSQL += " FROM " & vbNewLine
            strSQL += " ( " & vbNewLine
            strSQL += GetSQL_PricingHeader(typConnection, strSubSQL) & vbNewLine
            strSQL += " ) AS [PH] " & vbNewLine
            strSQL += " INNER JOIN " & vbNewLine
            strSQL += " ( " & vbNewLine
            ' The effective-date SELECT is taken unfiltered, and all narrowing of effective-date
            ' rows happens in the outer WHERE below.
            strSQL += clsPricingEffectiveDate.GetSQL_PricingEffectiveDate(typConnection, "")
            strSQL += " ) AS [PED] " & vbNewLine
            strSQL += " ON PH.ID = PED.PricingHeaderID " & vbNewLine

            If bSuppressDateCheck = False Then
                strSQL += " WHERE " & vbNewLine
                ' DATEDIFF in days equal to 0 compares calendar days only, so a stored
                ' EffectiveDate at any time of day matches. For example, a row stored at 14:30 on
                ' a given day matches a search date at midnight of that day.
                strSQL += " DATEDIFF(d,PED.EffectiveDate," & typConnection.chlHandler.DatabaseObject.Date2SQL(typPricingHeader.PricingEffectiveDate.EffectiveDate) & ")=0 " & vbNewLine

                ' The ID filter is only ever added together with the date filter. With the date
                ' check suppressed, lPricingEffectiveDateID has no effect.
                If lPricingEffectiveDateID > 0 Then
                    strSQL += " AND PED.ID = " & lPricingEffectiveDateID & vbNewLine
                End If
            End If

            'Null out unused object
            typPricingHeaderTemp = Nothing

            'Return value
            GetSQL_GetPricing = strSQL
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Fills the header object it was given and returns that same reference, so the caller's object
    ''' is changed in place. The query uses the same-day date check and, when
    ''' lPricingEffectiveDateID is positive, that effective-date ID.
    ''' </summary>
    Friend Shared Function GetPricing(ByVal typPricingHeader As cls_PricingHeader, ByVal typConnection As IConnectionVars, Optional ByVal lPricingEffectiveDateID As Int64 = 0) As cls_PricingHeader
        'Summary:       Gets current pricing data for given PricingCodeID, PricingMatrixID and Date From/To
        '               The data is being returned as HEADER, EFFECTIVEDATE and QTYBREAK
        GetPricing = typPricingHeader
        Try
            Dim strSQL As String = GetSQL_GetPricing(typPricingHeader, typConnection, , lPricingEffectiveDateID) 'pass parameters get SQL
            Dim dtsData As DataSet
            dtsData = typConnection.chlHandler.DatabaseObject.GetDataSet(strSQL)
            ' The quantity breaks are cleared on the currently attached effective-date object
            ' before the result is known. Even an error or empty result therefore leaves no old
            ' breaks behind.
            GetPricing.PricingEffectiveDate.QuantityBreak.Clear()				'clear the QTY Break collection, as we could have old records hanging around

            Select Case typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Err

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                ' On a hit, the header ID and LastUpdated come from the first row, and the
                ' attached PricingEffectiveDate is replaced by a new object built from that row.
                ' References the caller held to the old effective-date object then no longer point
                ' at the header's data.
                Case TrueFalseErrorType.False

                    With dtsData.Tables(0)
                        GetPricing.ID = .Rows(0)("PricingHeaderID")
                        GetPricing.LastUpdated = .Rows(0)("LastUpdated")
                        GetPricing.PricingEffectiveDate = clsPricingEffectiveDate.Populate_PricingEffectiveDate(dtsData, typConnection, 0)
                    End With

                ' Case Else is reached only for an empty result. The ID and price fields are reset
                ' and Active is set to Yes. The object then no longer points at any stored record,
                ' while its key values and EffectiveDate are left untouched.
                Case Else
                    GetPricing.ID = 0
                    GetPricing.PricingEffectiveDate.FixedValue = 0
                    GetPricing.PricingEffectiveDate.MinimumValue = 0
                    GetPricing.PricingEffectiveDate.EndDate = Nothing
                    GetPricing.PricingEffectiveDate.ReviewDate = Nothing
                    GetPricing.PricingEffectiveDate.ID = 0
                    GetPricing.PricingEffectiveDate.Active = YesNoType.Yes
            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same flow as GetPricing, but the query is built without the date filter. A condition on the
    ''' effective-date ID already on the incoming object is appended instead; that ID is read before
    ''' anything is reset. The empty-result branch also clears SupplierID and ClaimAmount.
    ''' </summary>
    Friend Shared Function GetPricingDetail_WithPricingEffectiveDateID(ByVal typPricingHeader As cls_PricingHeader, ByVal typConnection As IConnectionVars) As cls_PricingHeader
        'Summary:       Gets current pricing data for given PricingCodeID, PricingMatrixID and Date From/To
        '               The data is being returned as HEADER, EFFECTIVEDATE and QTYBREAK
        GetPricingDetail_WithPricingEffectiveDateID = typPricingHeader
        Try
            Dim strSQL As String = GetSQL_GetPricing(typPricingHeader, typConnection, True) 'pass parameters get SQL
            Dim dtsData As DataSet
            strSQL += " AND [PED].ID = " & GetPricingDetail_WithPricingEffectiveDateID.PricingEffectiveDate.ID
            dtsData = typConnection.chlHandler.DatabaseObject.GetDataSet(strSQL)
            GetPricingDetail_WithPricingEffectiveDateID.PricingEffectiveDate.QuantityBreak.Clear()				'clear the QTY Break collection, as we could have old records hanging around

            Select Case typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Err

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False

                    With dtsData.Tables(0)
                        GetPricingDetail_WithPricingEffectiveDateID.ID = .Rows(0)("PricingHeaderID")
                        GetPricingDetail_WithPricingEffectiveDateID.LastUpdated = .Rows(0)("LastUpdated")
                        GetPricingDetail_WithPricingEffectiveDateID.PricingEffectiveDate = clsPricingEffectiveDate.Populate_PricingEffectiveDate(dtsData, typConnection, 0)
                    End With

                Case Else
                    GetPricingDetail_WithPricingEffectiveDateID.ID = 0
                    GetPricingDetail_WithPricingEffectiveDateID.PricingEffectiveDate.FixedValue = 0
                    GetPricingDetail_WithPricingEffectiveDateID.PricingEffectiveDate.MinimumValue = 0
                    GetPricingDetail_WithPricingEffectiveDateID.PricingEffectiveDate.EndDate = Nothing
                    GetPricingDetail_WithPricingEffectiveDateID.PricingEffectiveDate.ReviewDate = Nothing
                    GetPricingDetail_WithPricingEffectiveDateID.PricingEffectiveDate.ID = 0
                    GetPricingDetail_WithPricingEffectiveDateID.PricingEffectiveDate.Active = YesNoType.Yes
                    GetPricingDetail_WithPricingEffectiveDateID.PricingEffectiveDate.SupplierID = 0
                    GetPricingDetail_WithPricingEffectiveDateID.PricingEffectiveDate.ClaimAmount = 0
            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the pricing in typPricing already exists for its key and effective day,
    ''' using the GetSQL_GetPricing query with the date check. On a hit it writes the found header
    ''' ID and effective-date ID back into typPricing.Pricing. The save functions depend on this to
    ''' turn an insert into an update.
    ''' </summary>
    Public Shared Function IsExist(ByVal typPricing As cls_Pricing, ByVal typConnection As IConnectionVars) As Boolean
        'Summary:       Checks whether the pricing record exists on the database 
        Try
            'Dimension variables
            Dim strSQL As String = ""
            Dim dtsDataset As DataSet
            Dim lHeaderID As Int64
            Dim lPEDID As Int64

            'Create SQL Select Statement 
            strSQL = GetSQL_GetPricing(typPricing.Pricing, typConnection)

            'Check whether to return an ADO Object 
            With typConnection.chlHandler.DatabaseObject
                dtsDataset = .GetDataSet(strSQL) 'use the SQL to get a record set and ID field check it 

                Select Case .DatasetIsEmpty(dtsDataset)
                    ' A query error is reported and also answers True. The save functions then go
                    ' on as for an existing price, while the IDs on the object stay unchanged.
                    Case TrueFalseErrorType.Err
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                        IsExist = True
                    Case TrueFalseErrorType.False
                        'Get the EntityID and exit 
                        lHeaderID = dtsDataset.Tables(0).Rows(0)("PricingHeaderID")
                        lPEDID = dtsDataset.Tables(0).Rows(0)("ID")

                        ' The same header ID goes onto both the header and its effective-date
                        ' object, so later SQL built from either uses the found header.
                        typPricing.Pricing.ID = lHeaderID
                        typPricing.Pricing.PricingEffectiveDate.PricingHeaderID = lHeaderID
                        typPricing.Pricing.PricingEffectiveDate.ID = lPEDID

                        IsExist = True
                    ' An empty result leaves IsExist at its default of False, and an exception
                    ' does the same.
                    Case TrueFalseErrorType.True
                        'Nop, so nop
                End Select
            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Asks the scalar database function Pricing_MultiRanges_Exist about the header ID and the
    ''' EffectiveDate to EndDate range on the effective-date object. Any value above zero means
    ''' True. Empty results, errors and exceptions all leave the default False.
    ''' </summary>
    Public Shared Function IsExist_MultiRanges(ByVal typPricing As cls_Pricing, ByVal typConnection As IConnectionVars) As Boolean
        'Summary:       Checks whether pricing for multi ranges exists on the database 
        Try
            'Dimension variables
            Dim strSQL As String = ""
            Dim dtsDataset As DataSet
            With typPricing.Pricing.PricingEffectiveDate
                strSQL = "SELECT dbo.Pricing_MultiRanges_Exist("
                strSQL += .PricingHeaderID & ", "
                strSQL += typConnection.dbcConnector.Date2SQL(.EffectiveDate) & ", "
                strSQL += typConnection.dbcConnector.Date2SQL(.EndDate) & ") "
                strSQL += " AS [ID] "
            End With

            'Check whether to return an ADO Object 
            With typConnection.chlHandler.DatabaseObject
                dtsDataset = .GetDataSet(strSQL) 'use the SQL to get a record set and ID field check it 

                Select Case .DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.Err
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.False
                        'Get the EntityID 
                        IsExist_MultiRanges = Val(dtsDataset.Tables(0).Rows(0)("ID").ToString) > 0

                    Case TrueFalseErrorType.True
                        'Nop, so nop
                End Select
            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Finds an existing header by its pricing code and twenty-four table values alone, without
    ''' requiring any effective-date row. It returns that header's ID, or 0 when none matches or the
    ''' query fails. The save functions use it to attach a new effective date to an existing header,
    ''' so no second header is inserted.
    ''' </summary>
    Friend Shared Function GetPricingHeaderID_JustHeader(ByVal typPricing As cls_Pricing, ByVal typConnection As IConnectionVars) As Int64
        'Summary:       Checks whether the supplied pricing header record exists on the database 
        Try
            'Dimension variables
            Dim strSQL As String = ""
            Dim dtsDataset As DataSet
            Dim strWHERE As String = ""
            ' The clause repeats the twenty-five-column match built in GetSQL_GetPricing, so the
            ' two lookups agree on what identifies a header.
            With typPricing.Pricing
                strWHERE = " WHERE " & vbNewLine
                strWHERE += " [PricingCodeID] = " & .PricingCodeID & vbNewLine
                strWHERE += " AND [PricingTableTypeID_1] = " & .PricingTableTypeID_1 & vbNewLine
                strWHERE += " AND [PricingTableID_1] = " & .PricingTableID_1 & vbNewLine
                strWHERE += " AND [PricingTableTypeID_2] = " & .PricingTableTypeID_2 & vbNewLine
                strWHERE += " AND [PricingTableID_2] = " & .PricingTableID_2 & vbNewLine
                strWHERE += " AND [PricingTableTypeID_3] = " & .PricingTableTypeID_3 & vbNewLine
                strWHERE += " AND [PricingTableID_3] = " & .PricingTableID_3 & vbNewLine
                strWHERE += " AND [PricingTableTypeID_4] = " & .PricingTableTypeID_4 & vbNewLine
                strWHERE += " AND [PricingTableID_4] = " & .PricingTableID_4 & vbNewLine
                strWHERE += " AND [PricingTableTypeID_5] = " & .PricingTableTypeID_5 & vbNewLine
                strWHERE += " AND [PricingTableID_5] = " & .PricingTableID_5 & vbNewLine
                strWHERE += " AND [PricingTableTypeID_6] = " & .PricingTableTypeID_6 & vbNewLine
                strWHERE += " AND [PricingTableID_6] = " & .PricingTableID_6 & vbNewLine
                strWHERE += " AND [PricingTableTypeID_7] = " & .PricingTableTypeID_7 & vbNewLine
                strWHERE += " AND [PricingTableID_7] = " & .PricingTableID_7 & vbNewLine
                strWHERE += " AND [PricingTableTypeID_8] = " & .PricingTableTypeID_8 & vbNewLine
                strWHERE += " AND [PricingTableID_8] = " & .PricingTableID_8 & vbNewLine
                strWHERE += " AND [PricingTableTypeID_9] = " & .PricingTableTypeID_9 & vbNewLine
                strWHERE += " AND [PricingTableID_9] = " & .PricingTableID_9 & vbNewLine
                strWHERE += " AND [PricingTableTypeID_10] = " & .PricingTableTypeID_10 & vbNewLine
                strWHERE += " AND [PricingTableID_10] = " & .PricingTableID_10 & vbNewLine
                strWHERE += " AND [PricingTableTypeID_11] = " & .PricingTableTypeID_11 & vbNewLine
                strWHERE += " AND [PricingTableID_11] = " & .PricingTableID_11 & vbNewLine
                strWHERE += " AND [PricingTableTypeID_12] = " & .PricingTableTypeID_12 & vbNewLine
                strWHERE += " AND [PricingTableID_12] = " & .PricingTableID_12 & vbNewLine
            End With

            'Create Insert SQL  
            strSQL = GetSQL_PricingHeader(typConnection, strWHERE)

            'Check whether to return an ADO Object 
            With typConnection.chlHandler.DatabaseObject
                dtsDataset = .GetDataSet(strSQL) 'use the SQL to get a record set and ID field check it 

                Select Case .DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.Err
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.False
                        'Get the EntityID and exit 
                        GetPricingHeaderID_JustHeader = dtsDataset.Tables(0).Rows(0)("ID")
                    Case TrueFalseErrorType.True
                        'Nop, so nop
                End Select
            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the header ID from the joined pricing query. Unlike GetPricingHeaderID_JustHeader,
    ''' it finds a header only when it has an effective-date row on the same day as the object's
    ''' EffectiveDate, and returns 0 otherwise.
    ''' </summary>
    Friend Shared Function GetPricingHeaderID(ByVal typPricing As cls_Pricing, ByVal typConnection As IConnectionVars) As Int64
        'Summary:       Checks whether the supplied pricing header record exists on the database 
        Try
            'Dimension variables
            Dim strSQL As String = ""
            Dim dtsDataset As DataSet

            'Create Insert SQL  
            strSQL = GetSQL_GetPricing(typPricing.Pricing, typConnection)

            'Check whether to return an ADO Object 
            With typConnection.chlHandler.DatabaseObject
                dtsDataset = .GetDataSet(strSQL) 'use the SQL to get a record set and ID field check it 

                Select Case .DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.Err
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.False
                        'Get the EntityID and exit 
                        GetPricingHeaderID = dtsDataset.Tables(0).Rows(0)("PricingHeaderID")
                    Case TrueFalseErrorType.True
                        'Nop, so nop
                End Select
            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    Friend Shared Function InsertPricing(ByVal typPricing As cls_Pricing, ByVal typConnection As IConnectionVars) As String
        'Summary:       Inserts or updates the Pricing records 
        InsertPricing = ""
        Try
            'Dimension variables
            Dim strSQL As String = ""

            'Create Insert SQL  
            strSQL = "DECLARE @PricingHeaderID AS Bigint " & vbNewLine
            strSQL += GetSQL_Insert_PricingHeader(typPricing.Pricing, typConnection) & vbNewLine
            ' @@IDENTITY holds the last identity value produced in the session, here the key of
            ' the header inserted just before.
            strSQL += "SET @PricingHeaderID = @@IDENTITY " & vbNewLine

            'create the insert into PricingEffectiveDate - this includes QBreak table
            typPricing.Pricing.PricingEffectiveDate._SQL_ReferenceID = "@PricingHeaderID"
            strSQL += clsPricingEffectiveDate.SavePricingEffectiveDate(typPricing.Pricing.PricingEffectiveDate, typConnection)
            InsertPricing = strSQL
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Fills typResult with the quantity breaks of the effective-date record that matches the
    ''' search and returns True. It returns False with an empty array when no effective-date record
    ''' is found or the flag is 0. Exceptions are reported and return Err.
    ''' </summary>
    Friend Shared Function GetPricingValues_QtyBreak(ByVal typPricingSearch As cls_PricingSearch, ByRef typResult() As cls_PricingQuantityBreak, ByVal typConnection As IConnectionVars) As TrueFalseErrorType
        'Summary:       Gets current pricing data for given PricingCodeID, PricingMatrixID and Date From/To
        '               The data is being returned as HEADER, EFFECTIVEDATE and QTYBREAK
        GetPricingValues_QtyBreak = TrueFalseErrorType.True
        Try
            Dim typPricing As New cls_Param
            Dim typPEDate As cls_PricingEffectiveDate

            ' ReDim to -1 leaves an empty array rather than Nothing, so callers can read its
            ' length on every path.
            ReDim typResult(-1)
            ' The search's own IsQuantityBreak wins unless it is Err; only then is the
            ' PRICING_CODE parameter for the code looked up. Either way FlagField1 then holds the
            ' deciding value, and 0 means no quantity breaks are read.
            If typPricingSearch.IsQuantityBreak <> TrueFalseErrorType.Err Then
                typPricing.FlagField1 = typPricingSearch.IsQuantityBreak
            Else
                typPricing = typConnection.prmParameters.GetParamClass("PRICING_CODE", typPricingSearch.PricingCodeID)
            End If

            'Get the Pricing Effective date record
            typPEDate = clsPricingEffectiveDate.GetPricingEffectiveDate(typPricingSearch, typConnection)

            ' Or evaluates both sides. The function stops with False when the effective-date
            ' record was not found (ID below 1) or the flag is 0.
            If typPEDate.ID < 1 Or typPricing.FlagField1 = 0 Then
                GetPricingValues_QtyBreak = TrueFalseErrorType.False
                Exit Function
            End If

            If typPricing.FlagField1 <> 0 Then
                'Retrieve the Pricing Qty break, if any
                typResult = clsPricingQuantityBreak.GetPricingQuantityBreak_ByPricingEffectiveID(typPEDate.ID, typConnection)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            GetPricingValues_QtyBreak = TrueFalseErrorType.Err
        End Try
    End Function

    ''' <summary>
    ''' Debtor variant of GetPricingValues_QtyBreak. The effective-date record comes from the
    ''' table-valued function GetDebtorPricingHeader, called with the pricing code, the twelve table
    ''' IDs and the search date. On a hit, the found values are copied into typPricingSearch before
    ''' the breaks are read.
    ''' </summary>
    Public Shared Function GetDebtorPricingValues_QtyBreak(ByVal typPricingSearch As cls_PricingSearch, ByRef typResult() As cls_PricingQuantityBreak, ByVal typConnection As IConnectionVars) As TrueFalseErrorType
        'Summary:       Gets current pricing data for given PricingCodeID, PricingMatrixID and Date From/To
        '               The data is being returned as HEADER, EFFECTIVEDATE and QTYBREAK
        GetDebtorPricingValues_QtyBreak = TrueFalseErrorType.True
        Try
            Dim typPricing As New cls_Param
            Dim strSQL As String = ""
            Dim typPEDate As cls_PricingEffectiveDate

            ReDim typResult(-1)
            If typPricingSearch.IsQuantityBreak <> TrueFalseErrorType.Err Then
                typPricing.FlagField1 = typPricingSearch.IsQuantityBreak
            Else
                typPricing = typConnection.prmParameters.GetParamClass("PRICING_CODE", typPricingSearch.PricingCodeID)
            End If

            'Get the Pricing Effective date record
            strSQL = " SELECT * FROM GetDebtorPricingHeader("
            strSQL &= typPricingSearch.PricingCodeID
            strSQL += ", " & typPricingSearch.PricingTableID_1
            strSQL += ", " & typPricingSearch.PricingTableID_2
            strSQL += ", " & typPricingSearch.PricingTableID_3
            strSQL += ", " & typPricingSearch.PricingTableID_4
            strSQL += ", " & typPricingSearch.PricingTableID_5
            strSQL += ", " & typPricingSearch.PricingTableID_6
            strSQL += ", " & typPricingSearch.PricingTableID_7
            strSQL += ", " & typPricingSearch.PricingTableID_8
            strSQL += ", " & typPricingSearch.PricingTableID_9
            strSQL += ", " & typPricingSearch.PricingTableID_10
            strSQL += ", " & typPricingSearch.PricingTableID_11
            strSQL += ", " & typPricingSearch.PricingTableID_12
            strSQL += ", " & typConnection.dbcConnector.Date2SQL(typPricingSearch.SearchDate)
            strSQL += ") "

            ' Only the function's first row is used to populate the effective-date object.
            typPEDate = clsPricingEffectiveDate.Populate_PricingEffectiveDate(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

            If typPEDate.ID < 1 Or typPricing.FlagField1 = 0 Then
                GetDebtorPricingValues_QtyBreak = TrueFalseErrorType.False
                Exit Function
            End If

            'Update typPricingSearch and Return the result record
            typPricingSearch.CopyFoundValues(typPEDate)

            If typPricing.FlagField1 <> 0 Then
                'Retrieve the Pricing Qty break, if any
                typResult = clsPricingQuantityBreak.GetPricingQuantityBreak_ByPricingEffectiveID(typPEDate.ID, typConnection)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            GetDebtorPricingValues_QtyBreak = TrueFalseErrorType.Err
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that supplies a throwaway header. The header filled by the full
    ''' overload is discarded, but typPricingSearch is still updated by reference.
    ''' </summary>
    Public Shared Function GetPricingValues(ByRef typPricingSearch As cls_PricingSearch, ByVal typConnection As IConnectionVars) As TrueFalseErrorType
        'Summary:       Gets current pricing data for given PricingCodeID, PricingMatrixID and Date From/To
        '               The data is being returned as HEADER, EFFECTIVEDATE and QTYBREAK
        GetPricingValues = TrueFalseErrorType.True
        Try
            Dim typPricingHeader As New cls_PricingHeader

            GetPricingValues = GetPricingValues(typPricingSearch, typPricingHeader, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            GetPricingValues = TrueFalseErrorType.Err
        End Try
    End Function

    ''' <summary>
    ''' Resolves a price for the search in four steps. It finds the effective-date record and copies
    ''' its values into typPricingSearch. It sets VariableValue and FixedValue from the quantity
    ''' break covering SearchQuantity or from the record's fixed value. It then loads the header
    ''' into typPricingHeader. Returns True on a price, False when no record or break matches, and
    ''' Err on an exception.
    ''' </summary>
    Public Shared Function GetPricingValues(ByRef typPricingSearch As cls_PricingSearch, ByRef typPricingHeader As cls_PricingHeader, ByVal typConnection As IConnectionVars) As TrueFalseErrorType
        'Summary:       Gets current pricing data for given PricingCodeID, PricingMatrixID and Date From/To
        '               The data is being returned as HEADER, EFFECTIVEDATE and QTYBREAK
        GetPricingValues = TrueFalseErrorType.True
        Try
            Dim typPricing As New cls_Param
            Dim typPEDate As cls_PricingEffectiveDate
            Dim typPQtyBreak As cls_PricingQuantityBreak
            Dim bPEDQBreak As Boolean

            ' When the search leaves the choice open (Err), the PRICING_CODE parameter for this
            ' code decides, and FlagField1 equal to True means quantity breaks are used. Otherwise
            ' the search's own value decides, and anything but True means no breaks.
            If typPricingSearch.IsQuantityBreak = TrueFalseErrorType.Err Then
                'Search was having to indicate whether QBreak but didnt !
                typPricing = clsParamVar.GetClass(typConnection, "PRICING_CODE", ReturnTypes.ID, typPricingSearch.PricingCodeID, False)
                bPEDQBreak = (typPricing.FlagField1 = TrueFalseErrorType.True)
            Else
                bPEDQBreak = (typPricingSearch.IsQuantityBreak = TrueFalseErrorType.True)
            End If

            'Get the Pricing Effective date record
            typPEDate = clsPricingEffectiveDate.GetPricingEffectiveDate(typPricingSearch, typConnection)

            ' A miss returns False before CopyFoundValues, so the search and typPricingHeader are
            ' left unchanged.
            If typPEDate.ID < 1 Then
                GetPricingValues = TrueFalseErrorType.False
                Exit Function
            End If

            'Update typPricingSearch and Return the result record
            typPricingSearch.CopyFoundValues(typPEDate)

            If bPEDQBreak Then
                'Retrieve the Pricing Qty break, if any
                typPQtyBreak = clsPricingQuantityBreak.GetPricingQuantityBreak(" WHERE PricingEffectiveDateID = " & typPEDate.ID & " AND QtyFrom <=" & typPricingSearch.SearchQuantity & " AND QtyTo > " & typPricingSearch.SearchQuantity, typConnection)
                ' The values are copied even when no band matched. On a miss, the search receives
                ' whatever the blank break object holds, while the return value turns False.
                typPricingSearch.VariableValue = typPQtyBreak.ValuePerUnit
                typPricingSearch.FixedValue = typPQtyBreak.FixedValue
                If typPQtyBreak.ID > 0 Then
                    GetPricingValues = TrueFalseErrorType.True
                Else
                    GetPricingValues = TrueFalseErrorType.False
                End If
            Else
                ' Without quantity breaks the result stays True, and only the fixed value of the
                ' effective-date record is used.
                typPricingSearch.VariableValue = 0
                typPricingSearch.FixedValue = typPEDate.FixedValue
            End If

            ' The header is loaded on every path that found an effective-date record, including a
            ' quantity-break miss.
            typPricingHeader = GetPricingHeader(typPEDate.PricingHeaderID, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            GetPricingValues = TrueFalseErrorType.Err
        End Try
    End Function

    ''' <summary>
    ''' Returns a new cls_PricingResult rather than changing the search. It carries EffectiveDate,
    ''' the two values and PriceFound, plus MinimumValue on the fixed-value path. When no
    ''' effective-date record is found, or an exception occurs, the blank result created at the
    ''' start is returned, because the working result is only assigned at the end.
    ''' </summary>
    Public Shared Function GetPricingResult(ByVal typPricingSearch As cls_PricingSearch, ByVal typConnection As IConnectionVars) As cls_PricingResult
        'Summary:       Gets current pricing data for given PricingCodeID, PricingMatrixID and Date From/To
        '               The data is being returned as HEADER, EFFECTIVEDATE and QTYBREAK
        GetPricingResult = New cls_PricingResult
        Try
            Dim typPricing As New cls_Param
            Dim typPEDate As cls_PricingEffectiveDate
            Dim bPEDQBreak As Boolean
            Dim typPricingResult As New cls_PricingResult

            If typPricingSearch.IsQuantityBreak = TrueFalseErrorType.Err Then
                'Search wasnt having to indicate whether QBreak but didnt !
                typPricing = typConnection.prmParameters.GetParamClass("PRICING_CODE", typPricingSearch.PricingCodeID)
                bPEDQBreak = (typPricing.FlagField1 = TrueFalseErrorType.True)
            Else
                bPEDQBreak = (typPricingSearch.IsQuantityBreak = TrueFalseErrorType.True)
            End If

            'Get the Pricing Effective date record
            typPEDate = clsPricingEffectiveDate.GetPricingEffectiveDate(typPricingSearch, typConnection)

            ' Exiting here returns the blank result created at the top, with PriceFound never set.
            If typPEDate.ID < 1 Then Exit Function

            typPricingResult.EffectiveDate = typPEDate.EffectiveDate

            If bPEDQBreak Then
                'Retrieve the Pricing Qty break
                Dim typPQtyBreak As cls_PricingQuantityBreak = clsPricingQuantityBreak.GetPricingQuantityBreak(" WHERE PricingEffectiveDateID = " & typPEDate.ID & " AND QtyFrom <=" & typPricingSearch.SearchQuantity & " AND QtyTo > " & typPricingSearch.SearchQuantity, typConnection)

                typPricingResult.VariableValue = typPQtyBreak.ValuePerUnit
                typPricingResult.FixedValue = typPQtyBreak.FixedValue
                typPricingResult.PriceFound = typPQtyBreak.ID > 0
            Else
                typPricingResult.VariableValue = 0
                typPricingResult.FixedValue = typPEDate.FixedValue
                typPricingResult.MinimumValue = typPEDate.MinimumValue
                ' The record's ID is already at least 1 here, so PriceFound is True on this path.
                typPricingResult.PriceFound = typPEDate.ID > 0
            End If

            GetPricingResult = typPricingResult
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Debtor price lookup for callers that hold a handler and parameter manager instead of
    ''' connection variables. It builds the connection variables and finds the effective-date record
    ''' through GetDebtorPricingHeader. It copies the record's values into typPricingSearch and sets
    ''' VariableValue and FixedValue from a quantity break or the fixed value. Unlike
    ''' GetPricingValues, it returns True even when no quantity break matches.
    ''' </summary>
    Public Shared Function GetDebtorPricingValues(ByVal typPricingSearch As cls_PricingSearch, ByVal chlHandler As Handler, ByVal prmParameters As ManageParameters.clsManageParameters) As TrueFalseErrorType
        'Summary:       Gets current pricing data for given PricingCodeID, PricingMatrixID and Date From/To
        '               The data is being returned as HEADER, EFFECTIVEDATE and QTYBREAK
        GetDebtorPricingValues = TrueFalseErrorType.True
        Try
            Dim typPricing As New cls_Param
            Dim strSQL As String = ""
            Dim typPEDate As cls_PricingEffectiveDate
            Dim typPQtyBreak As cls_PricingQuantityBreak
            Dim bPEDQBreak As Boolean

            ' typConnection is declared inside the Try, so the Catch cannot use it and reports
            ' through chlHandler directly.
            Dim typConnection As IConnectionVars
            typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameters)

            If typPricingSearch.IsQuantityBreak = TrueFalseErrorType.Err Then
                'Search wasnt having to indicate whether QBreak but didnt !
                typPricing = clsParamVar.GetClass(typConnection, "PRICING_CODE", typPricingSearch.PricingCodeID, False)
                bPEDQBreak = (typPricing.FlagField1 = TrueFalseErrorType.True)
            Else
                bPEDQBreak = (typPricingSearch.IsQuantityBreak = TrueFalseErrorType.True)
            End If

            'Get the Pricing Effective date record
            strSQL = " SELECT * FROM GetDebtorPricingHeader("
            strSQL &= typPricingSearch.PricingCodeID
            strSQL += ", " & typPricingSearch.PricingTableID_1
            strSQL += ", " & typPricingSearch.PricingTableID_2
            strSQL += ", " & typPricingSearch.PricingTableID_3
            strSQL += ", " & typPricingSearch.PricingTableID_4
            strSQL += ", " & typPricingSearch.PricingTableID_5
            strSQL += ", " & typPricingSearch.PricingTableID_6
            strSQL += ", " & typPricingSearch.PricingTableID_7
            strSQL += ", " & typPricingSearch.PricingTableID_8
            strSQL += ", " & typPricingSearch.PricingTableID_9
            strSQL += ", " & typPricingSearch.PricingTableID_10
            strSQL += ", " & typPricingSearch.PricingTableID_11
            strSQL += ", " & typPricingSearch.PricingTableID_12
            strSQL += ", " & typConnection.dbcConnector.Date2SQL(typPricingSearch.SearchDate)
            strSQL += ") "

            ' Only the first row of GetDebtorPricingHeader is used.
            typPEDate = clsPricingEffectiveDate.Populate_PricingEffectiveDate(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

            If typPEDate.ID < 1 Then
                GetDebtorPricingValues = TrueFalseErrorType.False
                Exit Function
            End If

            'Update typPricingSearch 
            typPricingSearch.CopyFoundValues(typPEDate)

            If bPEDQBreak Then
                'Retrieve the Pricing Qty break, if any
                typPQtyBreak = clsPricingQuantityBreak.GetPricingQuantityBreak(" WHERE PricingEffectiveDateID = " & typPEDate.ID & " AND QtyFrom <=" & typPricingSearch.SearchQuantity & " AND QtyTo > " & typPricingSearch.SearchQuantity, typConnection)
                ' A quantity-break miss leaves the blank break's values in the search, and the
                ' result is still True.
                typPricingSearch.VariableValue = typPQtyBreak.ValuePerUnit
                typPricingSearch.FixedValue = typPQtyBreak.FixedValue
            Else
                typPricingSearch.VariableValue = 0
                typPricingSearch.FixedValue = typPEDate.FixedValue
            End If

        Catch excError As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            GetDebtorPricingValues = TrueFalseErrorType.Err
        End Try
    End Function
    ''' <summary>
    ''' Returns SQL that moves the EndDate of the nearest earlier active effective-date record so it
    ''' fits around the new one. As a side effect it sets EndDate on the new record in typPricing.
    ''' Only the earlier record gets an UPDATE; the later one is just read. GetSQL_SavePricing runs
    ''' this before building the save SQL, so the adjusted EndDate is what gets saved.
    ''' </summary>
    Friend Shared Function GetSQL_UpdateEffectiveDates(ByVal typPricing As cls_Pricing, ByVal typConnection As IConnectionVars) As String
        'Summary:      Update and adjust existing EffectiveDate to accomodate the new effective date
        GetSQL_UpdateEffectiveDates = ""
        Try
            Dim strSQL As String = ""
            Dim typEDatePrev As cls_PricingEffectiveDate
            Dim typEDateNext As cls_PricingEffectiveDate

            'Get the pricing effective date record
            With typPricing.Pricing.PricingEffectiveDate
                ' Looks up the nearest later active record for the same header; the ascending
                ' ORDER BY puts the closest effective date first.
                typEDateNext = clsPricingEffectiveDate.GetPricingEffectiveDate("WHERE EffectiveDate > " & typConnection.chlHandler.DatabaseObject.Date2SQL(.EffectiveDate) & " AND Active = " & YesNoType.Yes & " AND PricingHeaderID = " & typPricing.Pricing.ID & " ORDER BY EffectiveDate ", typConnection)
                If typEDateNext.ID > 0 Then
                    ' With an explicit end date, the new record's EndDate is only ever pulled back
                    ' to the next start, never pushed later. For example, with the new record from
                    ' day 10 and the next from day 20, an EndDate of day 25 becomes day 20, and
                    ' one of day 15 stays.
                    If ._UseEndDate = True Then
                        'Keep EndDate if specified is lower
                        If .EndDate > typEDateNext.EffectiveDate Then .EndDate = typEDateNext.EffectiveDate
                    Else
                        'Preset end date to next one's effective date to avoid overlap
                        .EndDate = typEDateNext.EffectiveDate
                    End If
                Else
                    ' With no later record and no explicit end date, the range is left open.
                    ' EndDate becomes 31 December of the year one hundred years after the current
                    ' one, the same open-ended date used in PricingMarkActive.
                    If ._UseEndDate = False Then
                        .EndDate = New Date(Now.Year + 100, 12, 31)
                    End If
                End If

                ' The nearest earlier active record, found with the descending ORDER BY, is the
                ' only one that can overlap the new start.
                typEDatePrev = clsPricingEffectiveDate.GetPricingEffectiveDate("WHERE EffectiveDate < " & typConnection.chlHandler.DatabaseObject.Date2SQL(.EffectiveDate) & " AND Active = " & YesNoType.Yes & " AND PricingHeaderID = " & typPricing.Pricing.ID & " ORDER BY EffectiveDate DESC", typConnection)
                If typEDatePrev.ID > 0 Then
                    ' Only an earlier record whose EndDate runs past the new start day is touched.
                    ' One that already ends on or before it is left alone, and no SQL is produced.
                    If typEDatePrev.EndDate > .EffectiveDate.Date Then
                        ' An active new record cuts the earlier one off at its start day. For
                        ' example, an earlier record open to the far future and a new one from day
                        ' 10 gives the earlier one an EndDate of day 10.
                        If .Active = YesNoType.Yes Then
                            'Adjust the current one's EndDate to New one's EffectiveDate while NEW is Active
                            'i.e. it overides the previous pricing effective date record either partially or completely
                            typEDatePrev.EndDate = .EffectiveDate.Date
                        Else
                            'NEW is Inactive which means it'll over ride the NEXT non-inactive record
                            If typEDateNext.ID > 0 Then
                                typEDatePrev.EndDate = typEDateNext.EffectiveDate.Date
                            Else
                                If ._UseEndDate = False Then
                                    typEDatePrev.EndDate = New Date(Now.Year + 100, 12, 31)
                                End If
                            End If
                        End If

                        ' The earlier record's SQL is built from the record as loaded, with only
                        ' the EndDate changed in this function.
                        strSQL += clsPricingEffectiveDate.GetSQL_Update_PricingEffectiveDate(typEDatePrev, typConnection)
                    Else
                        'NOP - NEW is before the PREV one, so just Save
                    End If
                Else
                    'NOP - No previous pricing effective date, so just Save
                End If

            End With

            ' An empty string is returned when no earlier record needs changing.
            Return strSQL
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Overload for callers holding a handler and parameter manager. It builds the connection
    ''' variables, delegates to the main GetSQL_SavePricing and returns its SQL.
    ''' </summary>
    Public Shared Function GetSQL_SavePricing(ByRef typPricing As cls_Pricing, ByVal chlHandler As Handler, ByVal prmParameters As ManageParameters.clsManageParameters, Optional ByVal bShowPopUpPriceExist As Boolean = True) As String
        GetSQL_SavePricing = ""
        Try
            Dim typConnection As IConnectionVars
            typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameters)

            GetSQL_SavePricing = GetSQL_SavePricing(typPricing, typConnection, bShowPopUpPriceExist)
        Catch excError As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns the SQL that saves typPricing, without running it. It resolves IDs first. IsExist
    ''' may fill the header and effective-date IDs for a price already on the same key and day.
    ''' GetPricingHeaderID_JustHeader may fill the header ID for an existing header. It then adds
    ''' the neighbour adjustments from GetSQL_UpdateEffectiveDates, followed by InsertPricing for a
    ''' new header or SavePricingEffectiveDate for an existing one.
    ''' </summary>
    Public Shared Function GetSQL_SavePricing(ByRef typPricing As cls_Pricing, ByVal typConnection As IConnectionVars, Optional ByVal bShowPopUpPriceExist As Boolean = True) As String
        'Summary:       Save the Pricing setup and its accompanying Qty break overrides
        GetSQL_SavePricing = ""
        Try
            Dim strSQL As String = "" 								'SQL string
            Dim typPricingHeader As cls_PricingHeader				'Pricing collection

            'Local variables
            typPricingHeader = typPricing.Pricing
            ' Or evaluates both sides, and the existence check runs whenever either ID is 0.
            If typPricingHeader.ID = 0 Or typPricingHeader.PricingEffectiveDate.ID = 0 Then
                ' IsExist can overwrite both IDs here. From this point, a price that matched on
                ' key and day is treated as the stored record.
                If IsExist(typPricing, typConnection) Then
                    ' With bShowPopUpPriceExist False, an existing price is updated without
                    ' asking.
                    If bShowPopUpPriceExist Then
                        'Pricing already exists, so ask whether to update it
                        If typConnection.chlHandler.MLMsg_Handler("frmPricing_2", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) = vbNo Then
                            'Do Nothing
                            typPricingHeader.PricingEffectiveDate.ID = 0							  'reset my EffDateID, as no updates will happen
                            ' Declining returns an empty string with the effective-date ID reset
                            ' to 0. Any header ID that IsExist filled in stays on the caller's
                            ' object.
                            Exit Function
                        Else
                            'NOP 							   			   'do the update, so let the SQL run
                        End If
                    End If
                Else
                    'Add the record Header Table
                End If

            End If
            'insert the record into the Header Table if not exists
            If typPricingHeader.ID = 0 Then
                'new get the Header ID from the save below
                typPricingHeader.ID = clsPricing.GetPricingHeaderID_JustHeader(typPricing, typConnection)
                ' The effective-date record carries the header ID as well, so both are set
                ' together. If no header matched, both stay 0 and the insert path below is taken.
                typPricingHeader.PricingEffectiveDate.PricingHeaderID = typPricingHeader.ID
            Else
                'exists - leave
            End If

            ' Runs after the header ID is settled, because its queries filter on that ID. It runs
            ' before the save SQL because it may change the EndDate that the save writes.
            strSQL += GetSQL_UpdateEffectiveDates(typPricing, typConnection) & vbNewLine

            ' A header ID still at 0 means no header exists for this key, so the header, effective
            ' date and breaks are inserted in one batch.
            If typPricingHeader.ID = 0 Then
                'Create Insert SQL   
                strSQL += InsertPricing(typPricing, typConnection)
            Else
                'create the update -into Pricing effective Date
                'update any Qty Breaks still present 
                strSQL += clsPricingEffectiveDate.SavePricingEffectiveDate(typPricingHeader.PricingEffectiveDate, typConnection)
            End If

            GetSQL_SavePricing = strSQL
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Multiple-range version of GetSQL_SavePricing, with the same ID resolution. For an existing
    ''' header it also asks Pricing_MultiRanges_Exist whether the new range overlaps stored ones,
    ''' and prompts when it does. It then emits the three range procedures before the effective-date
    ''' save. A new header goes straight to InsertPricing with no range adjustments.
    ''' </summary>
    Public Shared Function GetSQL_SavePricingMultipleRanges(ByRef typPricing As cls_Pricing, ByVal typConnection As IConnectionVars, Optional ByVal bShowPopUpPriceExist As Boolean = True) As String
        'Summary:       Save the Pricing setup and its accompanying Qty break overrides
        GetSQL_SavePricingMultipleRanges = ""
        Try
            Dim strSQL As String = "" 	   	              		  'SQL string
            Dim typPricingHeader As cls_PricingHeader	          'Pricing collection

            'Local variables
            typPricingHeader = typPricing.Pricing
            If typPricingHeader.ID = 0 Or typPricingHeader.PricingEffectiveDate.ID = 0 Then
                If IsExist(typPricing, typConnection) Then
                    If bShowPopUpPriceExist Then
                        'Pricing already exists, so ask whether to update it
                        If typConnection.chlHandler.MLMsg_Handler("frmPricing_5", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) = vbNo Then
                            'Do Nothing
                            typPricingHeader.PricingEffectiveDate.ID = 0							  'reset my EffDateID, as no updates will happen
                            ' Declining here resets the effective-date ID and returns an empty
                            ' string, as in GetSQL_SavePricing.
                            Exit Function
                        Else
                            'do the update, so let the SQL run
                        End If
                    End If
                Else
                    'Add the record Header Table
                End If


                'insert the record into the Header Table if not exists
                If typPricingHeader.ID = 0 Then
                    'new get the Header ID from the save below
                    typPricingHeader.ID = clsPricing.GetPricingHeaderID_JustHeader(typPricing, typConnection)
                    typPricingHeader.PricingEffectiveDate.PricingHeaderID = typPricingHeader.ID
                Else
                    'exists - leave
                End If

            End If

            'typPricingHeader.ID is either ZERO or EXISTING
            If typPricingHeader.ID = 0 Then
                'Create Insert SQL   
                strSQL += InsertPricing(typPricing, typConnection)
            Else
                ' A second check, on the date range rather than the same day, with its own
                ' message. Declining returns an empty string without resetting any ID.
                If IsExist_MultiRanges(typPricing, typConnection) Then
                    If bShowPopUpPriceExist Then
                        'Pricing already exists, so ask whether to update it
                        If typConnection.chlHandler.MLMsg_Handler("frmPricing_6", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) = vbNo Then
                            'Do Nothing
                            Exit Function
                        Else
                            'do the update, so let the SQL run
                        End If
                    End If
                End If

                ' The range procedures are emitted before the save SQL, so within the batch they
                ' reshape the stored ranges before the new record is written.
                strSQL += GetSQL_UpdateEffectiveDatesMultipleRanges(typPricing, typConnection) & vbNewLine

                ' The effective-date ID is cleared even if IsExist filled it in, so the save SQL
                ' is built for a record without a stored ID.
                typPricingHeader.PricingEffectiveDate.ID = 0
                'create the update -into Pricing effective Date
                'update any Qty Breaks still present 
                strSQL += clsPricingEffectiveDate.SavePricingEffectiveDate(typPricingHeader.PricingEffectiveDate, typConnection)
            End If

            GetSQL_SavePricingMultipleRanges = strSQL
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Returns three stored-procedure calls that share the same arguments: the header reference,
    ''' and the new EffectiveDate and EndDate passed through Date2SQL. They run in this order within
    ''' the batch, and each one sees the rows left by the one before.
    ''' </summary>
    Friend Shared Function GetSQL_UpdateEffectiveDatesMultipleRanges(ByVal typPricing As cls_Pricing, ByVal typConnection As IConnectionVars) As String
        'Summary:      Update and adjust existing EffectiveDate to accomodate the new effective date
        GetSQL_UpdateEffectiveDatesMultipleRanges = ""
        Try
            Dim strSQL As String = ""
            Dim strPHID As String = ""
            Dim strSTD As String = ""
            Dim strEND As String = ""

            With typPricing.Pricing
                With .PricingEffectiveDate
                    ' When _SQL_ReferenceID is set, as InsertPricing does with its batch variable
                    ' name, that text replaces the numeric header ID. The procedures can then
                    ' refer to a header inserted earlier in the same batch.
                    If ._SQL_ReferenceID = "" Then
                        strPHID = .PricingHeaderID
                    Else
                        strPHID = ._SQL_ReferenceID
                    End If
                End With
                strSTD = typConnection.dbcConnector.Date2SQL(.PricingEffectiveDate.EffectiveDate)
                strEND = typConnection.dbcConnector.Date2SQL(.PricingEffectiveDate.EndDate)
                strSQL += "exec dbo.Pricing_MultiRanges_Create2ndRecordFromExisting " & strPHID & ", " & strSTD & ", " & strEND & " " & vbNewLine
                strSQL += "exec dbo.Pricing_MultiRanges_UpdateExistingStartAndEndDate " & strPHID & ", " & strSTD & ", " & strEND & " " & vbNewLine
                strSQL += "exec dbo.Pricing_MultiRanges_DeleteOverlaping " & strPHID & ", " & strSTD & ", " & strEND & " " & vbNewLine
            End With

            Return strSQL
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Compares an edited pricing header with typOrigPricing and, when a logged property differs,
    ''' writes one audit-log entry describing the changes. A header with ID 0 returns True without
    ''' comparing. Otherwise it returns True when nothing is logged, or the result of inserting the
    ''' audit entry. An exception returns False. bWithinTxn is passed on to the insert unchanged.
    ''' </summary>
    Public Shared Function ExamineAndLogPricingChanges(ByVal typConnection As IConnectionVars, ByRef typOrigPricing As cls_PricingHeader, ByRef typPricing As cls_PricingHeader, Optional bWithinTxn As Boolean = False) As Boolean
        ExamineAndLogPricingChanges = False
        Try
            Dim sbLogText As New Text.StringBuilder
            Dim sLogEntry As String = ""
            Dim lstDiffs As New List(Of String)
            If typPricing.ID = 0 Then
                Return True
            End If

            ' ID, Notes and QuantityBreak are excluded by name. The checks below look for
            ' effective-date property names in lstDiffs, so only the names tested there produce a
            ' log line.
            If Not clsCommonFunctions.EqualClassValues(typConnection, typPricing, typOrigPricing, lstDiffs, "ID", "Notes", "QuantityBreak") Then
                clsCommonFunctions.DebugWriteline(lstDiffs.ToString)
                If lstDiffs.Contains("MinimumValue") Then
                    ' c3 formats as currency with three decimals in the current culture, so a
                    ' change from 1.5 to 2 is shown as 1.500 and 2.000 with the currency symbol.
                    sLogEntry = String.Format("Minimum Value from {0:c3} to {1:c3}", typOrigPricing.PricingEffectiveDate.MinimumValue, typPricing.PricingEffectiveDate.MinimumValue)
                    sbLogText.AppendLine(sLogEntry)
                End If
                If lstDiffs.Contains("MaximumQty") Then
                    sLogEntry = String.Format("Maximum Qty from {0:n2} to {1:n2}", typOrigPricing.PricingEffectiveDate.MaximumQty, typPricing.PricingEffectiveDate.MaximumQty)
                    sbLogText.AppendLine(sLogEntry)
                End If
                If lstDiffs.Contains("MaximumQtyTypeEnum") Then
                    sLogEntry = String.Format("Maximum Qty Type from {0} to {1}", typOrigPricing.PricingEffectiveDate.MaximumQtyTypeEnum.ToString, typPricing.PricingEffectiveDate.MaximumQtyTypeEnum.ToString)
                    sbLogText.AppendLine(sLogEntry)
                End If
                If lstDiffs.Contains("FixedValue") Then
                    sLogEntry = String.Format("Fixed Value from {0:c3} to {1:c3}", typOrigPricing.PricingEffectiveDate.FixedValue, typPricing.PricingEffectiveDate.FixedValue)
                    sbLogText.AppendLine(sLogEntry)
                End If
                If lstDiffs.Contains("Active") Then
                    ' Active is passed through Val so the entry shows it as numbers.
                    sLogEntry = String.Format("Active from {0:g0} to {1:g0}", Val(typOrigPricing.PricingEffectiveDate.Active), Val(typPricing.PricingEffectiveDate.Active))
                    sbLogText.AppendLine(sLogEntry)
                End If
                If lstDiffs.Contains("ClaimAmount") Then
                    sLogEntry = String.Format("Claim Amount from {0:c3} to {1:c3}", typOrigPricing.PricingEffectiveDate.ClaimAmount, typPricing.PricingEffectiveDate.ClaimAmount)
                    sbLogText.AppendLine(sLogEntry)
                End If
                If lstDiffs.Contains("SupplierID") Then
                    sLogEntry = String.Format("Supplier ID from {0:n0} to {1:n0}", typOrigPricing.PricingEffectiveDate.SupplierID, typPricing.PricingEffectiveDate.SupplierID)
                    sbLogText.AppendLine(sLogEntry)
                End If
                If lstDiffs.Contains("EffectiveDate") Then
                    ' Dates are written through the multilingual processor's FormatDate with the
                    ' DATE_Short format rather than a fixed .NET format string.
                    Dim sOLDEFD = typConnection.mlpProcessor.FormatDate(typOrigPricing.PricingEffectiveDate.EffectiveDate, "DATE_Short")
                    Dim sNEWEFD = typConnection.mlpProcessor.FormatDate(typPricing.PricingEffectiveDate.EffectiveDate, "DATE_Short")
                    sLogEntry = String.Format("Effective Date from {0} to {1}", sOLDEFD, sNEWEFD)
                    sbLogText.AppendLine(sLogEntry)
                End If
                If lstDiffs.Contains("ReviewDate") Then
                    Dim sOLDRD = typConnection.mlpProcessor.FormatDate(typOrigPricing.PricingEffectiveDate.ReviewDate, "DATE_Short")
                    Dim sNEWRD = typConnection.mlpProcessor.FormatDate(typPricing.PricingEffectiveDate.ReviewDate, "DATE_Short")
                    sLogEntry = String.Format("Review Date from {0} to {1}", sOLDRD, sNEWRD)
                    sbLogText.AppendLine(sLogEntry)
                End If
                If lstDiffs.Contains("EndDate") Then
                    Dim sOLDED = typConnection.mlpProcessor.FormatDate(typOrigPricing.PricingEffectiveDate.EndDate, "DATE_Short")
                    Dim sNEWED = typConnection.mlpProcessor.FormatDate(typPricing.PricingEffectiveDate.EndDate, "DATE_Short")
                    sLogEntry = String.Format("End Date from {0} to {1}", sOLDED, sNEWED)
                    sbLogText.AppendLine(sLogEntry)
                End If
            End If

            'Now compare the QTY Break collections
            lstDiffs.Clear()
            ' The collections are compared with their IDs, keys and the two _PED fields excluded,
            ' so a break whose ID changes does not count as a change.
            If Not clsCommonFunctions.EqualClassValues(typConnection, typPricing.PricingEffectiveDate.QuantityBreak, typOrigPricing.PricingEffectiveDate.QuantityBreak, lstDiffs, "PricingEffectiveDateID", "ID", "keys", "_PEDMaximumQty", "_PEDMaxQtyTypeEnum") Then
                clsCommonFunctions.DebugWriteline(lstDiffs.ToString)
                ' A failed comparison that names no property, or a change to QtyFrom or QtyTo,
                ' sends control to the full OLD and NEW listing below.
                If lstDiffs.Count = 0 OrElse lstDiffs.Contains("QtyTo") Or lstDiffs.Contains("QtyFrom") Then
                    'it's either a couple of attributes IN a Qty Break entry that has changed (awkward)
                    'OR the user has added/deleted a QTY break line (general scenario)
                    'Either way, just log the entire collections
                    sbLogText.AppendLine("Quantity Break changes:")
                    For Each typQB As cls_PricingQuantityBreak In typOrigPricing.PricingEffectiveDate.QuantityBreak.GetValueList
                        sLogEntry = "OLD: " & FormatQtyBreakLine(typConnection, typQB)
                        sbLogText.AppendLine(sLogEntry)
                    Next
                    For Each typQB As cls_PricingQuantityBreak In typPricing.PricingEffectiveDate.QuantityBreak.GetValueList
                        sLogEntry = "NEW: " & FormatQtyBreakLine(typConnection, typQB)
                        sbLogText.AppendLine(sLogEntry)
                    Next
                Else
                    'don't use "Key" since when sorted ALPHA would become 1 10 11 12 2 3 4 5 6 7 8 9, not good !
                    Dim iIndex As Integer = 0
                    ' Bands are paired by position: the Nth old break is compared with the Nth new
                    ' one fetched by GetByIndex. Only pairs that differ are logged as OLD and NEW
                    ' lines.
                    For Each typQB As cls_PricingQuantityBreak In typOrigPricing.PricingEffectiveDate.QuantityBreak.GetValueList
                        If Not clsCommonFunctions.EqualClassValues(typConnection, typPricing.PricingEffectiveDate.QuantityBreak.GetByIndex(iIndex), typQB, lstDiffs, "ID", "PricingEffectiveDateID", "_PEDMaximumQty", "_PEDMaxQtyTypeEnum") Then
                            sLogEntry = "OLD: " & FormatQtyBreakLine(typConnection, typQB)
                            sbLogText.AppendLine(sLogEntry)
                            sLogEntry = "NEW: " & FormatQtyBreakLine(typConnection, typPricing.PricingEffectiveDate.QuantityBreak.GetByIndex(iIndex))
                            sbLogText.AppendLine(sLogEntry)
                        End If
                        ' iIndex advances for every old break, matched or not, which keeps the
                        ' pairing positional.
                        iIndex += 1
                    Next
                End If

            End If

            If sbLogText.Length > 0 Then
                'log the changes
                Dim typPAL As New LANTAVIA.Entities.cls_PricingAuditLog
                With typPAL
                    .PricingHeaderID = typPricing.ID
                    .PricingCodeID = typPricing.PricingCodeID
                    ' The entry is filed under typOrigPricing's effective date, so a changed
                    ' EffectiveDate is logged under the date the record had before the edit.
                    .EffectiveDate = typOrigPricing.PricingEffectiveDate.EffectiveDate 'that is the date of changes in history
                    .Description = sbLogText.ToString
                    .SourcePCName = System.Environment.MachineName.ToString()
                    .SourceIPAddress = clsCommonFunctions.GetLocalIPAddress(typConnection, clsCommonFunctions.enumIPAddressType.SysPrefDefault)
                    If .ID = 0 Then
                        ExamineAndLogPricingChanges = clsPricingAuditLog.InsertPricingAuditLog(typPAL, typConnection, bWithinTxn)
                    End If
                End With
            Else
                ExamineAndLogPricingChanges = True 'there's no changes to log
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Formats one quantity break as a single log line; Nothing yields an empty string.
    ''' </summary>
    Private Shared Function FormatQtyBreakLine(ByVal typConnection As IConnectionVars, ByRef typQB As LANTAVIA.Entities.cls_PricingQuantityBreak) As String
        FormatQtyBreakLine = ""
        Try
            If typQB Is Nothing Then Exit Function
            With typQB
                ' A QtyTo equal to Integer.MaxValue marks a band with no upper bound and is shown
                ' as From x+. For example, QtyFrom 10 with that QtyTo and ValuePerUnit 1.25 gives
                ' From 10+, followed by the fixed and per-unit values as three-decimal currency.
                If .QtyTo = 2147483647 Then
                    FormatQtyBreakLine = String.Format("From {0:0.####}+, fixed {1:c3}, per unit {2:c3} ", .QtyFrom, .FixedValue, .ValuePerUnit)
                Else
                    ' 0.#### shows up to four decimals without trailing zeros, so 2.5 prints as
                    ' 2.5 and 3 as 3.
                    FormatQtyBreakLine = String.Format("From {0:0.####} to {1:0.####}, fixed {2:c3}, per unit {3:c3} ", .QtyFrom, .QtyTo, .FixedValue, .ValuePerUnit)
                End If
            End With
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Detete Pricing / set as Inactive"
    ''' <summary>
    ''' Deletes the effective-date records whose IDs are the keys of hstIDs, with their quantity
    ''' breaks. It then deletes every header left with no effective-date row, all in one
    ''' transaction. Returns the commit result. A failed batch or an exception rolls back and
    ''' returns False.
    ''' </summary>
    Public Shared Function DeletePricing(ByVal typConnection As IConnectionVars, ByVal hstIDs As Hashtable) As Boolean
        'Summary:       Delete pricing records given the pricing effective date ID's
        DeletePricing = False
        Try
            'Dimension variables
            Dim strSQL As String = ""

            If Not hstIDs Is Nothing Then
                ' Each key is converted to Int64, so the keys must be numeric effective-date IDs;
                ' only the keys are read.
                For Each lngPEDID As Int64 In hstIDs.Keys
                    ' Quantity breaks are removed before their effective-date row, so no break is
                    ' left referring to a deleted record.
                    strSQL += " DELETE FROM [PricingQuantityBreak] WHERE [PricingEffectiveDateID] = " & lngPEDID & vbCrLf
                    strSQL += " DELETE FROM [PricingEffectiveDate] WHERE [ID] = " & lngPEDID & vbCrLf
                Next
            End If
            ' The header cleanup is not limited to the headers touched above; any header with no
            ' effective-date row is deleted. With a Nothing hashtable, this is the only statement
            ' run.
            strSQL += " DELETE FROM [PricingHeader] " & vbCrLf
            strSQL += " WHERE ID NOT IN (SELECT PricingHeaderID FROM PricingEffectiveDate) " & vbCrLf

            ' The transaction is opened only after the SQL text is complete, so building the text
            ' never happens inside an open transaction.
            typConnection.dbcConnector.BeginTransaction()

            If typConnection.dbcConnector.ExecTransaction(strSQL) = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            End If

            DeletePricing = typConnection.dbcConnector.CommitTransaction
        Catch excError As Exception
            ' The Catch also rolls back, which covers an exception thrown while the transaction is
            ' open.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Activates or deactivates the effective-date records keyed in hstIDs, whose values are the
    ''' matching cls_PricingHeader objects. It can adjust the neighbouring earlier record's EndDate
    ''' and queues an audit entry for each record whose state changes. All SQL is collected first
    ''' and run in one transaction at the end, so either every record changes or none does. Returns
    ''' the commit result.
    ''' </summary>
    Public Shared Function PricingMarkActive(ByVal typConnection As IConnectionVars, ByVal hstIDs As Hashtable, ByVal bAsActive As Boolean) As Boolean
        'Summary:       Set pricing records given the pricing effective date ID's into: active,inactive states
        PricingMarkActive = False
        Dim bLogged As New Boolean
        Dim strSQL As String = ""
        Dim typPAL As New LANTAVIA.Entities.cls_PricingAuditLog
        Dim typPHeader As LANTAVIA.Entities.cls_PricingHeader
        Dim dteShut As Date
        Dim bAllowLogging As Boolean
        Dim sQ As String
        Dim dtsData As DataSet
        Dim lngPED As Int64


        Try
            If hstIDs IsNot Nothing Then
                ' The neighbour lookups below run before the transaction starts. When several
                ' records of one header are in hstIDs, each lookup therefore sees the stored
                ' state, not changes queued by earlier iterations.
                For Each lngPED In hstIDs.Keys

                    ' Each value must be a cls_PricingHeader whose PricingEffectiveDate holds the
                    ' record's EffectiveDate; the value is cast on assignment.
                    typPHeader = hstIDs(lngPED)
                    typPAL = New LANTAVIA.Entities.cls_PricingAuditLog

                    'record details of what we are doing: want to make Active or non-active ?
                    bLogged = False
                    ' Setting dteShut to Nothing gives it the year-1 minimum date. The Year > 1
                    ' tests below read that as no later active record.
                    dteShut = Nothing
                    With typPAL
                        .PricingCodeID = typPHeader.PricingCodeID
                        .PricingHeaderID = typPHeader.ID
                        ' The audit entry is filed under the record's own effective date.
                        .EffectiveDate = typPHeader.PricingEffectiveDate.EffectiveDate
                        .SourcePCName = System.Environment.MachineName.ToString()
                        .SourceIPAddress = clsCommonFunctions.GetLocalIPAddress(typConnection, clsCommonFunctions.enumIPAddressType.SysPrefDefault)

                        ' Reads FlagField3 of the PRICING_CODE parameter for this code. The
                        ' neighbour adjustment block below runs only when this flag comes back
                        ' False, because that is what sets bLogged.
                        bAllowLogging = clsParamVar.GetFlag(typConnection, "PRICING_CODE", ReturnTypes.ID, typPHeader.PricingCodeID, ReturnTypes.FlagField3, False)
                        If bAllowLogging = False Then
                            bLogged = True
                        End If

                        If bLogged = True Then
                            'record into the DB
                            sQ = "SELECT TOP 1 ID, EffectiveDate FROM PricingEffectiveDate " &
                                "WHERE PricingHeaderID = " & typPHeader.ID
                            sQ += " AND EffectiveDate > " & typConnection.chlHandler.DatabaseObject.Date2SQL(typPHeader.PricingEffectiveDate.EffectiveDate)
                            sQ = sQ & " AND Active = " & YesNoType.Yes
                            sQ += " ORDER BY EffectiveDate "
                            ' Finds the nearest later active record for the same header. Its
                            ' effective date becomes dteShut, which is later used as the end of
                            ' the earlier record or of this one.
                            dtsData = typConnection.dbcConnector.GetDataSet(sQ)
                            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                                Case TrueFalseErrorType.Err
                                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                    PricingMarkActive = False
                                    ' Exiting here returns False before any SQL has run, since the
                                    ' collected statements are only executed after the loop.
                                    Exit Function
                                Case TrueFalseErrorType.False
                                    'Record an end date for previous record, if exists
                                    dteShut = dtsData.Tables(0).Rows(0)("EffectiveDate")
                                Case TrueFalseErrorType.True
                                    'no later record, so nothing to record

                            End Select

                            ' Then the nearest earlier active record is found; its EndDate is the
                            ' one rewritten below.
                            sQ = "SELECT TOP 1 ID, EffectiveDate FROM PricingEffectiveDate " &
                                "WHERE PricingHeaderID = " & typPHeader.ID

                            sQ += " AND EffectiveDate < " & typConnection.chlHandler.DatabaseObject.Date2SQL(typPHeader.PricingEffectiveDate.EffectiveDate)
                            sQ = sQ & " AND Active = " & YesNoType.Yes
                            sQ += " ORDER BY EffectiveDate DESC"
                            dtsData = typConnection.dbcConnector.GetDataSet(sQ)

                            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                                Case TrueFalseErrorType.Err
                                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                    PricingMarkActive = False
                                    Exit Function
                                Case TrueFalseErrorType.False
                                    'Adjust the record
                                    If bAsActive = False Then
                                        If dteShut.Year > 1 Then
                                            strSQL += " UPDATE PricingEffectiveDate SET EndDate = " & typConnection.dbcConnector.Date2SQL(dteShut)
                                            strSQL &= " WHERE ID = " & dtsData.Tables(0).Rows(0)("ID")
                                        Else
                                            strSQL += " UPDATE PricingEffectiveDate SET EndDate = " & typConnection.dbcConnector.Date2SQL(New Date(Now.Year + 100, 12, 31))
                                            strSQL &= " WHERE ID = " & dtsData.Tables(0).Rows(0)("ID")
                                        End If
                                    Else
                                        strSQL += " UPDATE PricingEffectiveDate SET EndDate = " & typConnection.dbcConnector.Date2SQL(typPHeader.PricingEffectiveDate.EffectiveDate)
                                        strSQL &= " WHERE ID = " & dtsData.Tables(0).Rows(0)("ID")
                                    End If
                                Case TrueFalseErrorType.True
                                    'no earlier record, so nothing to adjust

                            End Select
                        End If

                        ' The state change is guarded by the current Active value in the WHERE. A
                        ' record already in the requested state is not updated and, through the
                        ' @@ROWCOUNT test, gets no audit entry.
                        strSQL += " UPDATE [PricingEffectiveDate] "
                        If bAsActive Then
                            ' The description is fixed text rather than built from the record. It
                            ' is set before the audit SQL is generated from typPAL at the end of
                            ' the iteration.
                            .Description = "Active from 0 to 1"

                            strSQL += " SET Active = " & YesNoType.Yes & " "
                            ' An activated record ends at the next active start, or is left open
                            ' with the far-future date.
                            If dteShut.Year > 1 Then
                                strSQL += ", EndDate = " & typConnection.dbcConnector.Date2SQL(dteShut)
                            Else
                                strSQL += ", EndDate = " & typConnection.dbcConnector.Date2SQL(New Date(Now.Year + 100, 12, 31))
                            End If
                            strSQL += " WHERE Active = 0 AND [ID] = " & lngPED & vbCrLf

                        Else
                            .Description = "Active from 1 to 0"
                            strSQL += " SET Active = " & YesNoType.No
                            strSQL += " WHERE Active = 1 AND [ID] = " & lngPED & vbCrLf
                        End If

                        ' IF @@ROWCOUNT>0 makes the audit insert that follows depend on the
                        ' preceding UPDATE having changed at least one row.
                        strSQL += " IF @@ROWCOUNT>0 "
                        strSQL += clsPricingAuditLog.GetSQL_Insert_PricingAuditLog(typPAL, typConnection)
                    End With
                Next
            End If

            ' With a Nothing or empty hashtable, the transaction runs an empty batch.
            typConnection.dbcConnector.BeginTransaction()

            ' A failing statement rolls back the whole batch, including updates and audit entries
            ' queued for other records.
            If typConnection.dbcConnector.ExecTransaction(strSQL) = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                PricingMarkActive = typConnection.dbcConnector.CommitTransaction
            End If

        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#End Region


End Class
