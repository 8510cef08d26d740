' Maps rows of the FMS_InvoiceHeader table to cls_FMS_InvoiceHeader objects and builds the SQL
' text that selects, inserts, updates and deletes those rows. A read goes from
' GetSQL_FMS_InvoiceHeader to the connector's GetDataSet and then to the
' Populate_FMS_InvoiceHeader overloads; single-record reads also look up the linked credit note's
' invoice number. Most writes are returned as SQL strings for the caller to run, while
' UpdateFMS_InvoiceHeader and InsertFMS_InvoiceHeader run their statement at once and report
' success as a Boolean. The column lists in the select, insert and populate code must stay in
' step, and GetSQL_TableFields is shared by the select and the insert. Errors go to the
' connection's handler instead of being thrown, and the SQL builders then return a
' LogCriticalError call in place of their statement.
Imports System.Reflection
Imports System.Globalization
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports AdvancedTextBox

Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

''' <summary>
''' Holds no per-invoice state: every data method is Shared and takes the connection it works
''' through. The one instance method, GetDetails, exists to satisfy iGetDetails so the class can
''' serve as a lookup provider by ID or invoice number.
''' </summary>
Public Class clsInvoiceHeader
    Implements iGetDetails, IDisposable

    ''' <summary>
    ''' Set by Dispose and never read in this class; the class holds no connection or other resource
    ''' of its own.
    ''' </summary>
    Private disposedValue As Boolean = False

    ''' <summary>
    ''' Picks the row at index lRow (default 0, the first row) of the first table and hands it to
    ''' the DataRow overload. If the dataset has no rows, the Select falls through and the blank
    ''' header created above is returned. If the emptiness check reports an error, the error goes to
    ''' the handler and the blank header is returned, so callers cannot tell "not found" from
    ''' "failed" by the result alone.
    ''' </summary>
    Public Shared Function Populate_FMS_InvoiceHeader(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_InvoiceHeader
        Dim typFMS_InvoiceHeader As New cls_FMS_InvoiceHeader
        Try
            ' DatasetIsEmpty returns a three-state value. False means there are rows, True means
            ' there are none, and Error means the check itself failed. Only the False case reads a
            ' row.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.[Error]
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.[False]
                    ' lRow is not range-checked against the row count. An index past the end
                    ' throws, the Catch below logs it, and the blank header is returned.
                    Return Populate_FMS_InvoiceHeader(dtsDataset.Tables(0).Rows(lRow), typConnection)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_InvoiceHeader
    End Function

    ''' <summary>
    ''' Copies each column of the row into a new header object. Text columns use ToString, so a
    ''' DBNull becomes an empty string. Numeric and YesNoType columns use CLng, CDec, CDbl or CType,
    ''' which throw on DBNull. The Catch then logs the error and returns the object filled only up
    ''' to the failing column. The row must contain every column named here, which
    ''' GetSQL_FMS_InvoiceHeader selects.
    ''' </summary>
    Public Shared Function Populate_FMS_InvoiceHeader(ByVal rowInvoice As DataRow, ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceHeader
        Dim typFMS_InvoiceHeader As New cls_FMS_InvoiceHeader
        Try
            With rowInvoice
                typFMS_InvoiceHeader.ID = CLng(.Item("ID"))
                typFMS_InvoiceHeader.InvoiceRunID = CLng(.Item("InvoiceRunID"))
                typFMS_InvoiceHeader.InvoiceNo = .Item("InvoiceNo").ToString
                typFMS_InvoiceHeader.Type_InvCred = CLng(.Item("Type_InvCred"))
                typFMS_InvoiceHeader.CreditNotesInvoiceID = CLng(.Item("CreditNotesInvoiceID"))
                typFMS_InvoiceHeader.CustID = CLng(.Item("CustID"))
                typFMS_InvoiceHeader.CustCode = .Item("CustCode").ToString
                typFMS_InvoiceHeader.CustName = .Item("CustName").ToString
                typFMS_InvoiceHeader.CustContact = .Item("CustContact").ToString
                typFMS_InvoiceHeader.CustAddrID = CLng(.Item("CustAddrID"))
                typFMS_InvoiceHeader.SenderID = CLng(.Item("SenderID"))
                typFMS_InvoiceHeader.SenderAddrID = CLng(.Item("SenderAddrID"))
                typFMS_InvoiceHeader.SenderCode = .Item("SenderCode").ToString
                typFMS_InvoiceHeader.ReceiverID = CLng(.Item("ReceiverID"))
                typFMS_InvoiceHeader.ReceiverAddrID = CLng(.Item("ReceiverAddrID"))
                typFMS_InvoiceHeader.ReceiverCode = .Item("ReceiverCode").ToString
                typFMS_InvoiceHeader.TotalAmount = CDec(.Item("TotalAmount"))
                typFMS_InvoiceHeader.TotalTax = CDec(.Item("TotalTax"))
                typFMS_InvoiceHeader.SubTotal = CDec(.Item("SubTotal"))
                typFMS_InvoiceHeader.TotalExtras = CDec(.Item("TotalExtras"))
                ' The stored integer is cast straight to the YesNoType enum. A value outside the
                ' enum's members is kept as it is and is not rejected.
                typFMS_InvoiceHeader.ConsolidateInv = CType(.Item("ConsolidateInv"), YesNoType)
                typFMS_InvoiceHeader.PrintingLayoutID = CLng(.Item("PrintingLayoutID"))
                typFMS_InvoiceHeader.Notes = .Item("Notes").ToString
                typFMS_InvoiceHeader.LanguageID = CLng(.Item("LanguageID"))
                typFMS_InvoiceHeader.InvoiceUpdated = CType(.Item("InvoiceUpdated"), YesNoType)
                typFMS_InvoiceHeader.IsDistributed = CType(.Item("IsDistributed"), YesNoType)
                typFMS_InvoiceHeader.StatusID = CLng(.Item("StatusID"))
                typFMS_InvoiceHeader.TextField1 = .Item("TextField1").ToString
                typFMS_InvoiceHeader.TextField2 = .Item("TextField2").ToString
                typFMS_InvoiceHeader.TextField3 = .Item("TextField3").ToString
                typFMS_InvoiceHeader.TextField4 = .Item("TextField4").ToString
                typFMS_InvoiceHeader.TextField5 = .Item("TextField5").ToString
                typFMS_InvoiceHeader.TextField6 = .Item("TextField6").ToString
                typFMS_InvoiceHeader.TextField7 = .Item("TextField7").ToString
                typFMS_InvoiceHeader.TextField8 = .Item("TextField8").ToString
                typFMS_InvoiceHeader.TextField9 = .Item("TextField9").ToString
                typFMS_InvoiceHeader.TextField10 = .Item("TextField10").ToString
                typFMS_InvoiceHeader.TextField11 = .Item("TextField11").ToString
                typFMS_InvoiceHeader.TextField12 = .Item("TextField12").ToString
                typFMS_InvoiceHeader.TextField13 = .Item("TextField13").ToString
                typFMS_InvoiceHeader.TextField14 = .Item("TextField14").ToString
                typFMS_InvoiceHeader.TextField15 = .Item("TextField15").ToString
                typFMS_InvoiceHeader.NumField1 = CDbl(.Item("NumField1"))
                typFMS_InvoiceHeader.NumField2 = CDbl(.Item("NumField2"))
                typFMS_InvoiceHeader.NumField3 = CDbl(.Item("NumField3"))
                typFMS_InvoiceHeader.NumField4 = CDbl(.Item("NumField4"))
                typFMS_InvoiceHeader.NumField5 = CDbl(.Item("NumField5"))
                typFMS_InvoiceHeader.NumField6 = CDbl(.Item("NumField6"))
                typFMS_InvoiceHeader.NumField7 = CDbl(.Item("NumField7"))
                typFMS_InvoiceHeader.NumField8 = CDbl(.Item("NumField8"))
                typFMS_InvoiceHeader.NumField9 = CDbl(.Item("NumField9"))
                typFMS_InvoiceHeader.NumField10 = CDbl(.Item("NumField10"))
                typFMS_InvoiceHeader.FlagField1 = CType(.Item("FlagField1"), YesNoType)
                typFMS_InvoiceHeader.FlagField2 = CType(.Item("FlagField2"), YesNoType)
                typFMS_InvoiceHeader.FlagField3 = CType(.Item("FlagField3"), YesNoType)
                ' Date columns are the only ones checked for DBNull. A null leaves the property at
                ' whatever value the new object starts with, and the builders later write that
                ' value back through Date2SQL.
                If Not IsDBNull(.Item("DateField1")) Then
                    typFMS_InvoiceHeader.DateField1 = CDate(.Item("DateField1"))
                End If
                If Not IsDBNull(.Item("DateField2")) Then
                    typFMS_InvoiceHeader.DateField2 = CDate(.Item("DateField2"))
                End If
                If Not IsDBNull(.Item("DateField3")) Then
                    typFMS_InvoiceHeader.DateField3 = CDate(.Item("DateField3"))
                End If
                typFMS_InvoiceHeader.InvoicePrintedFlag = CType(.Item("InvoicePrintedFlag"), YesNoType)
                typFMS_InvoiceHeader.GLPeriodID = CLng(.Item("GLPeriodID"))
                typFMS_InvoiceHeader.TaxReported = CDec(.Item("TaxReported"))
                typFMS_InvoiceHeader.InvoiceMinimum = CDec(.Item("InvoiceMinimum"))
                typFMS_InvoiceHeader.CancelledUserID = CLng(.Item("CancelledUserID"))
                If Not IsDBNull(.Item("CancelledDate")) Then
                    typFMS_InvoiceHeader.CancelledDate = CDate(.Item("CancelledDate"))
                End If
                ' WasExported is read here, although the insert builder does not write this column
                ' and the full update leaves it unchanged. It changes only through
                ' GetSQL_UpdateWasExportedFlag.
                typFMS_InvoiceHeader.WasExported = CType(.Item("WasExported"), YesNoType)
                typFMS_InvoiceHeader.CancelReasonID = CLng(.Item("CancelReasonID"))
                typFMS_InvoiceHeader.ReplacementDetailID = CLng(.Item("ReplacementDetailID"))
                typFMS_InvoiceHeader.CurrencyID = CLng(.Item("CurrencyID"))
                typFMS_InvoiceHeader.ExchangeRate = CDbl(.Item("ExchangeRate"))
                If Not IsDBNull(.Item("ScheduledStartDate")) Then
                    typFMS_InvoiceHeader.ScheduledStartDate = CDate(.Item("ScheduledStartDate"))
                End If
                typFMS_InvoiceHeader.IntervalID = CLng(.Item("IntervalID"))
                typFMS_InvoiceHeader.TemplateID = CLng(.Item("TemplateID"))
            End With
            ' The lines and distributions collections are reset to empty arrays and are not loaded
            ' from the database here. This step is reached only when every column above converted
            ' without an exception.
            typFMS_InvoiceHeader.InvoiceLines = New cls_FMS_InvoiceLines() {}
            typFMS_InvoiceHeader.InvoiceDistributions = New cls_FMS_InvoiceDistribution() {}
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_InvoiceHeader
    End Function

    ''' <summary>
    ''' Fills the helper field _CreditNotesInvoiceCode with the invoice number of the header named
    ''' by CreditNotesInvoiceID. A zero ID means there is no link, and the method leaves the object
    ''' unchanged.
    ''' </summary>
    Public Shared Sub PopulateCreditNoteInvoice(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typConnection As IConnectionVars)
        Try
            If typInvoice.CreditNotesInvoiceID = 0 Then
                Exit Sub
            End If
            ' The linked header is loaded through GetFMS_InvoiceHeader, which in turn calls this
            ' method for the linked header's own CreditNotesInvoiceID. A second query runs only
            ' when that ID is also non-zero.
            Dim typCreditNoteInvoice As cls_FMS_InvoiceHeader = GetFMS_InvoiceHeader(typInvoice.CreditNotesInvoiceID, typConnection)
            typInvoice._CreditNotesInvoiceCode = typCreditNoteInvoice.InvoiceNo
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the full UPDATE statement from the object and runs it through the connector's
    ''' ExecSQL. It returns True only when ExecSQL reports success; otherwise the connector's last
    ''' exception goes to the handler and the result is False.
    ''' </summary>
    Public Shared Function UpdateFMS_InvoiceHeader(ByVal typFMS_InvoiceHeader As cls_FMS_InvoiceHeader, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            ' If the builder fails, it returns an EXEC LogCriticalError statement. That statement
            ' is what ExecSQL then runs, and its outcome decides the return value.
            sSQL = GetSQL_Update_FMS_InvoiceHeader(typFMS_InvoiceHeader, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bReturnValue = True
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Runs a single INSERT for the header. It passes an empty invoice-number expression and a
    ''' status of -1, so the row takes the object's own InvoiceNo, quoted through Str2SQL, and the
    ''' Open status ID.
    ''' </summary>
    Public Shared Function InsertFMS_InvoiceHeader(ByVal typFMS_InvoiceHeader As cls_FMS_InvoiceHeader, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FMS_InvoiceHeader(typFMS_InvoiceHeader, typConnection, "", -1)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bReturnValue = True
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Lookup for iGetDetails. Depending on eSearch it selects by ID or by exact InvoiceNo and, on
    ''' a single match, writes ID, InvoiceNo and CustName back through the ByRef arguments. sSearch1
    ''' and sSearch2 are not used. The query goes through the handler's DatabaseObject, since this
    ''' method has no IConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            sSQL &= " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [InvoiceNo] "
            sSQL &= ", [CustName] "
            sSQL &= " FROM "
            sSQL &= " [FMS_InvoiceHeader] "
            Dim dtsDataset As DataSet
            Select Case eSearch
                Case eSearchField.ByID
                    ' lID is a Long, so it is joined as plain digits. For example, lID = 15 gives
                    ' " WHERE ID = 15".
                    sSQL &= " WHERE ID = " & lID
                Case eSearchField.ByCode
                    ' The code is quoted by the database object's Str2SQL before it is joined,
                    ' unlike the number in the ByID branch.
                    sSQL &= " WHERE InvoiceNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                Case eSearchField.ByDescription
                    ' Description search is mapped to ID = -1, so it returns no row and GetDetails
                    ' returns False. An eSearch value outside these three cases adds no WHERE
                    ' clause and queries the whole table.
                    sSQL &= " WHERE ID = -1 "
            End Select
            dtsDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.[Error]
                    chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.[True]
                    Return False
                Case TrueFalseErrorType.[False]
                    ' More than one match counts as a failed lookup, so the ByRef arguments stay
                    ' as they were. This can happen with duplicate invoice numbers or a query with
                    ' no WHERE clause.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    ' CStr throws on a DBNull InvoiceNo. The Catch then logs the error and the
                    ' method returns False. The ByRef arguments are unchanged, because sCode is
                    ' the first one written.
                    sCode = CStr(dtsDataset.Tables(0).Rows(0).Item("InvoiceNo"))
                    sDescription = dtsDataset.Tables(0).Rows(0).Item("CustName").ToString
                    lID = CLng(dtsDataset.Tables(0).Rows(0).Item("ID"))
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns an INSERT with 70 columns. The first 20 are listed here and the other 50 come from
    ''' GetSQL_TableFields, and the VALUES list must follow exactly that order. ID and WasExported
    ''' are not among the columns. sSQLInvNo, when not empty, replaces the quoted InvoiceNo. A
    ''' positive lStatusID replaces the Open status.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_InvoiceHeader(ByVal typFMS_InvoiceHeader As cls_FMS_InvoiceHeader, ByVal typConnection As IConnectionVars, Optional ByVal sSQLInvNo As String = "", Optional ByVal lStatusID As Long = -1) As String
        Dim sSQL As String = ""
        Try
            With typFMS_InvoiceHeader
                sSQL = " INSERT INTO [FMS_InvoiceHeader] "
                sSQL &= " ( "
                sSQL &= "  [InvoiceNo] " & vbCrLf
                sSQL &= ", [DateField1] " & vbCrLf
                sSQL &= ", [DateField2] " & vbCrLf
                sSQL &= ", [DateField3] " & vbCrLf
                sSQL &= ", [InvoiceUpdated] " & vbCrLf
                sSQL &= ", [InvoicePrintedFlag]  " & vbCrLf
                sSQL &= ", [IsDistributed] " & vbCrLf
                sSQL &= ", [StatusID] " & vbCrLf
                sSQL &= ", [GLPeriodID] " & vbCrLf
                sSQL &= ", [TaxReported] " & vbCrLf
                sSQL &= ", [InvoiceMinimum] " & vbCrLf
                sSQL &= ", [CancelledUserID] " & vbCrLf
                sSQL &= ", [CancelledDate] " & vbCrLf
                sSQL &= ", [CancelReasonID] " & vbCrLf
                sSQL &= ", [ReplacementDetailID] " & vbCrLf
                sSQL &= ", [CurrencyID] " & vbCrLf
                sSQL &= ", [ExchangeRate] " & vbCrLf
                sSQL &= ", [ScheduledStartDate] " & vbCrLf
                sSQL &= ", [IntervalID] " & vbCrLf
                sSQL &= ", [TemplateID] " & vbCrLf
                ' GetSQL_TableFields starts without a leading comma, so the separator is added
                ' here before its column list.
                sSQL &= ", " & vbCrLf
                sSQL &= GetSQL_TableFields(typConnection)
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' sSQLInvNo is joined as-is, without Str2SQL, so it must already be a complete SQL
                ' expression or a quoted literal.
                If sSQLInvNo <> "" Then
                    sSQL &= "  " & sSQLInvNo
                Else
                    sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
                End If
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateField1)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateField2)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateField3)
                ' CInt on a YesNoType gives the enum's underlying integer. That integer is what
                ' the flag columns store and what Populate casts back.
                sSQL &= ", " & CInt(.InvoiceUpdated)
                sSQL &= ", " & CInt(.InvoicePrintedFlag)
                sSQL &= ", " & CInt(.IsDistributed)
                ' Status IDs are looked up through clsInvoiceStatus, not hard-coded. A caller's
                ' lStatusID of 0 or any negative value, including the default -1, falls back to
                ' the Open status ID.
                If lStatusID > 0 Then
                    sSQL &= ", " & lStatusID
                Else
                    sSQL &= ", " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Open, typConnection)
                End If
                sSQL &= ", " & .GLPeriodID
                ' Decimal and Double values are joined using the invariant culture's formatting,
                ' so 12.5 is always written with a dot; "12,5" would be read as two values and
                ' break the column count.
                sSQL &= ", " & .TaxReported.ToString(CultureInfo.InvariantCulture)
                ' Each remaining numeric value uses the same invariant formatting as TaxReported
                ' above. Long IDs need no culture handling, because they are written as plain
                ' digits.
                sSQL &= ", " & .InvoiceMinimum.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .CancelledUserID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.CancelledDate)
                sSQL &= ", " & .CancelReasonID
                sSQL &= ", " & .ReplacementDetailID
                sSQL &= ", " & .CurrencyID
                sSQL &= ", " & .ExchangeRate.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ScheduledStartDate)
                sSQL &= ", " & .IntervalID
                sSQL &= ", " & .TemplateID
                ' From here the values follow GetSQL_TableFields in order, from InvoiceRunID to
                ' FlagField3. Adding a column there means adding its value at the same position
                ' here.
                sSQL &= ", " & .InvoiceRunID
                sSQL &= ", " & .Type_InvCred
                sSQL &= ", " & .CreditNotesInvoiceID
                sSQL &= ", " & .CustID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CustCode)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CustName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CustContact)
                sSQL &= ", " & .CustAddrID
                sSQL &= ", " & .SenderID
                sSQL &= ", " & .SenderAddrID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SenderCode)
                sSQL &= ", " & .ReceiverID
                sSQL &= ", " & .ReceiverAddrID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiverCode)
                sSQL &= ", " & .TotalAmount.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .TotalTax.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .SubTotal.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .TotalExtras.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & CInt(.ConsolidateInv)
                sSQL &= ", " & .PrintingLayoutID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & .LanguageID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField1)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField2)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField3)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField4)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField5)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField6)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField7)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField8)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField9)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField10)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField11)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField12)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField13)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField14)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField15)
                sSQL &= ", " & .NumField1.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .NumField2.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .NumField3.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .NumField4.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .NumField5.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .NumField6.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .NumField7.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .NumField8.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .NumField9.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .NumField10.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & CInt(.FlagField1)
                sSQL &= ", " & CInt(.FlagField2)
                sSQL &= ", " & CInt(.FlagField3)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' The statement is replaced by a call that logs the failing method's name, so a caller
            ' who runs the returned text without checking it executes only the logging call.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns an UPDATE that sets InvoiceUpdated, the matching status and the GL period for one
    ''' invoice. Yes maps to the Updated status and anything else to Open. For example, ID 42 with
    ''' period 7 ends in "[GLPeriodID] = 7 WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_UpdateInvoiceUpdatedFlag(ByVal lInvoiceID As Long, ByVal ynValue As YesNoType, ByVal lGLPeriodID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE [FMS_InvoiceHeader] "
            sSQL &= " SET "
            sSQL &= " [InvoiceUpdated] = " & CInt(ynValue) & " "
            If ynValue = YesNoType.Yes Then
                sSQL &= " , [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Updated, typConnection) & " "
            Else
                sSQL &= " , [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Open, typConnection) & " "
            End If
            ' The GL period is written whether the flag is being set or cleared, so callers
            ' clearing the flag must still pass the period value to store.
            sSQL &= " , [GLPeriodID] = " & lGLPeriodID
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & lInvoiceID & " " & vbCrLf
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns an UPDATE that sets IsDistributed and the status. Yes gives Distributed and No gives
    ''' Updated, so clearing this flag steps the invoice back one stage instead of to Open.
    ''' </summary>
    Public Shared Function GetSQL_UpdateInvoiceDistributedFlag(ByVal lInvoiceID As Long, ByVal ynValue As YesNoType, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE [FMS_InvoiceHeader] "
            sSQL &= " SET "
            sSQL &= " [IsDistributed] = " & CInt(ynValue) & " "
            If ynValue = YesNoType.Yes Then
                sSQL &= " ,[StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Distributed, typConnection) & " "
            Else
                sSQL &= " ,[StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Updated, typConnection) & " "
            End If
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & lInvoiceID & " " & vbCrLf
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns an UPDATE that changes only InvoicePrintedFlag for one invoice. The status column is
    ''' left unchanged.
    ''' </summary>
    Public Shared Function GetSQL_UpdatePrintedFlag(ByVal lInvoiceID As Long, ByVal ynPrinted As YesNoType, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE FMS_InvoiceHeader "
            sSQL &= " SET InvoicePrintedFlag = " & CInt(ynPrinted)
            sSQL &= " WHERE ID = " & lInvoiceID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns an UPDATE of the WasExported column for one invoice. It sets no status and checks no
    ''' other flag.
    ''' </summary>
    Public Shared Function GetSQL_UpdateWasExportedFlag(ByVal lInvoiceID As Long, ByVal ynWasExported As YesNoType, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE FMS_InvoiceHeader "
            sSQL &= " SET WasExported = " & CInt(ynWasExported)
            sSQL &= " WHERE ID = " & lInvoiceID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Same as the single-ID overload but for a set of IDs. String.Join gives, for example,
    ''' "3,8,15" inside IN (...). The array needs at least one element, because with none the
    ''' parentheses are empty.
    ''' </summary>
    Public Shared Function GetSQL_UpdateWasExportedFlag(ByVal lInvoiceIDs() As Long, ByVal ynWasExported As YesNoType, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE FMS_InvoiceHeader "
            sSQL &= " SET WasExported = " & CInt(ynWasExported)
            sSQL &= " WHERE ID IN (" & String.Join(Of Long)(",", lInvoiceIDs) & ")"
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Unlike the WasExported builders, this one stores the value in FlagField3 and leaves
    ''' WasExported unchanged.
    ''' </summary>
    Public Shared Function GetSQL_UpdateExportedFlag(ByVal lInvoiceID As Long, ByVal ynExported As YesNoType, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE FMS_InvoiceHeader "
            sSQL &= " SET FlagField3 = " & CInt(ynExported)
            sSQL &= " WHERE ID = " & lInvoiceID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns an UPDATE that writes every column the object carries except ID, InvoiceRunID and
    ''' WasExported, with the row matched by the object's ID. The insert and read code handle these
    ''' same columns, so a new column must be added in all three places.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_InvoiceHeader(ByVal typFMS_InvoiceHeader As cls_FMS_InvoiceHeader, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_InvoiceHeader
                sSQL = " UPDATE [FMS_InvoiceHeader] "
                sSQL &= " SET "
                sSQL &= "  [InvoiceNo] = " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
                sSQL &= ", [Type_InvCred] = " & .Type_InvCred
                sSQL &= ", [CreditNotesInvoiceID] = " & .CreditNotesInvoiceID
                sSQL &= ", [CustID] = " & .CustID
                sSQL &= ", [CustCode] = " & typConnection.dbcConnector.Str2SQL(.CustCode)
                sSQL &= ", [CustName] = " & typConnection.dbcConnector.Str2SQL(.CustName)
                sSQL &= ", [CustContact] = " & typConnection.dbcConnector.Str2SQL(.CustContact)
                sSQL &= ", [CustAddrID] = " & .CustAddrID
                sSQL &= ", [SenderID] = " & .SenderID
                sSQL &= ", [SenderAddrID] = " & .SenderAddrID
                sSQL &= ", [SenderCode] = " & typConnection.dbcConnector.Str2SQL(.SenderCode)
                sSQL &= ", [ReceiverID] = " & .ReceiverID
                sSQL &= ", [ReceiverAddrID] = " & .ReceiverAddrID
                sSQL &= ", [ReceiverCode] = " & typConnection.dbcConnector.Str2SQL(.ReceiverCode)
                sSQL &= ", [TotalAmount] = " & .TotalAmount.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [TotalTax] = " & .TotalTax.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [SubTotal] = " & .SubTotal.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [TotalExtras] = " & .TotalExtras.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [ConsolidateInv] = " & CInt(.ConsolidateInv)
                sSQL &= ", [PrintingLayoutID] = " & .PrintingLayoutID
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [LanguageID] = " & .LanguageID
                sSQL &= ", [InvoiceUpdated] = " & CInt(.InvoiceUpdated)
                sSQL &= ", [IsDistributed] = " & CInt(.IsDistributed)
                ' StatusID is always reset to the Open status ID, whatever the object's StatusID
                ' holds. An invoice moved to Updated or Distributed goes back to Open when saved
                ' through this builder.
                sSQL &= ", [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Open, typConnection)
                sSQL &= ", [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1)
                sSQL &= ", [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2)
                sSQL &= ", [TextField3] = " & typConnection.dbcConnector.Str2SQL(.TextField3)
                sSQL &= ", [TextField4] = " & typConnection.dbcConnector.Str2SQL(.TextField4)
                sSQL &= ", [TextField5] = " & typConnection.dbcConnector.Str2SQL(.TextField5)
                sSQL &= ", [TextField6] = " & typConnection.dbcConnector.Str2SQL(.TextField6)
                sSQL &= ", [TextField7] = " & typConnection.dbcConnector.Str2SQL(.TextField7)
                sSQL &= ", [TextField8] = " & typConnection.dbcConnector.Str2SQL(.TextField8)
                sSQL &= ", [TextField9] = " & typConnection.dbcConnector.Str2SQL(.TextField9)
                sSQL &= ", [TextField10] = " & typConnection.dbcConnector.Str2SQL(.TextField10)
                sSQL &= ", [TextField11] = " & typConnection.dbcConnector.Str2SQL(.TextField11)
                sSQL &= ", [TextField12] = " & typConnection.dbcConnector.Str2SQL(.TextField12)
                sSQL &= ", [TextField13] = " & typConnection.dbcConnector.Str2SQL(.TextField13)
                sSQL &= ", [TextField14] = " & typConnection.dbcConnector.Str2SQL(.TextField14)
                sSQL &= ", [TextField15] = " & typConnection.dbcConnector.Str2SQL(.TextField15)
                sSQL &= ", [NumField1] = " & .NumField1.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [NumField2] = " & .NumField2.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [NumField3] = " & .NumField3.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [NumField4] = " & .NumField4.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [NumField5] = " & .NumField5.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [NumField6] = " & .NumField6.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [NumField7] = " & .NumField7.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [NumField8] = " & .NumField8.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [NumField9] = " & .NumField9.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [NumField10] = " & .NumField10.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [FlagField1] = " & CInt(.FlagField1)
                sSQL &= ", [FlagField2] = " & CInt(.FlagField2)
                sSQL &= ", [FlagField3] = " & CInt(.FlagField3)
                sSQL &= ", [DateField1] = " & typConnection.dbcConnector.Date2SQL(.DateField1)
                sSQL &= ", [DateField2] = " & typConnection.dbcConnector.Date2SQL(.DateField2)
                sSQL &= ", [DateField3] = " & typConnection.dbcConnector.Date2SQL(.DateField3)
                sSQL &= ", [InvoicePrintedFlag] = " & CInt(.InvoicePrintedFlag)
                sSQL &= ", [GLPeriodID] = " & .GLPeriodID
                sSQL &= ", [TaxReported] = " & .TaxReported.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [InvoiceMinimum] = " & .InvoiceMinimum.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [CancelledUserID] = " & .CancelledUserID
                sSQL &= ", [CancelledDate] = " & typConnection.dbcConnector.Date2SQL(.CancelledDate)
                sSQL &= ", [CancelReasonID] = " & .CancelReasonID
                sSQL &= ", [ReplacementDetailID] = " & .ReplacementDetailID
                sSQL &= ", [CurrencyID] = " & .CurrencyID
                sSQL &= ", [ExchangeRate] = " & .ExchangeRate.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [ScheduledStartDate] = " & typConnection.dbcConnector.Date2SQL(.ScheduledStartDate)
                sSQL &= ", [IntervalID] = " & .IntervalID
                sSQL &= ", [TemplateID] = " & .TemplateID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' CStr of a Long gives plain digits, so the WHERE clause matches exactly the row
                ' the object was loaded from.
                sSQL &= CStr(.ID)
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' A narrower full update that leaves every text column unchanged: InvoiceNo, CustCode,
    ''' CustName, CustContact, SenderCode, ReceiverCode, Notes and TextField1 to 15. It still resets
    ''' StatusID to Open, as the full builder does.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_InvoiceHeader_NonML(ByVal typFMS_InvoiceHeader As cls_FMS_InvoiceHeader, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_InvoiceHeader
                sSQL = " UPDATE [FMS_InvoiceHeader] "
                sSQL &= " SET "
                sSQL &= "  [Type_InvCred] = " & .Type_InvCred
                sSQL &= ", [CreditNotesInvoiceID] = " & .CreditNotesInvoiceID
                sSQL &= ", [CustID] = " & .CustID
                sSQL &= ", [CustAddrID] = " & .CustAddrID
                sSQL &= ", [SenderID] = " & .SenderID
                sSQL &= ", [SenderAddrID] = " & .SenderAddrID
                sSQL &= ", [ReceiverID] = " & .ReceiverID
                sSQL &= ", [ReceiverAddrID] = " & .ReceiverAddrID
                ' Decimal and Double values here are joined with VB's default string conversion,
                ' which follows the current culture. The full builder uses InvariantCulture for
                ' the same columns.
                sSQL &= ", [TotalAmount] = " & .TotalAmount
                sSQL &= ", [TotalTax] = " & .TotalTax
                sSQL &= ", [SubTotal] = " & .SubTotal
                sSQL &= ", [TotalExtras] = " & .TotalExtras
                sSQL &= ", [ConsolidateInv] = " & CInt(.ConsolidateInv)
                sSQL &= ", [PrintingLayoutID] = " & .PrintingLayoutID
                sSQL &= ", [LanguageID] = " & .LanguageID
                sSQL &= ", [InvoiceUpdated] = " & CInt(.InvoiceUpdated)
                sSQL &= ", [IsDistributed] = " & CInt(.IsDistributed)
                sSQL &= ", [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Open, typConnection)
                sSQL &= ", [NumField1] = " & .NumField1
                sSQL &= ", [NumField2] = " & .NumField2
                sSQL &= ", [NumField3] = " & .NumField3
                sSQL &= ", [NumField4] = " & .NumField4
                sSQL &= ", [NumField5] = " & .NumField5
                sSQL &= ", [NumField6] = " & .NumField6
                sSQL &= ", [NumField7] = " & .NumField7
                sSQL &= ", [NumField8] = " & .NumField8
                sSQL &= ", [NumField9] = " & .NumField9
                sSQL &= ", [NumField10] = " & .NumField10
                sSQL &= ", [FlagField1] = " & CInt(.FlagField1)
                sSQL &= ", [FlagField2] = " & CInt(.FlagField2)
                sSQL &= ", [FlagField3] = " & CInt(.FlagField3)
                sSQL &= ", [DateField1] = " & typConnection.dbcConnector.Date2SQL(.DateField1)
                sSQL &= ", [DateField2] = " & typConnection.dbcConnector.Date2SQL(.DateField2)
                sSQL &= ", [DateField3] = " & typConnection.dbcConnector.Date2SQL(.DateField3)
                sSQL &= ", [InvoicePrintedFlag] = " & CInt(.InvoicePrintedFlag)
                sSQL &= ", [GLPeriodID] = " & .GLPeriodID
                sSQL &= ", [TaxReported] = " & .TaxReported
                sSQL &= ", [InvoiceMinimum] = " & .InvoiceMinimum
                sSQL &= ", [CancelledUserID] = " & .CancelledUserID
                sSQL &= ", [CancelledDate] = " & typConnection.dbcConnector.Date2SQL(.CancelledDate)
                sSQL &= ", [CancelReasonID] = " & .CancelReasonID
                sSQL &= ", [ReplacementDetailID] = " & .ReplacementDetailID
                sSQL &= ", [CurrencyID] = " & .CurrencyID
                sSQL &= ", [ExchangeRate] = " & .ExchangeRate
                sSQL &= ", [ScheduledStartDate] = " & typConnection.dbcConnector.Date2SQL(.ScheduledStartDate)
                sSQL &= ", [IntervalID] = " & .IntervalID
                sSQL &= ", [TemplateID] = " & .TemplateID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= CStr(.ID)
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns a DELETE for the row whose ID matches the object's ID. No other column is checked.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_InvoiceHeader(ByVal typFMS_InvoiceHeader As cls_FMS_InvoiceHeader, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FMS_InvoiceHeader] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFMS_InvoiceHeader.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the SELECT of every column Populate_FMS_InvoiceHeader reads, with sCondition
    ''' appended verbatim after the table name. The condition must therefore start with its own
    ''' keyword and a leading space, as in " WHERE [ID] = 5". An empty condition selects all rows.
    ''' </summary>
    Public Shared Function GetSQL_FMS_InvoiceHeader(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [InvoiceNo] " & vbCrLf
            sSQL &= ", [DateField1] " & vbCrLf
            sSQL &= ", [DateField2] " & vbCrLf
            sSQL &= ", [DateField3] " & vbCrLf
            sSQL &= ", [InvoiceUpdated] " & vbCrLf
            sSQL &= ", [InvoicePrintedFlag]  " & vbCrLf
            sSQL &= ", [IsDistributed] " & vbCrLf
            sSQL &= ", [StatusID] " & vbCrLf
            sSQL &= ", [GLPeriodID] " & vbCrLf
            sSQL &= ", [TaxReported] " & vbCrLf
            sSQL &= ", [InvoiceMinimum] " & vbCrLf
            sSQL &= ", [CancelledUserID] " & vbCrLf
            sSQL &= ", [CancelledDate] " & vbCrLf
            sSQL &= ", [WasExported] " & vbCrLf
            sSQL &= ", [CancelReasonID] " & vbCrLf
            sSQL &= ", [ReplacementDetailID] " & vbCrLf
            sSQL &= ", [CurrencyID] " & vbCrLf
            sSQL &= ", [ExchangeRate] " & vbCrLf
            sSQL &= ", [ScheduledStartDate] " & vbCrLf
            sSQL &= ", [IntervalID] " & vbCrLf
            sSQL &= ", [TemplateID] " & vbCrLf
            ' The explicit list above ends without a trailing comma, so one is added before the
            ' shared list from GetSQL_TableFields.
            sSQL &= ", " & GetSQL_TableFields(typConnection)
            sSQL &= " FROM [FMS_InvoiceHeader] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the 50 columns from InvoiceRunID to FlagField3, shared by the SELECT and the INSERT
    ''' builders. The text starts without a comma and ends with one after no column, so callers
    ''' place the separator in front of it. Any change here must be matched in the insert's VALUES
    ''' order and in Populate.
    ''' </summary>
    Public Shared Function GetSQL_TableFields(ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL &= "  [InvoiceRunID] "
            sSQL &= ", [Type_InvCred] " & vbCrLf
            sSQL &= ", [CreditNotesInvoiceID] " & vbCrLf
            sSQL &= ", [CustID] " & vbCrLf
            sSQL &= ", [CustCode] " & vbCrLf
            sSQL &= ", [CustName] " & vbCrLf
            sSQL &= ", [CustContact] " & vbCrLf
            sSQL &= ", [CustAddrID] " & vbCrLf
            sSQL &= ", [SenderID] " & vbCrLf
            sSQL &= ", [SenderAddrID] " & vbCrLf
            sSQL &= ", [SenderCode] " & vbCrLf
            sSQL &= ", [ReceiverID] " & vbCrLf
            sSQL &= ", [ReceiverAddrID] " & vbCrLf
            sSQL &= ", [ReceiverCode] " & vbCrLf
            sSQL &= ", [TotalAmount] " & vbCrLf
            sSQL &= ", [TotalTax] " & vbCrLf
            sSQL &= ", [SubTotal] " & vbCrLf
            sSQL &= ", [TotalExtras] " & vbCrLf
            sSQL &= ", [ConsolidateInv] " & vbCrLf
            sSQL &= ", [PrintingLayoutID] " & vbCrLf
            sSQL &= ", [Notes] " & vbCrLf
            sSQL &= ", [LanguageID] " & vbCrLf
            sSQL &= ", [TextField1] " & vbCrLf
            sSQL &= ", [TextField2] " & vbCrLf
            sSQL &= ", [TextField3] " & vbCrLf
            sSQL &= ", [TextField4] " & vbCrLf
            sSQL &= ", [TextField5] " & vbCrLf
            sSQL &= ", [TextField6] " & vbCrLf
            sSQL &= ", [TextField7] " & vbCrLf
            sSQL &= ", [TextField8] " & vbCrLf
            sSQL &= ", [TextField9] " & vbCrLf
            sSQL &= ", [TextField10] " & vbCrLf
            sSQL &= ", [TextField11] " & vbCrLf
            sSQL &= ", [TextField12] " & vbCrLf
            sSQL &= ", [TextField13] " & vbCrLf
            sSQL &= ", [TextField14] " & vbCrLf
            sSQL &= ", [TextField15] " & vbCrLf
            sSQL &= ", [NumField1] " & vbCrLf
            sSQL &= ", [NumField2] " & vbCrLf
            sSQL &= ", [NumField3] " & vbCrLf
            sSQL &= ", [NumField4] " & vbCrLf
            sSQL &= ", [NumField5] " & vbCrLf
            sSQL &= ", [NumField6] " & vbCrLf
            sSQL &= ", [NumField7] " & vbCrLf
            sSQL &= ", [NumField8] " & vbCrLf
            sSQL &= ", [NumField9] " & vbCrLf
            sSQL &= ", [NumField10] " & vbCrLf
            sSQL &= ", [FlagField1] " & vbCrLf
            sSQL &= ", [FlagField2] " & vbCrLf
            sSQL &= ", [FlagField3] " & vbCrLf
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Same DELETE as the object overload, keyed by an ID passed directly.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_InvoiceHeader(ByVal lID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FMS_InvoiceHeader] " & vbCrLf
            sSQL &= " WHERE " & vbCrLf
            sSQL &= " [ID] = " & lID & vbCrLf
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Loads every header of one invoice run, in the order the database returns them. It does not
    ''' fill the linked credit note number. If the query fails and returns no dataset, reading
    ''' Tables(0) throws, and the list gathered so far, possibly empty, is returned.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceHeaderByInvoiceRun(ByVal lFMS_InvoiceRunID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_FMS_InvoiceHeader)
        Dim lReturnValue As New List(Of cls_FMS_InvoiceHeader)
        ' This first instance is overwritten on every iteration and is never added to the list
        ' itself.
        Dim typFMS_InvoiceHeader As New cls_FMS_InvoiceHeader
        Dim dtsDataset As DataSet
        Dim sSQL As String = ""
        Dim lRow As Long = 0
        Try
            sSQL = GetSQL_FMS_InvoiceHeader(typConnection, " WHERE [InvoiceRunID] = " & lFMS_InvoiceRunID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            For lRow = 0 To dtsDataset.Tables(0).Rows.Count - 1
                ' Passing the whole dataset with the row index repeats the emptiness check for
                ' each row. A row that fails to convert is still added, filled only up to the
                ' failing column.
                typFMS_InvoiceHeader = Populate_FMS_InvoiceHeader(dtsDataset, typConnection, lRow)
                lReturnValue.Add(typFMS_InvoiceHeader)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lReturnValue
    End Function

    ''' <summary>
    ''' Builds an ID filter and delegates to the string overload, which returns a blank header when
    ''' no row matches.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceHeader(ByVal lFMS_InvoiceHeaderID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceHeader
        Dim typFMS_InvoiceHeader As New cls_FMS_InvoiceHeader
        Dim sSQLWhere As String
        Try
            sSQLWhere = " WHERE [ID] = " & lFMS_InvoiceHeaderID
            Return GetFMS_InvoiceHeader(sSQLWhere, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_InvoiceHeader
    End Function

    ''' <summary>
    ''' Runs the select with the caller's raw clause, keeps only the first returned row, and then
    ''' fills the credit note number. If several rows match, the rest are ignored without any error.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceHeader(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceHeader
        Dim typFMS_InvoiceHeader As New cls_FMS_InvoiceHeader
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_InvoiceHeader(typConnection, sSearchClause)
            typFMS_InvoiceHeader = Populate_FMS_InvoiceHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
            PopulateCreditNoteInvoice(typFMS_InvoiceHeader, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_InvoiceHeader
    End Function

    ''' <summary>
    ''' Only records that Dispose was called. There is no managed or unmanaged resource to release,
    ''' whatever the value of disposing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' The class declares no finalizer. Suppressing finalization keeps to the usual dispose
        ' pattern for any subclass that adds one.
        GC.SuppressFinalize(Me)
    End Sub

End Class
