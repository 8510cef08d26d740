Imports System.Reflection
Imports CentralHandlerLibrary.Globals
Imports DBStructure.Globals
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces


''' <summary>
''' Shared helpers that build and run SQL for the TMS_CNItemDetail table. Each method catches its
''' own exceptions, reports them through typConnection.chlHandler and returns a default value
''' (False, an empty string or a new object) to the caller.
''' </summary>
Public Class clsTMS_CNItemDetail

    ''' <summary>
    ''' Populates an object of type "cls_TMS_CNItemDetail" with data from a DataSet(Row) 
    ''' </summary>
    ''' <param name="dtsDataset">Dataset containig the data that will be used to populate that object</param>
    ''' <param name="typConnection">The connection parameters used to make the conncetion with the database</param> 
    ''' <param name="lRow">The row in the Dataset from where we shall populate the object</param>
    ''' <returns>Populates an object of type "cls_TMS_CNItemDetail" with data from a Datatable Row</returns>
    Public Shared Function Populate_TMS_CNItemDetail(ByVal dtsDataset As DataSet _
                                                 , ByVal typConnection As IConnectionVars _
                                                 , Optional ByVal lRow As Long = 0) As cls_TMS_CNItemDetail
        Dim typTMS_CNItemDetail As New cls_TMS_CNItemDetail

        Try

            ' Only FalseResult, meaning the dataset has rows, fills the object. An empty dataset
            ' and an error both leave the object as it was created, and that unfilled object is
            ' returned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.FalseResult
                    ' lRow must be a valid row index in the first table. GetTMS_CNItemDetailList
                    ' passes each index in turn, while other callers get the default row 0.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typTMS_CNItemDetail.ID = .Item("ID")
                        typTMS_CNItemDetail.ConsignmentID = .Item("ConsignmentID")
                        typTMS_CNItemDetail.ConsignmentLineID = .Item("ConsignmentLineID")
                        typTMS_CNItemDetail.ItemNo = .Item("ItemNo")
                        typTMS_CNItemDetail.ItemType = .Item("ItemType")
                        ' ToString turns a DBNull barcode into an empty string. The other columns
                        ' are assigned without that conversion.
                        typTMS_CNItemDetail.BarCode = .Item("BarCode").ToString
                        typTMS_CNItemDetail.Scanned = .Item("Scanned")
                    End With
                Case TrueFalseErrorType.Error
                    With typConnection
                        .chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                                .dbcConnector.GetErrorException,
                                                MsgBoxStyle.Critical)
                    End With
            End Select

        Catch exException As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                                exException,
                                                MsgBoxStyle.Critical)
        End Try

        Return typTMS_CNItemDetail
    End Function


    ''' <summary>
    ''' Creates, executes and returns the result from a query that updates data into a table within the database
    ''' </summary>
    ''' <param name="typTMS_CNItemDetail">The object that holds the data that will be updated <see cref="cls_TMS_CNItemDetail">cls_TMS_CNItemDetail</see></param>
    ''' <param name="typConnection">The connection parameters used to make the conncetion with the database<see cref="IConnectionVars">IConnectionVars</see></param>
    ''' <returns>True: If the query was executed successfully 
    ''' <br />False: If the query was not executed successfully</returns>
    Public Shared Function UpdateTMS_CNItemDetail(ByVal typTMS_CNItemDetail As cls_TMS_CNItemDetail _
                                              , ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Dim sSQLQuery As String

        Try
            sSQLQuery = ""

            ' This returns an empty string when BarCode is empty, or a LogCriticalError statement
            ' when building fails. Either one is passed on to ExecSQL as it is.
            sSQLQuery = GetSQL_Update_TMS_CNItemDetail(typTMS_CNItemDetail,
                                                  typConnection)

            bReturnValue = typConnection.dbcConnector.ExecSQL(sSQLQuery)

            ' A False from ExecSQL is reported with the connector's last error, and the False is
            ' still returned to the caller.
            If bReturnValue = False Then

                With typConnection
                    .chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                            .dbcConnector.GetErrorException,
                                            MsgBoxStyle.Critical)
                End With

            End If

        Catch exException As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                                exException,
                                                MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Creates, executes and returns the result from a query that inserts data into a table within the database
    ''' </summary>
    ''' <param name="typTMS_CNItemDetail">The object that holds the data that will be inserted <see cref="cls_TMS_CNItemDetail">cls_TMS_CNItemDetail</see></param>
    ''' <param name="typConnection">The connection parameters used to make the conncetion with the database<see cref="IConnectionVars">IConnectionVars</see></param>
    ''' <returns>True: If the query was executed successfully 
    ''' <br />False: If the query was not executed successfully</returns>
    Public Shared Function InsertTMS_CNItemDetail(ByVal typTMS_CNItemDetail As cls_TMS_CNItemDetail _
                                              , ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Dim sSQLQuery As String

        Try
            sSQLQuery = ""

            sSQLQuery = GetSQL_Insert_TMS_CNItemDetail(typTMS_CNItemDetail,
                                                  typConnection)

            bReturnValue = typConnection.dbcConnector.ExecSQL(sSQLQuery)

            ' A False from ExecSQL is reported with the connector's last error, and the False is
            ' still returned to the caller.
            If bReturnValue = False Then

                With typConnection
                    .chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                            .dbcConnector.GetErrorException,
                                            MsgBoxStyle.Critical)
                End With

            End If

        Catch exException As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                                exException,
                                                MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Creates and returns the Query used to insert data into a table within the database
    ''' </summary>
    ''' <param name="typTMS_CNItemDetail">The object that holds the data that will be inserted <see cref="cls_TMS_CNItemDetail">cls_TMS_CNItemDetail</see></param>
    ''' <param name="typConnection">The connection parameters used to make the conncetion with the database<see cref="IConnectionVars">IConnectionVars</see></param>
    ''' <returns>Returns the query used to insert data into a table within the database</returns>
    Public Shared Function GetSQL_Insert_TMS_CNItemDetail(ByVal typTMS_CNItemDetail As cls_TMS_CNItemDetail _
                                                     , ByVal typConnection As IConnectionVars) As String
        Dim sReturnValue As String = ""

        Try
            With typTMS_CNItemDetail

                sReturnValue = " INSERT INTO [TMS_CNItemDetail] "

                ' ID is left out of the column list, so the database has to supply it for the new
                ' row.
                sReturnValue &= " ( "
                sReturnValue &= "  [ConsignmentID] "
                sReturnValue &= ", [ConsignmentLineID] "
                sReturnValue &= ", [ItemNo] "
                sReturnValue &= ", [ItemType] "
                sReturnValue &= ", [BarCode] "
                sReturnValue &= ", [Scanned] "
                sReturnValue &= " ) "

                sReturnValue &= " VALUES "
                sReturnValue &= " ( "
                sReturnValue &= "  " & .ConsignmentID
                sReturnValue &= ", " & .ConsignmentLineID
                sReturnValue &= ", " & .ItemNo
                sReturnValue &= ", " & .ItemType
                ' Only BarCode goes through Str2SQL. The numeric fields are written into the
                ' statement as their string form.
                sReturnValue &= ", " & typConnection.dbcConnector.Str2SQL(.BarCode)
                sReturnValue &= ", " & .Scanned
                sReturnValue &= " ) "

            End With

        Catch exException As Exception
            ' On failure the caller gets an EXEC LogCriticalError statement naming this method
            ' instead of a partly built INSERT, so that statement is what gets executed.
            sReturnValue = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                                exException,
                                                MsgBoxStyle.Critical)
        End Try

        Return sReturnValue
    End Function

    ''' <summary>
    ''' Creates and returns the Query used to update data into a table within the database
    ''' </summary>
    ''' <param name="typTMS_CNItemDetail">The object that holds the data that will be updated <see cref="cls_TMS_CNItemDetail">cls_TMS_CNItemDetail</see></param>
    ''' <param name="typConnection">The connection parameters used to make the conncetion with the database<see cref="IConnectionVars">IConnectionVars</see></param>
    ''' <returns>Returns the query used to update data into a table within the database</returns>
    Public Shared Function GetSQL_Update_TMS_CNItemDetail(ByVal typTMS_CNItemDetail As cls_TMS_CNItemDetail _
                                                     , ByVal typConnection As IConnectionVars) As String

        Dim sReturnValue As String = ""

        Try
            With typTMS_CNItemDetail

                ' An empty BarCode stops the build. The error is reported and an empty string is
                ' returned instead of a query.
                If .BarCode = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                                         "[BarCode] cannot be empty.",
                                                         MsgBoxStyle.Critical)
                    Return sReturnValue
                End If

                sReturnValue = " UPDATE [TMS_CNItemDetail] "
                sReturnValue &= " SET "
                sReturnValue &= "  [ConsignmentID] = " & .ConsignmentID
                sReturnValue &= ", [ConsignmentLineID] = " & .ConsignmentLineID
                sReturnValue &= ", [ItemNo] = " & .ItemNo
                sReturnValue &= ", [ItemType] = " & .ItemType
                sReturnValue &= ", [BarCode] = " & typConnection.dbcConnector.Str2SQL(.BarCode)
                sReturnValue &= ", [Scanned] = " & .Scanned
                sReturnValue &= " WHERE "

                sReturnValue &= " [ID] "
                sReturnValue &= " = "
                ' The row is matched on ID alone, so the object must carry the ID of an existing
                ' row. Every other column is overwritten with the object's values.
                sReturnValue &= .ID

            End With

        Catch exException As Exception
            ' As in the INSERT builder, a failure hands back a LogCriticalError statement in place
            ' of a partial UPDATE.
            sReturnValue = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                                exException,
                                                MsgBoxStyle.Critical)
        End Try

        Return sReturnValue
    End Function

    ''' <summary>
    ''' Creates and returns the Query used to delete data from a table within the database
    ''' </summary>
    ''' <param name="typTMS_CNItemDetail">The ID used as criteria in the Query called <see cref="cls_TMS_CNItemDetail">cls_TMS_CNItemDetail</see></param>
    ''' <param name="typConnection">The connection parameters used to make the conncetion with the database<see cref="IConnectionVars">IConnectionVars</see></param>
    ''' <returns>Returns the query used to delete data from a table within the database</returns>
    Public Shared Function GetSQL_Delete_TMS_CNItemDetail(ByVal typTMS_CNItemDetail As cls_TMS_CNItemDetail _
                                                     , ByVal typConnection As IConnectionVars) As String
        Dim sReturnValue As String = ""

        Try

            sReturnValue = " DELETE [TMS_CNItemDetail] "
            sReturnValue &= " WHERE "
            ' This only builds the statement, and running it is left to the caller.
            sReturnValue &= " [ID] = " & typTMS_CNItemDetail.ID

        Catch exException As Exception
            ' A failure hands back a LogCriticalError statement in place of a partial DELETE.
            sReturnValue = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                                exException,
                                                MsgBoxStyle.Critical)
        End Try

        Return sReturnValue
    End Function

    ''' <summary>
    ''' Generates and returns the SELECT SQL query to returns data from the database 
    ''' </summary>
    ''' <param name="sCondition">Search clause used in the query</param>
    ''' <param name="typConnection">The connection parameters used to make the conncetion with the database<see cref="IConnectionVars">IConnectionVars</see></param>
    ''' <returns>Returns the query used to select data from the database</returns>
    Public Shared Function GetSQL_TMS_CNItemDetail(ByVal sCondition As String _
                                                , ByVal typConnection As IConnectionVars) As String
        Dim sReturnValue As String = ""

        Try

            sReturnValue = " SELECT "
            sReturnValue &= "  [ID] "
            sReturnValue &= ", [ConsignmentID] "
            sReturnValue &= ", [ConsignmentLineID] "
            sReturnValue &= ", [ItemNo] "
            sReturnValue &= ", [ItemType] "
            sReturnValue &= ", [BarCode] "
            sReturnValue &= ", [Scanned] "
            sReturnValue &= " FROM [TMS_CNItemDetail] "
            ' sCondition is appended straight after the table name, so it must start with a space
            ' and contain the WHERE keyword itself, for example " WHERE [ID] = 12". An empty
            ' string selects every row.
            sReturnValue &= sCondition

        Catch exException As Exception
            ' A failure hands back a LogCriticalError statement in place of a partial SELECT.
            sReturnValue = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                                exException,
                                                MsgBoxStyle.Critical)
        End Try

        Return sReturnValue
    End Function

    ''' <summary>
    ''' Creates and returns an object of type "TMS_CNItemDetail" from the database by using the ID field as criteria, to fill up that object with data from the database.
    ''' </summary>
    ''' <param name="lTMS_CNItemDetailID">ID used as criteria to return data from the database.</param>
    ''' <param name="typConnection">The connection parameters used to make the conncetion with the database<see cref="IConnectionVars">IConnectionVars</see></param>
    ''' <returns>
    ''' Object of type <see cref="cls_TMS_CNItemDetail">cls_TMS_CNItemDetail</see> containing the data returned from the database
    ''' </returns>
    Public Shared Function GetTMS_CNItemDetail(ByVal lTMS_CNItemDetailID As Long _
                                        , ByVal typConnection As IConnectionVars) As cls_TMS_CNItemDetail
        Dim typReturnValue As New cls_TMS_CNItemDetail

        Try

            ' For ID 42 this builds " WHERE [ID] = 42" and hands it to the String overload below.
            typReturnValue = GetTMS_CNItemDetail(" WHERE [ID] = " & lTMS_CNItemDetailID, typConnection)

        Catch exException As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                                exException,
                                                MsgBoxStyle.Critical)
        End Try

        Return typReturnValue
    End Function

    ''' <summary>
    ''' Returns an object of type "TMS_CNItemDetail" from the database by using a SearchClause to get data from the databas 
    ''' and fill up that object with the data that was retrieved.
    ''' </summary>
    ''' <param name="sSearchClause">Condition used in the WHERE part of the SQL Query</param>
    ''' <param name="typConnection">The connection parameters used to make the conncetion with the database<see cref="IConnectionVars">IConnectionVars</see></param>
    ''' <returns>
    ''' Object of type <see cref="cls_TMS_CNItemDetail">cls_TMS_CNItemDetail</see> containing the data returned from the database
    ''' </returns>
    Public Shared Function GetTMS_CNItemDetail(ByVal sSearchClause As String _
                                              , ByVal typConnection As IConnectionVars) As cls_TMS_CNItemDetail
        Dim typReturnValue As New cls_TMS_CNItemDetail

        Try
            Dim sSQLQuery As String = ""

            sSQLQuery = GetSQL_TMS_CNItemDetail(sSearchClause, typConnection)
            ' Populate_TMS_CNItemDetail reads only row 0 here, so when the clause matches several
            ' rows the rest are ignored. No match returns a new, unfilled object.
            typReturnValue = Populate_TMS_CNItemDetail(typConnection.dbcConnector.GetDataSet(sSQLQuery), typConnection)

        Catch exException As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                                exException,
                                                MsgBoxStyle.Critical)
        End Try

        Return typReturnValue
    End Function

    ''' <summary>
    ''' Returns a list of objects of type "TMS_CNItemDetail" from the database by using a SearchClause to get data from the databas 
    ''' and fill up that list of objects with the data that was retrieved.
    ''' </summary>
    ''' <param name="sSearchClause">Condition used in the WHERE part of the SQL Query</param>
    ''' <param name="typConnection">The connection parameters used to make the conncetion with the database<see cref="IConnectionVars">IConnectionVars</see></param>
    ''' <returns>
    ''' List of Objects of type <see cref="cls_TMS_CNItemDetail">cls_TMS_CNItemDetail</see> containing the data returned from the database
    ''' </returns>
    Public Shared Function GetTMS_CNItemDetailList(ByVal sSearchClause As String _
                                              , ByVal typConnection As IConnectionVars) As List(Of cls_TMS_CNItemDetail)
        Dim arlReturnValues As New List(Of cls_TMS_CNItemDetail)

        Try
            Dim sSQLQuery As String = GetSQL_TMS_CNItemDetail(sSearchClause, typConnection)
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQLQuery)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.FalseResult

                    ' Rows are populated by index from first to last, so the list keeps the order
                    ' the query returned.
                    For iCount As Integer = 0 To dtsData.Tables(0).Rows.Count - 1

                        arlReturnValues.Add(Populate_TMS_CNItemDetail(dtsData,
                                                                typConnection,
                                                                iCount))

                    Next iCount

                ' On an error the handler is called and the list comes back empty, the same as
                ' when no rows match.
                Case TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
            End Select

        Catch exException As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                                exException,
                                                MsgBoxStyle.Critical)
        End Try

        Return arlReturnValues
    End Function
    ''' <summary>
    ''' Creates, executes and returns the result from a query that updates data into a table within the database
    ''' </summary>
    ''' <param name="typCNBarcodeScanFile">The object that holds the data that will be updated <see cref="cls_TMS_CNBarcodeScanFile">cls_TMS_CNBarcodeScanFile</see></param>
    ''' <param name="typConnection">The connection parameters used to make the conncetion with the database<see cref="IConnectionVars">IConnectionVars</see></param>
    ''' <returns>True: If the query was executed successfully 
    ''' <br />False: If the query was not executed successfully</returns>
    Public Shared Function UpdateScanned(ByVal typCNBarcodeScanFile As cls_TMS_CNBarcodeScanFile _
                                              , ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Dim sSQLQuery As String

        Try
            sSQLQuery = ""

            With typCNBarcodeScanFile
                ' Each scan line with a positive CNItemDetailID adds one UPDATE to a single batch,
                ' and lines with a zero or negative ID are skipped. For IDs 5 and 9 the batch
                ' holds two UPDATE statements, each starting with a space so they stay apart when
                ' joined.
                For i = 0 To .CNBarcodeScanFileLines.Count - 1
                    If .CNBarcodeScanFileLines(i).CNItemDetailID > 0 Then


                        sSQLQuery &= " UPDATE [TMS_CNItemDetail] "
                        ' This method only ever sets Scanned to 1 and never sets it back.
                        sSQLQuery &= " SET [Scanned] = " & 1
                        sSQLQuery &= " WHERE [ID] = " & .CNBarcodeScanFileLines(i).CNItemDetailID
                    End If
                Next

            End With

            If sSQLQuery <> "" Then
                ' The whole batch goes to ExecTransaction in one call, not one call per scan line.
                bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQLQuery)
            Else
                ' When no line had a positive ID there is nothing to run, and an empty scan file
                ' counts as success.
                bReturnValue = True
            End If

            ' Only a failed transaction reaches this point. An empty batch was already set to True
            ' above.
            If bReturnValue = False Then

                With typConnection
                    .chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                            .dbcConnector.GetErrorException,
                                            MsgBoxStyle.Critical)
                End With

            End If

        Catch exException As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                                exException,
                                                MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function
End Class
