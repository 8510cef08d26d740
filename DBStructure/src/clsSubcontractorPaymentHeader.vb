' Maps rows of the SubcontractorPaymentHeader table to and from cls_SubcontractorPaymentHeader
' objects, using shared methods that build SQL text and pass it to typConnection.dbcConnector. The
' GetSQL_ functions only assemble statements. Insert, Update, UpdatePrintedFlag and the
' GetSubcontractorPaymentHeader overloads run them. A read goes from
' GetSQL_SubcontractorPaymentHeader through GetDataSet into Populate_SubcontractorPaymentHeader,
' which reads each column by name. Each method catches exceptions and passes them to
' typConnection.chlHandler.Err_Handler, so callers see False, a blank or partly filled object, or
' fallback SQL text. Values are embedded as literals: decimals in invariant culture, dates and
' text through Date2SQL and Str2SQL, and IDs as plain numbers.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CommonLibrary

''' <summary>
''' Every member is Shared, so the class is used through its name and keeps no state between calls.
''' </summary>
Public Class clsSubcontractorPaymentHeader

    ''' <summary>
    ''' Copies row lRow (default 0) of the first table into a new object. An lRow past the last row
    ''' throws; the catch logs it and still returns the blank object.
    ''' </summary>
    Public Shared Function Populate_SubcontractorPaymentHeader(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_SubcontractorPaymentHeader
        Dim typSubcontractorPaymentHeader As New cls_SubcontractorPaymentHeader
        Try
            '''' Check that the DataSet is not nothing and has at least 1 table inside...
            Dim enmIsEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' DatasetIsEmpty has three outcomes. ErrorOccurred goes to the Else branch and is
            ' logged. True means there is no data, so the object keeps its defaults. False means
            ' there is data, so the row is read.
            If enmIsEmpty <> TrueFalseErrorType.ErrorOccurred Then
                If enmIsEmpty = TrueFalseErrorType.False Then
                    Dim dtrDataRow As DataRow = dtsDataset.Tables(0).Rows(lRow)
                    '''' ID
                    typSubcontractorPaymentHeader.ID = dtrDataRow("ID")
                    '''' PaymentNo
                    typSubcontractorPaymentHeader.PaymentNo = dtrDataRow("PaymentNo").ToString
                    '''' PaymentDate
                    If Not IsDBNull(dtrDataRow("PaymentDate")) Then typSubcontractorPaymentHeader.PaymentDate = CDate(dtrDataRow("PaymentDate"))
                    '''' SubcontractorID
                    typSubcontractorPaymentHeader.SubcontractorID = dtrDataRow("SubcontractorID")

                    '''' HourlyRate
                    typSubcontractorPaymentHeader.HourlyRate = CDec(dtrDataRow("HourlyRate"))

                    '''' Notes
                    typSubcontractorPaymentHeader.Notes = dtrDataRow("Notes").ToString

                    '''' TotalDeliveryHours
                    typSubcontractorPaymentHeader.TotalDeliveryHours = CDec(dtrDataRow("TotalDeliveryHours"))
                    '''' TotalPickupHours
                    typSubcontractorPaymentHeader.TotalPickupHours = CDec(dtrDataRow("TotalPickupHours"))
                    '''' TotalDeliveryCost
                    typSubcontractorPaymentHeader.TotalDeliveryCost = CDec(dtrDataRow("TotalDeliveryCost"))
                    '''' TotalPickupCost
                    typSubcontractorPaymentHeader.TotalPickupCost = CDec(dtrDataRow("TotalPickupCost"))
                    '''' TotalAmount
                    typSubcontractorPaymentHeader.TotalAmount = CDec(dtrDataRow("TotalAmount"))
                    '''' StatusID
                    typSubcontractorPaymentHeader.StatusID = dtrDataRow("StatusID")
                    '''' GLLocationID
                    typSubcontractorPaymentHeader.GLLocationID = dtrDataRow("GLLocationID")
                    '''' CreatedBy
                    typSubcontractorPaymentHeader.CreatedBy = dtrDataRow("CreatedBy")
                    '''' LastUpdatedBy
                    typSubcontractorPaymentHeader.LastUpdatedBy = dtrDataRow("LastUpdatedBy")
                    '''' NetAmount
                    typSubcontractorPaymentHeader.NetAmount = CDec(dtrDataRow("NetAmount"))
                    ' Only PaymentDate, CreatedDate and LastUpdated are checked for DBNull. A
                    ' DBNull in any other converted column makes CDec or the assignment throw. The
                    ' catch then logs it and returns the object filled up to that column.
                    typSubcontractorPaymentHeader.TotalTax = CDec(dtrDataRow("TotalTax"))

                    ''''  CreatedDate
                    If Not IsDBNull(dtrDataRow("CreatedDate")) Then typSubcontractorPaymentHeader.CreatedDate = CDate(dtrDataRow("CreatedDate"))
                    ''''  LastUpdated
                    If Not IsDBNull(dtrDataRow("LastUpdated")) Then typSubcontractorPaymentHeader.LastUpdated = CDate(dtrDataRow("LastUpdated"))
                    '''' Printed
                    typSubcontractorPaymentHeader.Printed = CType(dtrDataRow("Printed"), YesNoType)


                    dtrDataRow = Nothing
                End If
            Else
                ' Nothing was thrown on this path, so the connector's stored exception is logged
                ' instead of a caught one.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' A missing row and a failure before the first column both return an object with default
        ' values, so the return alone does not tell them apart.
        Return typSubcontractorPaymentHeader
    End Function
    ''' <summary>
    ''' Runs the UPDATE from GetSQL_Update_SubcontractorPaymentHeader in its own transaction.
    ''' Returns True only when both the statement and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateSubcontractorPaymentHeader(ByVal typSubcontractorPaymentHeader As cls_SubcontractorPaymentHeader, ByVal typConnection As IConnectionVars) As Boolean
        Dim bUpdateSubcontractorPaymentHeader = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_SubcontractorPaymentHeader(typSubcontractorPaymentHeader, typConnection)

            bUpdateSubcontractorPaymentHeader = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The commit result replaces the execution result, so a failed commit also leads to
            ' the rollback below.
            If bUpdateSubcontractorPaymentHeader Then
                bUpdateSubcontractorPaymentHeader = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Runs after a failed execution or a failed commit. It rolls back, then logs the
            ' connector's last error.
            If Not bUpdateSubcontractorPaymentHeader Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bUpdateSubcontractorPaymentHeader
    End Function
    Public Shared Function InsertSubcontractorPaymentHeader(ByVal typSubcontractorPaymentHeader As cls_SubcontractorPaymentHeader, ByVal typConnection As IConnectionVars) As Boolean
        Dim bInsertSubcontractorPaymentHeader = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_SubcontractorPaymentHeader(typSubcontractorPaymentHeader, typConnection)
            ' ExecSQL's result decides the return value. On False the connector's error is logged
            ' and the method returns False.
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bInsertSubcontractorPaymentHeader = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bInsertSubcontractorPaymentHeader
    End Function
    Public Shared Function GetSQL_Insert_SubcontractorPaymentHeader(ByVal typSubcontractorPaymentHeader As cls_SubcontractorPaymentHeader, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' The spaces on both sides let the variable name be joined into DECLARE, SET and
            ' VALUES without extra separators.
            Dim sPaymentNo As String = " @PaymentNo "

            sSQL &= " DECLARE " & sPaymentNo & " AS VARCHAR(50) "

            ' GenerateNumber's text is wrapped in parentheses so it acts as a scalar expression.
            ' The number is therefore produced when the batch runs on the server, not when this
            ' string is built.
            sSQL &= " SET " & sPaymentNo & " = (" & clsCommonFunctions.GenerateNumber(typConnection, "SUBCONTRACTOR_PAYMENT", "", "", False, "", 0, False) & " ) "

            ' Inside the With block, each leading dot reads a property of
            ' typSubcontractorPaymentHeader.
            With typSubcontractorPaymentHeader
                sSQL &= " INSERT INTO [SubcontractorPaymentHeader] "
                sSQL &= " ( "
                '''' PaymentNo
                sSQL &= "  [PaymentNo] "
                '''' PaymentDate
                sSQL &= ", [PaymentDate] "
                '''' SubcontractorID
                sSQL &= ", [SubcontractorID] "
                '''' HourlyRate
                sSQL &= ", [HourlyRate] "
                '''' Notes
                sSQL &= ", [Notes] "
                '''' TotalDeliveryHours
                sSQL &= ", [TotalDeliveryHours] "
                ''''TotalPickupHours
                sSQL &= ", [TotalPickupHours] "
                ''''TotalDeliveryCost
                sSQL &= ", [TotalDeliveryCost] "
                ''''TotalPickupCost
                sSQL &= ", [TotalPickupCost] "
                ''''TotalAmount
                sSQL &= ", [TotalAmount] "
                ''''StatusID
                sSQL &= ", [StatusID] "
                ''''GLLocationID
                sSQL &= ", [GLLocationID] "
                ''''CreatedBy
                sSQL &= ", [CreatedBy] "
                ''''LastUpdatedBy
                sSQL &= ", [LastUpdatedBy] "
                '''' NetAmount
                sSQL &= ", [NetAmount] "
                '''' TotalTax
                sSQL &= ", [TotalTax] "

                ''''  CreatedDate
                sSQL &= ", [CreatedDate] "
                ''''  LastUpdated
                sSQL &= ", [LastUpdated] "
                '''' Printed
                sSQL &= ", [Printed] "
                sSQL &= " ) "

                ' Decimals are written with InvariantCulture so the separator is always a period.
                ' An HourlyRate of 12.5 stays 12.5 even where the local culture would print 12,5,
                ' which SQL would read as two values and so break the column count.
                sSQL &= " VALUES "
                ' The INSERT matches values to columns by position. These 19 values must keep the
                ' order of the 19 columns listed above.
                sSQL &= " ( "

                ''''PaymentNo
                sSQL &= "  " & sPaymentNo
                '''' PaymentDate
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
                '''' SubcontractorID
                sSQL &= ", " & .SubcontractorID
                '''' HourlyRate
                sSQL &= ", " & .HourlyRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' Notes
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)

                '''' TotalDeliveryHours
                sSQL &= ", " & .TotalDeliveryHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' TotalPickupHours
                sSQL &= ", " & .TotalPickupHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' TotalDeliveryCost
                sSQL &= ", " & .TotalDeliveryCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' TotalPickupCost
                sSQL &= ", " & .TotalPickupCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' TotalAmount
                sSQL &= ", " & .TotalAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' StatusID
                sSQL &= ", " & .StatusID
                '''' GLLocationID
                sSQL &= ", " & .GLLocationID
                '''' CreatedBy
                sSQL &= ", " & .CreatedBy
                '''' LastUpdatedBy
                sSQL &= ", " & .LastUpdatedBy
                '''' NetAmount
                sSQL &= ", " & .NetAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' TotalTax
                sSQL &= ", " & .TotalTax.ToString(System.Globalization.CultureInfo.InvariantCulture)

                '''' CreatedDate
                sSQL &= ", getdate() "
                '''' LastUpdated
                sSQL &= ", getdate() "
                '''' Printed
                sSQL &= ", " & CType(.Printed, Integer)
                ' Printed, appended just above, is written as the integer behind its YesNoType
                ' member. Populate_SubcontractorPaymentHeader casts that integer back to
                ' YesNoType.
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On any exception the half-built text is dropped and replaced by a call to the
            ' LogCriticalError procedure with this method's name. A caller that runs the result
            ' then runs that call instead of a broken statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Sets every editable column of the row with the object's ID. PaymentNo, CreatedBy and
    ''' CreatedDate keep their stored values, and LastUpdated is set by the server.
    ''' </summary>
    Public Shared Function GetSQL_Update_SubcontractorPaymentHeader(ByVal typSubcontractorPaymentHeader As cls_SubcontractorPaymentHeader, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typSubcontractorPaymentHeader
                sSQL = " UPDATE [SubcontractorPaymentHeader] "
                sSQL &= " SET "
                '''' PaymentDate
                sSQL &= "  [PaymentDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
                '''' SubcontractorID
                sSQL &= ", [SubcontractorID] = " & .SubcontractorID
                '''' HourlyRate
                sSQL &= ", [HourlyRate] = " & .HourlyRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' Notes
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)

                '''' TotalDeliveryHours
                sSQL &= ", [TotalDeliveryHours] = " & .TotalDeliveryHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' TotalPickupHours
                sSQL &= ", [TotalPickupHours] = " & .TotalPickupHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' TotalDeliveryCost
                sSQL &= ", [TotalDeliveryCost] = " & .TotalDeliveryCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' TotalPickupCost
                sSQL &= ", [TotalPickupCost] = " & .TotalPickupCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' TotalAmount
                sSQL &= ", [TotalAmount] = " & .TotalAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' StatusID
                sSQL &= ", [StatusID] = " & .StatusID
                '''' GLLocationID
                sSQL &= ", [GLLocationID] = " & .GLLocationID
                '''' NetAmount
                sSQL &= ", [NetAmount] = " & .NetAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' TotalTax
                sSQL &= ", [TotalTax] = " & .TotalTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' LastUpdatedBy
                sSQL &= ", [LastUpdatedBy] = " & .LastUpdatedBy
                '''' LastUpdated
                sSQL &= ", [LastUpdated] = getdate() "
                '''' Printed
                sSQL &= ", [Printed] = " & CType(.Printed, Integer)

                ' The ID is appended without quotes, so an ID of 42 gives WHERE [ID] = 42 and only
                ' rows with that ID change.
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the same statement as GetSQL_Update_SubcontractorPaymentHeader, but PaymentDate and
    ''' Notes are left out of the SET list, so their stored values survive. The other columns are
    ''' the same, listed in a different order.
    ''' </summary>
    Public Shared Function GetSQL_Update_SubcontractorPaymentHeader_NonML(ByVal typSubcontractorPaymentHeader As cls_SubcontractorPaymentHeader, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typSubcontractorPaymentHeader
                sSQL = " UPDATE [SubcontractorPaymentHeader] "
                sSQL &= " SET "
                '''' SubcontractorID
                sSQL &= "  [SubcontractorID] = " & .SubcontractorID
                '''' HourlyRate
                sSQL &= ", [HourlyRate] = " & .HourlyRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' TotalDeliveryHours
                sSQL &= ", [TotalDeliveryHours] = " & .TotalDeliveryHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' TotalPickupHours
                sSQL &= ", [TotalPickupHours] = " & .TotalPickupHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' TotalDeliveryCost
                sSQL &= ", [TotalDeliveryCost] = " & .TotalDeliveryCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' TotalPickupCost
                sSQL &= ", [TotalPickupCost] = " & .TotalPickupCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' TotalAmount
                sSQL &= ", [TotalAmount] = " & .TotalAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' StatusID
                sSQL &= ", [StatusID] = " & .StatusID
                '''' GLLocationID
                sSQL &= ", [GLLocationID] = " & .GLLocationID
                '''' LastUpdatedBy
                sSQL &= ", [LastUpdatedBy] = " & .LastUpdatedBy
                '''' LastUpdated
                sSQL &= ", [LastUpdated] = getdate() "
                '''' NetAmount
                sSQL &= ", [NetAmount] = " & .NetAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' TotalTax
                sSQL &= ", [TotalTax] = " & .TotalTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
                '''' Printed
                sSQL &= ", [Printed] = " & CType(.Printed, Integer)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Only the object's ID selects the row, and no other field is checked. The text is returned
    ''' for the caller to run; nothing is executed here.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SubcontractorPaymentHeader(ByVal typSubcontractorPaymentHeader As cls_SubcontractorPaymentHeader, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [SubcontractorPaymentHeader] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typSubcontractorPaymentHeader.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended as is after the FROM clause. It must start with a space and its own
    ''' keyword, for example " WHERE [ID] = 7" or " ORDER BY [PaymentDate]". An empty string selects
    ''' every row.
    ''' </summary>
    Public Shared Function GetSQL_SubcontractorPaymentHeader(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' These names must match the ones Populate_SubcontractorPaymentHeader reads by name.
            ' Removing one makes that read throw, because a DataRow lookup by a missing column
            ' name raises an exception.
            sSQL = " SELECT "
            '''' ID
            sSQL &= "  [ID] "
            '''' PaymentNo
            sSQL &= ", [PaymentNo] "
            '''' PaymentDate
            sSQL &= ", [PaymentDate] "
            '''' SubcontractorID
            sSQL &= ", [SubcontractorID] "
            '''' HourlyRate
            sSQL &= ", [HourlyRate] "
            '''' Notes
            sSQL &= ", [Notes] "
            '''' TotalDeliveryHours
            sSQL &= ", [TotalDeliveryHours] "
            '''' TotalPickupHours
            sSQL &= ", [TotalPickupHours] "
            '''' TotalDeliveryCost
            sSQL &= ", [TotalDeliveryCost] "
            '''' TotalPickupCost
            sSQL &= ", [TotalPickupCost] "
            '''' TotalAmount
            sSQL &= ", [TotalAmount] "
            '''' StatusID
            sSQL &= ", [StatusID] "
            '''' GLLocationID
            sSQL &= ", [GLLocationID] "
            '''' NetAmount
            sSQL &= ", [NetAmount] "
            '''' TotalTax
            sSQL &= ", [TotalTax] "
            '''' CreatedBy
            sSQL &= ", [CreatedBy] "
            '''' LastUpdatedBy
            sSQL &= ", [LastUpdatedBy] "
            '''' CreatedDate
            sSQL &= ", [CreatedDate] "
            '''' LastUpdated
            sSQL &= ", [LastUpdated] "
            '''' Printed
            sSQL &= ", [Printed] "
            sSQL &= " FROM [SubcontractorPaymentHeader] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Wraps the ID in a WHERE clause, so 42 becomes " WHERE [ID] = 42", and calls the String
    ''' overload. The call binds to that overload because the argument is a String.
    ''' </summary>
    Public Shared Function GetSubcontractorPaymentHeader(ByVal lSubcontractorPaymentHeaderID As Long, ByVal typConnection As IConnectionVars) As cls_SubcontractorPaymentHeader
        Dim typSubcontractorPaymentHeader As New cls_SubcontractorPaymentHeader
        Try
            typSubcontractorPaymentHeader = GetSubcontractorPaymentHeader(" WHERE [ID] = " & lSubcontractorPaymentHeaderID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSubcontractorPaymentHeader
    End Function
    ''' <summary>
    ''' Runs the built SELECT and fills the object from row 0 only. If the clause matches several
    ''' rows the others are ignored, and if it matches none an object with default values is
    ''' returned.
    ''' </summary>
    Public Shared Function GetSubcontractorPaymentHeader(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_SubcontractorPaymentHeader
        Dim typSubcontractorPaymentHeader As New cls_SubcontractorPaymentHeader
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_SubcontractorPaymentHeader(sSearchClause, typConnection)
            typSubcontractorPaymentHeader = Populate_SubcontractorPaymentHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSubcontractorPaymentHeader
    End Function
    ''' <summary>
    ''' Sets Printed to 1 for one payment and leaves LastUpdated and LastUpdatedBy unchanged. The
    ''' result is ExecSQL's, and a False is also logged with the connector's error.
    ''' </summary>
    Shared Function UpdatePrintedFlag(ByVal lPaymentID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = " UPDATE [SubcontractorPaymentHeader] "
            strSQL &= " SET [Printed] = " & 1
            strSQL &= " WHERE [ID] = " & lPaymentID
            bReturn = typConnection.dbcConnector.ExecSQL(strSQL)
            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Marks many payments printed in one statement. For IDs {12, 15, 20} the clause becomes
    ''' "WHERE [ID] IN ( 12, 15, 20 )", and duplicate IDs do no harm. An empty list marks
    ''' nothing and returns True.
    ''' </summary>
    Shared Function UpdatePrintedFlag(ByVal lstPaymentIDs As List(Of Long), ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' Returning before the text is built avoids producing "IN ( )", which is not valid
            ' SQL. A Nothing list throws here; the catch logs it and the method returns False.
            If lstPaymentIDs.Count = 0 Then Return True
            Dim strSQL As String = ""
            strSQL = " UPDATE [SubcontractorPaymentHeader] "
            strSQL &= " SET [Printed] = " & 1
            strSQL &= " WHERE [ID] IN ( "
            ' A comma goes before each ID except the first, so none is left before the closing
            ' parenthesis.
            For i = 0 To lstPaymentIDs.Count - 1
                If i > 0 Then strSQL &= ", "
                strSQL &= lstPaymentIDs(i)
            Next
            strSQL &= " ) "
            bReturn = typConnection.dbcConnector.ExecSQL(strSQL)
            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

End Class
