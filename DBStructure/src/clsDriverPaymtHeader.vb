' Maps rows of the TMS_DriverPaymtHeader table to cls_TMS_DriverPaymtHeader objects and back by
' building T-SQL text and running it through typConnection.dbcConnector. Reads go from
' GetDriverPaymtHeader through GetSQL_DriverPaymtHeader and GetDataSet into
' Populate_DriverPaymtHeader. Writes build a statement with one of the GetSQL_ builders and
' execute it, inside a transaction for UpdateDriverPaymtHeader and directly for the others. Each
' method reports failures through typConnection.chlHandler.Err_Handler and returns a fallback
' value (False, a default object or a LogCriticalError call) instead of throwing, so callers must
' check the result.
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

''' <summary>
''' Holds only shared methods; every call gets its connector and error handler from the
''' IConnectionVars argument, so no state is kept between calls.
''' </summary>
Public Class clsDriverPaymtHeader

    ''' <summary>
    ''' Copies one row of the first table of dtsDataset into a new object, reading columns by name,
    ''' so the SELECT column order does not matter but every name read here must be present in the
    ''' result set.
    ''' </summary>
    Public Shared Function Populate_DriverPaymtHeader(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_DriverPaymtHeader

        Dim typTemp As New cls_TMS_DriverPaymtHeader

        Try
            ' The connector answers with three states: Null when the check itself failed, True for
            ' an empty dataset and False when there is data to read.
            Dim tftDataEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case tftDataEmpty

                ' On Null the connector's stored exception is logged and the untouched default
                ' object is returned.
                Case TrueFalseErrorType.Null
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                ' An empty result is not an error: the caller gets a default object, which is how
                ' a lookup for an ID that does not exist comes back.
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False

                    ' lRow defaults to 0, so callers that pass nothing get the first row even when
                    ' the query matched several; a row index past the end throws and lands in the
                    ' Catch below.
                    Dim drwTemp As DataRow = dtsDataset.Tables(0).Rows(CInt(lRow))

                    ' These columns go through CLng or CDec with no DBNull check, so a NULL in any
                    ' of them throws an InvalidCastException; only the three date columns are
                    ' guarded.
                    typTemp.ID = CLng(drwTemp.Item("ID"))
                    typTemp.PaymentNo = drwTemp.Item("PaymentNo").ToString()

                    ' A NULL PaymentDate leaves the property at whatever default the entity class
                    ' gives it.
                    If Not IsDBNull(drwTemp.Item("PaymentDate")) Then
                        typTemp.PaymentDate = CDate(drwTemp.Item("PaymentDate"))
                    End If

                    typTemp.DriverID = CLng(drwTemp.Item("DriverID"))
                    typTemp.HourlyRate = CDec(drwTemp.Item("HourlyRate"))

                    ' ToString turns a DBNull Notes value into an empty string rather than
                    ' failing.
                    typTemp.Notes = drwTemp.Item("Notes").ToString()
                    typTemp.TotalDeliveryHours = CDec(drwTemp.Item("TotalDeliveryHours"))
                    typTemp.TotalPickupHours = CDec(drwTemp.Item("TotalPickupHours"))
                    typTemp.TotalDeliveryCost = CDec(drwTemp.Item("TotalDeliveryCost"))
                    typTemp.TotalPickupCost = CDec(drwTemp.Item("TotalPickupCost"))
                    typTemp.TotalAmount = CDec(drwTemp.Item("TotalAmount"))
                    typTemp.StatusID = CLng(drwTemp.Item("StatusID"))
                    typTemp.GLLocationID = CLng(drwTemp.Item("GLLocationID"))
                    typTemp.CreatedBy = CLng(drwTemp.Item("CreatedBy"))
                    typTemp.LastUpdatedBy = CLng(drwTemp.Item("LastUpdatedBy"))
                    typTemp.NetAmount = CDec(drwTemp.Item("NetAmount"))
                    typTemp.TotalTax = CDec(drwTemp.Item("TotalTax"))

                    If Not IsDBNull(drwTemp.Item("CreatedDate")) Then
                        typTemp.CreatedDate = CDate(drwTemp.Item("CreatedDate"))
                    End If

                    If Not IsDBNull(drwTemp.Item("LastUpdated")) Then
                        typTemp.LastUpdated = CDate(drwTemp.Item("LastUpdated"))
                    End If

                    ' Printed is stored as an integer and cast back to the enum, mirroring the
                    ' CInt(.Printed) written by the insert and update builders.
                    typTemp.Printed = CType(CInt(drwTemp.Item("Printed")), YesNoType)

                    'Object Cleanup
                    drwTemp = Nothing

            End Select
        Catch ex As Exception
            ' If a conversion throws midway, the fields assigned before it keep their values, so
            ' the returned object can be partly filled.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTemp

    End Function

    ''' <summary>
    ''' Runs the full update statement inside a transaction and returns True only when both the
    ''' execution and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateDriverPaymtHeader(ByVal typDriverPaymtHeader As cls_TMS_DriverPaymtHeader, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            'Update Transaction Save
            Dim sSQL As String = ""

            ' The transaction must be opened before ExecTransaction, which runs its SQL inside it.
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_DriverPaymtHeader(typDriverPaymtHeader, typConnection)

            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            'Commit or Rollback Transaction
            If bResult = True Then
                ' The commit result replaces bResult, so a failed commit is treated like a failed
                ' statement and triggers the rollback below.
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            'Object Cleanup
            If bResult = False Then
                ' Rollback runs before the error is logged, so the handler reports the connector's
                ' last error after the transaction has been undone.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Runs the insert batch without an explicit transaction; the generated payment number and the
    ''' INSERT are sent as one SQL text.
    ''' </summary>
    Public Shared Function InsertDriverPaymtHeader(ByVal typDriverPaymtHeader As cls_TMS_DriverPaymtHeader, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_DriverPaymtHeader(typDriverPaymtHeader, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then

                bResult = True

            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    Public Shared Function GetSQL_Insert_DriverPaymtHeader(ByVal typDriverPaymtHeader As cls_TMS_DriverPaymtHeader, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try

            Dim strPaymentNo As String = " @PaymentNo "

            ' The same strPaymentNo text is reused in the DECLARE, the SET and the VALUES list so
            ' the three references name one variable.
            strSQL += " DECLARE " & strPaymentNo & " AS VARCHAR(50) "
            strSQL += " SET " & strPaymentNo & " = ("
            ' GenerateNumber returns SQL text that is wrapped in parentheses here, so it must
            ' evaluate to a single scalar value.
            strSQL += clsCommonFunctions.GenerateNumber(typConnection, "DRIVER_PAYMT", "", "", False, "", 0, False)
            strSQL += " ) "

            With typDriverPaymtHeader

                strSQL += " INSERT INTO [TMS_DriverPaymtHeader] "
                strSQL += " ( "
                strSQL += "  [PaymentNo] "
                strSQL += ", [PaymentDate] "
                strSQL += ", [DriverID] "
                strSQL += ", [HourlyRate] "
                strSQL += ", [Notes] "
                strSQL += ", [TotalDeliveryHours] "
                strSQL += ", [TotalPickupHours] "
                strSQL += ", [TotalDeliveryCost] "
                strSQL += ", [TotalPickupCost] "
                strSQL += ", [TotalAmount] "
                strSQL += ", [StatusID] "
                strSQL += ", [GLLocationID] "
                strSQL += ", [CreatedBy] "
                strSQL += ", [LastUpdatedBy] "
                strSQL += ", [NetAmount] "
                strSQL += ", [TotalTax] "
                strSQL += ", [CreatedDate] "
                strSQL += ", [LastUpdated] "
                strSQL += ", [Printed] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                ' The first value is the batch variable, not a quoted literal, so the number is
                ' resolved by the server when the batch runs.
                strSQL += "  " & strPaymentNo
                strSQL += ", " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
                strSQL += ", " & .DriverID
                ' Decimals use the invariant culture so the separator is always a dot; under a
                ' culture that writes 12.5 as "12,5" the comma would split one value into two and
                ' break the column count.
                strSQL += ", " & .HourlyRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL += ", " & .TotalDeliveryHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", " & .TotalPickupHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", " & .TotalDeliveryCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", " & .TotalPickupCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", " & .TotalAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", " & .StatusID

                strSQL += ", " & .GLLocationID

                strSQL += ", " & .CreatedBy
                strSQL += ", " & .LastUpdatedBy

                strSQL += ", " & .NetAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", " & .TotalTax.ToString(System.Globalization.CultureInfo.InvariantCulture)

                ' CreatedDate and LastUpdated both take the database server's clock, so any dates
                ' set on the object for these two columns are ignored.
                strSQL += ", getdate() "
                strSQL += ", getdate() "
                ' CInt writes the enum's numeric value, which Populate_DriverPaymtHeader reads
                ' back with CType.
                strSQL += ", " & CInt(.Printed)
                strSQL += " ) "

            End With

        Catch ex As Exception
            ' On failure the method returns a call to the LogCriticalError procedure carrying this
            ' method's name, so a caller that executes the result records the error instead of
            ' running partial SQL.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE keyed on ID that rewrites every editable column; PaymentNo, CreatedBy and
    ''' CreatedDate are left out, so they keep the values set at insert time.
    ''' </summary>
    Public Shared Function GetSQL_Update_DriverPaymtHeader(ByVal typDriverPaymtHeader As cls_TMS_DriverPaymtHeader, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typDriverPaymtHeader

                strSQL = " UPDATE [TMS_DriverPaymtHeader] "
                strSQL += " SET "
                strSQL += "  [PaymentDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
                strSQL += ", [DriverID] = " & .DriverID
                strSQL += ", [HourlyRate] = " & .HourlyRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL += ", [TotalDeliveryHours] = " & .TotalDeliveryHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [TotalPickupHours] = " & .TotalPickupHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [TotalDeliveryCost] = " & .TotalDeliveryCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [TotalPickupCost] = " & .TotalPickupCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [TotalAmount] = " & .TotalAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [StatusID] = " & .StatusID
                strSQL += ", [GLLocationID] = " & .GLLocationID
                strSQL += ", [NetAmount] = " & .NetAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [TotalTax] = " & .TotalTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [LastUpdatedBy] = " & .LastUpdatedBy
                ' LastUpdated is stamped with getdate() on the server, not taken from the object.
                strSQL += ", [LastUpdated] = " & "getdate() "
                strSQL += ", [Printed] = " & CInt(.Printed)
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                ' The key comes from the object's ID, so an object that was never loaded or
                ' inserted (ID still at its default) updates only rows with that default ID.
                strSQL += CStr(.ID)

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Same UPDATE as GetSQL_Update_DriverPaymtHeader except that PaymentDate and Notes are not in
    ''' the SET list, so those two columns keep their stored values.
    ''' </summary>
    Public Shared Function GetSQL_Update_DriverPaymtHeader_NonML(ByVal typDriverPaymtHeader As cls_TMS_DriverPaymtHeader, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typDriverPaymtHeader

                strSQL = " UPDATE [TMS_DriverPaymtHeader] "
                strSQL += " SET "
                strSQL += "  [DriverID] = " & .DriverID
                strSQL += ", [HourlyRate] = " & .HourlyRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [TotalDeliveryHours] = " & .TotalDeliveryHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [TotalPickupHours] = " & .TotalPickupHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [TotalDeliveryCost] = " & .TotalDeliveryCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [TotalPickupCost] = " & .TotalPickupCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [TotalAmount] = " & .TotalAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [StatusID] = " & .StatusID
                strSQL += ", [GLLocationID] = " & .GLLocationID
                strSQL += ", [LastUpdatedBy] = " & .LastUpdatedBy
                strSQL += ", [LastUpdated] = " & "getdate() "
                strSQL += ", [NetAmount] = " & .NetAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [TotalTax] = " & .TotalTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [Printed] = " & CInt(.Printed)
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL += CStr(.ID)

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds a single-row DELETE by ID; T-SQL accepts the table name without FROM.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DriverPaymtHeader(ByVal typDriverPaymtHeader As cls_TMS_DriverPaymtHeader, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try

            strSQL = " DELETE [TMS_DriverPaymtHeader] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & typDriverPaymtHeader.ID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Returns the SELECT of every column the populate method reads, with sCondition appended
    ''' verbatim after the FROM clause.
    ''' </summary>
    Public Shared Function GetSQL_DriverPaymtHeader(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL += "  [ID] "
            strSQL += ", [PaymentNo] "
            strSQL += ", [PaymentDate] "
            strSQL += ", [DriverID] "
            strSQL += ", [HourlyRate] "
            strSQL += ", [Notes] "
            strSQL += ", [TotalDeliveryHours] "
            strSQL += ", [TotalPickupHours] "
            strSQL += ", [TotalDeliveryCost] "
            strSQL += ", [TotalPickupCost] "
            strSQL += ", [TotalAmount] "
            strSQL += ", [StatusID] "
            strSQL += ", [GLLocationID] "
            strSQL += ", [NetAmount] "
            strSQL += ", [TotalTax] "
            strSQL += ", [CreatedBy] "
            strSQL += ", [LastUpdatedBy] "
            strSQL += ", [CreatedDate] "
            strSQL += ", [LastUpdated] "
            strSQL += ", [Printed] "
            strSQL += " FROM [TMS_DriverPaymtHeader] "
            ' The caller supplies its own keyword, such as " WHERE [ID] = 5"; an empty condition
            ' selects every row, of which the populate step keeps only the first.
            strSQL += sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Lookup by primary key: a Long argument selects this overload, which turns the ID into a
    ''' WHERE clause and calls the String overload.
    ''' </summary>
    Public Shared Function GetDriverPaymtHeader(ByVal lDriverPaymtHeaderID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_DriverPaymtHeader

        Dim typTemp As New cls_TMS_DriverPaymtHeader

        Try

            ' For ID 42 the clause becomes " WHERE [ID] = 42", giving "... FROM
            ' [TMS_DriverPaymtHeader]  WHERE [ID] = 42".
            typTemp = GetDriverPaymtHeader(" WHERE [ID] = " & lDriverPaymtHeaderID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTemp

    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and maps row 0 of the result; no match gives a default
    ''' object, not Nothing.
    ''' </summary>
    Public Shared Function GetDriverPaymtHeader(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_DriverPaymtHeader

        Dim typTemp As New cls_TMS_DriverPaymtHeader

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_DriverPaymtHeader(sSearchClause, typConnection)

            typTemp = Populate_DriverPaymtHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTemp

    End Function

    ''' <summary>
    ''' Marks one payment as printed with a direct UPDATE, outside any transaction.
    ''' </summary>
    Public Shared Function UpdatePrintedFlag(lPaymentID As Long, typConnection As IConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = " UPDATE [TMS_DriverPaymtHeader] "
            ' Concatenating the enum writes its numeric value, matching the CInt(.Printed) form
            ' used by the other builders.
            sSQL &= " SET [Printed] = " & YesNoType.Yes
            sSQL &= " WHERE [ID] = " & lPaymentID

            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bResult Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


        Return bResult

    End Function

    ''' <summary>
    ''' Marks several payments as printed in one UPDATE using an IN list built from the IDs.
    ''' </summary>
    Public Shared Function UpdatePrintedFlag(lstPaymentIDs As List(Of Long), typConnection As IConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = " UPDATE [TMS_DriverPaymtHeader] "
            sSQL &= " SET [Printed] = " & YesNoType.Yes

            ' An empty list returns True without touching the database, because "IN ( )" with no
            ' values is not valid SQL; a Nothing list throws here and returns False through the
            ' Catch.
            If lstPaymentIDs.Count = 0 Then
                Return True
            End If

            sSQL &= " WHERE [ID] IN ( "

            ' The comma is added before every ID except the first, so the list 4, 9, 15 gives "
            ' WHERE [ID] IN ( 4, 9, 15 ) ".
            For iIterator As Integer = 0 To lstPaymentIDs.Count - 1
                If iIterator > 0 Then
                    sSQL &= ", "
                End If
                sSQL &= lstPaymentIDs(iIterator)
            Next

            sSQL &= " ) "

            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bResult Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


        Return bResult

    End Function

End Class
