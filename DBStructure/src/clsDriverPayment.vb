Imports System.Reflection
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Public Class clsDriverPayment

    ''' <summary>
    ''' Populate <see cref="cls_TMS_DriverPayment"/> object with a specific record.
    ''' </summary>
    ''' <param name="lTMS_DriverPaymentID">The ID on which to match.</param>
    ''' <returns>An instance of an <see cref="cls_TMS_DriverPayment"/> object.</returns>
    Public Shared Function GetTMS_DriverPayment(ByVal lTMS_DriverPaymentID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_DriverPayment
        Dim typTMS_DriverPayment As New cls_TMS_DriverPayment

        Try
            ' The ID is appended as a number, for example " WHERE [ID] = 42", and the overload
            ' below reads only the first row returned.
            typTMS_DriverPayment = GetTMS_DriverPayment(" WHERE [ID] = " & lTMS_DriverPaymentID, typConnection)

        Catch ex As Exception
            ' Error Handler
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typTMS_DriverPayment
    End Function ' GetTMS_DriverPayment

    ''' <summary>
    ''' Populate <see cref="cls_TMS_DriverPayment"/> object with a specific record.
    ''' </summary>
    ''' <param name="sSearchClause">The condition or filter to apply.</param>
    ''' <returns>An instance of an <see cref="cls_TMS_DriverPayment"/> object.</returns>
    Public Shared Function GetTMS_DriverPayment(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_DriverPayment
        ' A new object is always returned, even when the query finds nothing or fails. Callers get
        ' constructor defaults, never Nothing, and must check the fields to tell a miss from a
        ' hit.
        Dim typTMS_DriverPayment As New cls_TMS_DriverPayment

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_DriverPayment(sSearchClause, typConnection)

            Dim dtsDataset As DataSet
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Load record into object
            typTMS_DriverPayment = Populate_TMS_DriverPayment(dtsDataset, typConnection)

        Catch ex As Exception
            ' Error Handler
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typTMS_DriverPayment
    End Function ' GetTMS_DriverPayment

    ''' <summary>
    ''' Populate the <see cref="cls_TMS_DriverPayment"/> class with a record from a provided dataset.
    ''' </summary>
    ''' <param name="dtsDataset">The dataset containing the record.</param>
    ''' <returns>A <see cref="cls_TMS_DriverPayment"/> object containing the data from the provided dataset.</returns>
    ''' <remarks>The provided dataset must contain all the columns of the database table.</remarks>
    Friend Shared Function Populate_TMS_DriverPayment(dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional lRow As Long = 0) As cls_TMS_DriverPayment
        Dim typTMS_DriverPayment As New cls_TMS_DriverPayment

        Try
            ' Only Tables(0) and the row at lRow are read, so a search matching several rows
            ' returns the first one unless another index is passed. When the dataset is empty, the
            ' object keeps its constructor defaults.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case False
                    ' Populate With record found 
                    Dim drRowData As DataRow = dtsDataset.Tables(0).Rows(lRow)

                    ' Only PaymentDate and LastUpdated are checked for DBNull. PaymentNo and
                    ' Remarks turn NULL into an empty string through ToString. A NULL in any other
                    ' column throws, and the Catch returns the object filled only up to that
                    ' column.
                    typTMS_DriverPayment.ID = drRowData("ID")
                    typTMS_DriverPayment.PaymentNo = drRowData("PaymentNo").ToString
                    If Not IsDBNull(drRowData("PaymentDate")) Then
                        typTMS_DriverPayment.PaymentDate = drRowData("PaymentDate")
                    End If
                    typTMS_DriverPayment.DriverID = drRowData("DriverID")
                    typTMS_DriverPayment.RunsheetID = drRowData("RunsheetID")
                    typTMS_DriverPayment.OperatingDepotID = drRowData("OperatingDepotID")
                    typTMS_DriverPayment.ReasonID = drRowData("ReasonID")
                    typTMS_DriverPayment.Amount = drRowData("Amount")
                    typTMS_DriverPayment.Remarks = drRowData("Remarks").ToString
                    typTMS_DriverPayment.Active = drRowData("Active")
                    If Not IsDBNull(drRowData("LastUpdated")) Then
                        typTMS_DriverPayment.LastUpdated = drRowData("LastUpdated")
                    End If

                ' The object stays at its defaults here as well; the error reported is the
                ' exception stored on the connector.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            ' Error Handler
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typTMS_DriverPayment
    End Function ' Populate_TMS_DriverPayment

    ''' <summary>
    ''' Updating a record to the database using the data from the provided <see cref="cls_TMS_DriverPayment"/> object.
    ''' </summary>
    ''' <param name="typTMS_DriverPayment">The <see cref="cls_TMS_DriverPayment"/> object holding the record data.</param>
    ''' <returns>True or False depending on success.</returns>
    ''' <remarks>Ensure all required fields of the table are populated before attempting to update a record.</remarks>
    Public Shared Function UpdateTMS_DriverPayment(ByVal typTMS_DriverPayment As cls_TMS_DriverPayment, ByVal typConnection As IConnectionVars) As Boolean
        UpdateTMS_DriverPayment = False

        Try
            Dim sSQL As String = ""

            ' Execute Query 
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_TMS_DriverPayment(typTMS_DriverPayment, typConnection)
            UpdateTMS_DriverPayment = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' A failed commit also sets the result to False. The block below therefore rolls back
            ' and reports both a failed statement and a failed commit.
            Select Case UpdateTMS_DriverPayment
                Case True
                    ' Commit Transaction 
                    UpdateTMS_DriverPayment = typConnection.dbcConnector.CommitTransaction
            End Select
            Select Case UpdateTMS_DriverPayment
                Case False
                    ' Rollback and log errors
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            ' Error Handler
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return UpdateTMS_DriverPayment
    End Function ' UpdateTMS_DriverPayment

    ''' <summary>
    ''' Adding a new record to the database using the data from the provided <see cref="cls_TMS_DriverPayment"/> object.
    ''' </summary>
    ''' <param name="typTMS_DriverPayment">The <see cref="cls_TMS_DriverPayment"/> object holding the record data.</param>
    ''' <returns>True or False depending on success.</returns>
    ''' <remarks>Ensure all required fields of the table are populated before attempting to add a record.</remarks>
    Public Shared Function InsertTMS_DriverPayment(ByVal typTMS_DriverPayment As cls_TMS_DriverPayment, ByVal typConnection As IConnectionVars) As Boolean
        InsertTMS_DriverPayment = False

        Try
            Dim sSQL As String = ""

            ' By default add the current Number from the database.
            sSQL = ""
            ' The batch declares @PaymentNo, fills it from the number generator's SQL and then
            ' inserts using it. The number is therefore taken in the same batch as the insert, and
            ' any PaymentNo already set on the object is ignored.
            sSQL += " DECLARE @PaymentNo as Nvarchar(20) " & vbNewLine
            sSQL += " SET @PaymentNo = ("
            ' GenerateNumber must return a query that yields a single value, because its text sits
            ' inside the parentheses of the SET. SQL Server cuts a longer value to the 20
            ' characters of the Nvarchar(20) variable when assigning it.
            sSQL += clsCommonFunctions.GenerateNumber(typConnection,
                                       "DRIVER_PAYMENT", "",
                                       "", False, "", 0, False)
            sSQL += " ) "

            ' Execute Query 
            sSQL += GetSQL_Insert_TMS_DriverPayment(typTMS_DriverPayment, typConnection)
            ' ExecSQL runs the whole declare, set and insert text as one call, and only a True
            ' result counts as success.
            Select Case typConnection.dbcConnector.ExecSQL(sSQL)
                Case True
                    InsertTMS_DriverPayment = True
                Case Else
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            ' Error Handler
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return InsertTMS_DriverPayment
    End Function ' InsertTMS_DriverPayment

    ''' <summary>
    ''' The SQL statement used to insert a new record on the database. 
    ''' </summary>
    ''' <param name="typTMS_DriverPayment">The <see cref="cls_TMS_DriverPayment"/> object holding the record to insert</param>
    ''' <returns>The SQL string to use.</returns>
    ''' <remarks>It's advised to use the insert function <see cref="InsertTMS_DriverPayment"/> to insert the record in the database</remarks>
    Friend Shared Function GetSQL_Insert_TMS_DriverPayment(typTMS_DriverPayment As cls_TMS_DriverPayment, ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_TMS_DriverPayment = ""

        Try
            ' Shortening object name to keep the query a bit cleaner.
            ' So instead of having typTMS_DriverPayment.ID, we only need .ID
            ' It's easier to read and develop.
            With typTMS_DriverPayment
                ' Inserting record
                GetSQL_Insert_TMS_DriverPayment = " INSERT INTO [TMS_DriverPayment] "
                ' Columns and the VALUES list are matched by position, so adding or moving a field
                ' means changing both lists in the same order. ID is not listed, so its value
                ' comes from the database.
                GetSQL_Insert_TMS_DriverPayment &= " ( "
                GetSQL_Insert_TMS_DriverPayment &= "  [PaymentNo] "
                GetSQL_Insert_TMS_DriverPayment &= ", [PaymentDate] "
                GetSQL_Insert_TMS_DriverPayment &= ", [DriverID] "
                GetSQL_Insert_TMS_DriverPayment &= ", [RunsheetID] "
                GetSQL_Insert_TMS_DriverPayment &= ", [OperatingDepotID] "
                GetSQL_Insert_TMS_DriverPayment &= ", [ReasonID] "
                GetSQL_Insert_TMS_DriverPayment &= ", [Amount] "
                GetSQL_Insert_TMS_DriverPayment &= ", [Remarks] "
                GetSQL_Insert_TMS_DriverPayment &= ", [Active] "
                GetSQL_Insert_TMS_DriverPayment &= ", [LastUpdated] "
                GetSQL_Insert_TMS_DriverPayment &= " ) "
                GetSQL_Insert_TMS_DriverPayment &= " VALUES "
                GetSQL_Insert_TMS_DriverPayment &= " ( "
                GetSQL_Insert_TMS_DriverPayment &= "  @PaymentNo "
                GetSQL_Insert_TMS_DriverPayment &= ", " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
                GetSQL_Insert_TMS_DriverPayment &= ", " & .DriverID
                GetSQL_Insert_TMS_DriverPayment &= ", " & .RunsheetID
                GetSQL_Insert_TMS_DriverPayment &= ", " & .OperatingDepotID
                GetSQL_Insert_TMS_DriverPayment &= ", " & .ReasonID
                GetSQL_Insert_TMS_DriverPayment &= ", " & .Amount
                GetSQL_Insert_TMS_DriverPayment &= ", " & typConnection.dbcConnector.Str2SQL(.Remarks)
                GetSQL_Insert_TMS_DriverPayment &= ", " & .Active
                ' LastUpdated takes the server clock here and in the update. The object's own
                ' LastUpdated value is never written.
                GetSQL_Insert_TMS_DriverPayment &= ", getdate() "
                GetSQL_Insert_TMS_DriverPayment &= " ) "

            End With

        Catch ex As Exception
            ' Error Handler
            GetSQL_Insert_TMS_DriverPayment = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            ' The returned text was just replaced with a LogCriticalError call naming this method.
            ' A caller that executes it runs that call rather than a partial statement.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return GetSQL_Insert_TMS_DriverPayment
    End Function ' GetSQL_Insert_TMS_DriverPayment

    ''' <summary>
    ''' The SQL statement used to update a record on the database. 
    ''' </summary>
    ''' <param name="typTMS_DriverPayment">The <see cref="cls_TMS_DriverPayment"/> object holding the record to update</param>
    ''' <returns>The SQL string to use.</returns>
    ''' <remarks>It's advised to use the update function <see cref="UpdateTMS_DriverPayment"/> to update the record on the database</remarks>
    Friend Shared Function GetSQL_Update_TMS_DriverPayment(typTMS_DriverPayment As cls_TMS_DriverPayment, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_TMS_DriverPayment = ""

        Try
            ' Shortening object name to keep the query a bit cleaner.
            ' So instead of having typTMS_DriverPayment.ID, we only need .ID
            ' It's easier to read and develop.
            With typTMS_DriverPayment
                ' Updating record
                GetSQL_Update_TMS_DriverPayment = " UPDATE [TMS_DriverPayment] "
                GetSQL_Update_TMS_DriverPayment &= " SET "
                ' Unlike the insert, PaymentNo is written from the object. The object must carry
                ' the number loaded from the record, or the stored number is overwritten.
                GetSQL_Update_TMS_DriverPayment &= "  [PaymentNo] = " & typConnection.dbcConnector.Str2SQL(.PaymentNo)
                GetSQL_Update_TMS_DriverPayment &= ", [PaymentDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
                GetSQL_Update_TMS_DriverPayment &= ", [DriverID] = " & .DriverID
                GetSQL_Update_TMS_DriverPayment &= ", [RunsheetID] = " & .RunsheetID
                GetSQL_Update_TMS_DriverPayment &= ", [OperatingDepotID] = " & .OperatingDepotID
                GetSQL_Update_TMS_DriverPayment &= ", [ReasonID] = " & .ReasonID
                GetSQL_Update_TMS_DriverPayment &= ", [Amount] = " & .Amount
                GetSQL_Update_TMS_DriverPayment &= ", [Remarks] = " & typConnection.dbcConnector.Str2SQL(.Remarks)
                GetSQL_Update_TMS_DriverPayment &= ", [Active] = " & .Active
                GetSQL_Update_TMS_DriverPayment &= ", [LastUpdated] = getdate() "
                GetSQL_Update_TMS_DriverPayment &= " WHERE "
                GetSQL_Update_TMS_DriverPayment &= " [ID] "
                GetSQL_Update_TMS_DriverPayment &= " = "
                ' Every column is rewritten for the single row with this ID. An ID that matches no
                ' row updates nothing.
                GetSQL_Update_TMS_DriverPayment &= .ID

            End With

        Catch ex As Exception
            ' Error Handler
            GetSQL_Update_TMS_DriverPayment = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return GetSQL_Update_TMS_DriverPayment
    End Function ' GetSQL_Update_TMS_DriverPayment

    ''' <summary>
    ''' The SQL statement used to delete a record on the database. 
    ''' </summary>
    ''' <param name="lDriverPaymentID">The ID of the Driver Payment record to delete.</param>
    ''' <returns>The SQL string to use.</returns>
    Public Shared Function GetSQL_Delete_TMS_DriverPayment(ByVal lDriverPaymentID As Long, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_TMS_DriverPayment = ""

        Try
            ' Delete record
            GetSQL_Delete_TMS_DriverPayment = " DELETE [TMS_DriverPayment] "
            GetSQL_Delete_TMS_DriverPayment &= " WHERE "
            ' This only builds the text; the caller decides where it runs and whether it runs
            ' inside a transaction.
            GetSQL_Delete_TMS_DriverPayment &= " [ID] = " & CStr(lDriverPaymentID)

        Catch ex As Exception
            ' Error Handler
            GetSQL_Delete_TMS_DriverPayment = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return GetSQL_Delete_TMS_DriverPayment
    End Function

    ''' <summary>
    ''' The SQL statement used to get a record from the database. 
    ''' </summary>
    ''' <param name="sCondition">The condition or filter to apply as a string.</param>
    ''' <returns>The SQL string to use.</returns>
    Friend Shared Function GetSQL_TMS_DriverPayment(sCondition As String, ByVal typConnection As IConnectionVars) As String
        GetSQL_TMS_DriverPayment = ""

        Try
            ' Selecting record
            GetSQL_TMS_DriverPayment = " SELECT "
            GetSQL_TMS_DriverPayment &= "  [ID] "
            GetSQL_TMS_DriverPayment &= ", [PaymentNo] "
            GetSQL_TMS_DriverPayment &= ", [PaymentDate] "
            GetSQL_TMS_DriverPayment &= ", [DriverID] "
            GetSQL_TMS_DriverPayment &= ", [RunsheetID] "
            GetSQL_TMS_DriverPayment &= ", [OperatingDepotID] "
            GetSQL_TMS_DriverPayment &= ", [ReasonID] "
            GetSQL_TMS_DriverPayment &= ", [Amount] "
            GetSQL_TMS_DriverPayment &= ", [Remarks] "
            GetSQL_TMS_DriverPayment &= ", [Active] "
            GetSQL_TMS_DriverPayment &= ", [LastUpdated] "
            GetSQL_TMS_DriverPayment &= " FROM [TMS_DriverPayment] "
            ' The condition is appended straight after the FROM clause, so it must carry its own
            ' leading space and WHERE keyword, such as " WHERE [ID] = 42". An empty string selects
            ' every row.
            GetSQL_TMS_DriverPayment &= sCondition

        Catch ex As Exception
            ' Error Handler
            GetSQL_TMS_DriverPayment = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return GetSQL_TMS_DriverPayment
    End Function ' GetSQL_TMS_DriverPayment

End Class
