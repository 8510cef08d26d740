' Builds, reads and writes rows of the ThaiTax_Detail table, which hold tax and withholding-tax
' figures tied to a document type and document ID. Converter functions turn a debtor invoice,
' creditor invoice, cash receipt, creditor payment, prompt payment or bank reconciliation extra
' into arrays of cls_ThaiTax_Detail objects. The GetSQL_ functions turn those objects into INSERT,
' UPDATE, DELETE or cancel statements, and callers join these into batches.
' SaveThaiTaxDetail_PromptPayment, InsertCancelledInvoice and GetSQL_Insert_Replaced chain a
' converter with the SQL builders. The shared fields cache parameter IDs and a
' clsDebtorBAS_Variables instance, which SetCommonVariables fills before they are read. Errors go
' to the connection's handler rather than being thrown.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums


''' <summary>
''' Every member is Shared, so the cached fields below are common to all callers and to all
''' connections that pass through.
''' </summary>
Public Class clsThaiTax_Detail

    ''' <summary>
    ''' Holds the invoice-type IDs that GetTaxDetailFromInvoice matches against the header's
    ''' NumField10. SetCommonVariables creates it once from the first connection it receives, and
    ''' later calls reuse it even when they pass a different connection.
    ''' </summary>
    Private Shared _typBASVars As clsDebtorBAS_Variables
    ''' <summary>
    ''' These three document reference type IDs are written into DocTypeID. They come from the
    ''' DOCUMENT_REF_TYPE parameters by sequence number and stay 0 until SetCommonVariables has run.
    ''' </summary>
    Private Shared _lDocRefTypeID_Invoice As Long
    Private Shared _lDocRefTypeID_CreditNote As Long
    Private Shared _lDocRefTypeID_PromptPayment As Long
    ''' <summary>
    ''' These record type IDs come from the INVOICE_RECORD_TYPE parameters. InsertCancelledInvoice
    ''' compares them with Type_InvCred to choose a document reference type, or to skip service
    ''' documents.
    ''' </summary>
    Private Shared _lRecordTypeCreditNote As Long
    Private Shared _lRecordTypeServiceInvoice As Long
    Private Shared _lRecordTypeServiceCreditNote As Long

    ''' <summary>
    ''' Creating an instance has no effect, because all state and behaviour are Shared.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Loads the shared IDs and the BAS variables on first use so that later calls reuse them. The
    ''' IDs load only while _lDocRefTypeID_Invoice is still 0, so if that lookup itself returns 0,
    ''' all six are fetched again on the next call. Any routine that reads the cached fields must
    ''' call this first.
    ''' </summary>
    Public Shared Sub SetCommonVariables(ByVal typConnection As IConnectionVars)
        Try
            If _lDocRefTypeID_Invoice = 0 Then
                _lDocRefTypeID_Invoice = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.ID, 1, SearchParam_SortByTypes.Sequence)

                _lDocRefTypeID_CreditNote = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.ID, 4, SearchParam_SortByTypes.Sequence)
                _lDocRefTypeID_PromptPayment = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.ID, 16, SearchParam_SortByTypes.Sequence)

                _lRecordTypeCreditNote = typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.ID, 2, SearchParam_SortByTypes.Sequence)
                _lRecordTypeServiceInvoice = typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.ID, 4, SearchParam_SortByTypes.Sequence)
                _lRecordTypeServiceCreditNote = typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.ID, 5, SearchParam_SortByTypes.Sequence)
            End If
            ' The BAS variables are checked on their own test. If construction throws, the field
            ' stays Nothing and the next call tries again.
            If _typBASVars Is Nothing Then
                _typBASVars = New clsDebtorBAS_Variables(typConnection)
            End If

        Catch ex As Exception

            ' The exception is reported and swallowed, so the caller carries on with whatever
            ' fields were set before the failure.
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps row lRow of the first table onto a new cls_ThaiTax_Detail by column name. The dataset
    ''' must therefore carry the columns selected by GetSQL_ThaiTax_Detail. An empty set returns the
    ''' object unfilled. An error state reports the connector's last error. Only the two dates are
    ''' checked for DBNull, so a null in any numeric column makes its conversion throw. The object
    ''' then comes back with only the fields set before that column.
    ''' </summary>
    Public Shared Function Populate_ThaiTax_Detail(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_ThaiTax_Detail

        Dim typReturnObject As New cls_ThaiTax_Detail
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.False_
                    With dtsDataset.Tables(0).Rows(lRow)
                        typReturnObject.ID = CLng(.Item("ID"))
                        typReturnObject.GLPeriodID = CLng(.Item("GLPeriodID"))
                        typReturnObject.TaxCategory = CInt(.Item("TaxCategory"))
                        typReturnObject.TaxCodeID = CLng(.Item("TaxCodeID"))
                        typReturnObject.GrossAmount = CDbl(.Item("GrossAmount"))
                        typReturnObject.NetAmount = CDbl(.Item("NetAmount"))
                        typReturnObject.TaxAmount = CDbl(.Item("TaxAmount"))
                        typReturnObject.Percentage = CDbl(.Item("Percentage"))
                        typReturnObject.DocTypeID = CLng(.Item("DocTypeID"))
                        typReturnObject.DocID = CLng(.Item("DocID"))
                        ' A null date leaves the property as the new object holds it, instead of
                        ' failing in CDate.
                        If Not IsDBNull(.Item("DocDate")) Then typReturnObject.DocDate = CDate(.Item("DocDate"))
                        typReturnObject.RefID = CLng(.Item("RefID"))
                        ' ToString on DBNull yields an empty string, so the text columns need no
                        ' null check.
                        typReturnObject.RefCode = .Item("RefCode").ToString
                        typReturnObject.RefName = .Item("RefName").ToString
                        typReturnObject.TaxIDCode = .Item("TaxIDCode").ToString
                        typReturnObject.CompBranch = .Item("CompBranch").ToString
                        If Not IsDBNull(.Item("TxnDate")) Then typReturnObject.TxnDate = CDate(.Item("TxnDate"))
                        typReturnObject.Claimable = CInt(.Item("Claimable"))
                        typReturnObject.Individual = CInt(.Item("Individual"))
                        typReturnObject.Overseas = CInt(.Item("Overseas"))
                        typReturnObject.PNDType = CInt(.Item("PNDType"))
                        typReturnObject.Status = CInt(.Item("Status"))
                        typReturnObject.ReplDetailID = CLng(.Item("ReplDetailID"))
                        typReturnObject.Notes = .Item("Notes").ToString
                    End With
                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        ' The object is returned in every outcome, so the return value alone does not show whether
        ' a row was found.
        Return typReturnObject
    End Function

    ''' <summary>
    ''' Builds the keyed UPDATE through GetSQL_Update_ThaiTax_Detail and runs it with a single
    ''' ExecSQL call. Returns False when execution fails or an exception occurs, and reports both to
    ''' the handler.
    ''' </summary>
    Public Shared Function UpdateThaiTax_Detail(ByVal typThaiTax_Detail As cls_ThaiTax_Detail, ByVal typConnection As IConnectionVars) As Boolean

        Dim bSucceeded As Boolean = False
        Try
            Dim sSQL As String = ""
            'Set SQL built the ThaiTax_Detail.
            sSQL = GetSQL_Update_ThaiTax_Detail(typThaiTax_Detail, typConnection)
            ' Execute the built SQL.
            bSucceeded = typConnection.dbcConnector.ExecSQL(sSQL)
            ' A failed execution does not throw here, so the connector's stored exception is
            ' fetched and reported explicitly.
            If Not bSucceeded Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bSucceeded

    End Function

    ''' <summary>
    ''' Follows the same flow as UpdateThaiTax_Detail, but with the INSERT from
    ''' GetSQL_Insert_ThaiTax_Detail. DocID therefore comes from the object and TxnDate from the
    ''' server clock.
    ''' </summary>
    Public Shared Function InsertThaiTax_Detail(ByVal typThaiTax_Detail As cls_ThaiTax_Detail, ByVal typConnection As IConnectionVars) As Boolean

        Dim bSucceeded As Boolean = False
        Try
            Dim sSQL As String = ""
            'Set SQL built the ThaiTax_Detail.
            sSQL = GetSQL_Insert_ThaiTax_Detail(typThaiTax_Detail, typConnection)
            ' Execute the built SQL.
            bSucceeded = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bSucceeded Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bSucceeded

    End Function

    ''' <summary>
    ''' Returns an INSERT for every column except ID, which is not listed, so its value must come
    ''' from the table. Numbers are joined in through VB string conversion, text through Str2SQL and
    ''' DocDate through Date2SQL. A non-empty sDocID_AutoID is placed verbatim in the DocID position
    ''' instead of the object's DocID, so a caller can supply an SQL expression there.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ThaiTax_Detail(ByVal typThaiTax_Detail As cls_ThaiTax_Detail,
                                           ByVal typConnection As IConnectionVars,
                                           Optional ByVal sDocID_AutoID As String = "") As String
        Dim sSQL As String = ""

        Try
            With typThaiTax_Detail
                sSQL = " INSERT INTO [ThaiTax_Detail] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [GLPeriodID] "
                sSQL = sSQL & ", [TaxCategory] "
                sSQL = sSQL & ", [TaxCodeID] "
                sSQL = sSQL & ", [GrossAmount] "
                sSQL = sSQL & ", [NetAmount] "
                sSQL = sSQL & ", [TaxAmount] "
                sSQL = sSQL & ", [Percentage] "
                sSQL = sSQL & ", [DocTypeID] "
                sSQL = sSQL & ", [DocID] "
                sSQL = sSQL & ", [DocDate] "
                sSQL = sSQL & ", [RefID] "
                sSQL = sSQL & ", [RefCode] "
                sSQL = sSQL & ", [RefName] "
                sSQL = sSQL & ", [TaxIDCode] "
                sSQL = sSQL & ", [CompBranch] "
                sSQL = sSQL & ", [TxnDate] "
                sSQL = sSQL & ", [Claimable] "
                sSQL = sSQL & ", [Individual] "
                sSQL = sSQL & ", [Overseas] "
                sSQL = sSQL & ", [PNDType] "
                sSQL = sSQL & ", [Status] "
                sSQL = sSQL & ", [ReplDetailID] "
                sSQL = sSQL & ", [Notes] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' Each value line matches the column line above by position. A new column needs an
                ' entry in both lists at the same place.
                sSQL = sSQL & "  " & .GLPeriodID
                sSQL = sSQL & ", " & .TaxCategory
                sSQL = sSQL & ", " & .TaxCodeID
                sSQL = sSQL & ", " & .GrossAmount
                sSQL = sSQL & ", " & .NetAmount
                sSQL = sSQL & ", " & .TaxAmount
                sSQL = sSQL & ", " & .Percentage
                sSQL = sSQL & ", " & .DocTypeID
                If sDocID_AutoID <> "" Then
                    sSQL = sSQL & ", " & sDocID_AutoID
                Else
                    sSQL = sSQL & ", " & .DocID
                End If
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DocDate)
                sSQL = sSQL & ", " & .RefID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.RefCode)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.RefName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TaxIDCode)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                ' TxnDate is set from the database server's getdate(), so an insert ignores the
                ' object's TxnDate. The update statement, in contrast, writes that property.
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & .Claimable
                sSQL = sSQL & ", " & .Individual
                sSQL = sSQL & ", " & .Overseas
                sSQL = sSQL & ", " & .PNDType
                sSQL = sSQL & ", " & .Status
                sSQL = sSQL & ", " & .ReplDetailID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL = sSQL & " ) "

            End With

        Catch ex As Exception
            ' On failure the text becomes an EXEC of LogCriticalError carrying the method name. A
            ' batch built from this result still runs, but it logs instead of inserting. The other
            ' builders below follow the same pattern.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns an UPDATE that overwrites every column except ID on the row whose ID matches the
    ''' object. Unlike the insert, it writes TxnDate from the object through Date2SQL. An object
    ''' still holding ID 0 only changes a row whose ID is 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_ThaiTax_Detail(ByVal typThaiTax_Detail As cls_ThaiTax_Detail,
                                              ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typThaiTax_Detail
                sSQL = " UPDATE [ThaiTax_Detail] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [GLPeriodID] = " & .GLPeriodID
                sSQL = sSQL & ", [TaxCategory] = " & .TaxCategory
                sSQL = sSQL & ", [TaxCodeID] = " & .TaxCodeID
                sSQL = sSQL & ", [GrossAmount] = " & .GrossAmount
                sSQL = sSQL & ", [NetAmount] = " & .NetAmount
                sSQL = sSQL & ", [TaxAmount] = " & .TaxAmount
                sSQL = sSQL & ", [Percentage] = " & .Percentage
                sSQL = sSQL & ", [DocTypeID] = " & .DocTypeID
                sSQL = sSQL & ", [DocID] = " & .DocID
                sSQL = sSQL & ", [DocDate] = " & typConnection.dbcConnector.Date2SQL(.DocDate)
                sSQL = sSQL & ", [RefID] = " & .RefID
                sSQL = sSQL & ", [RefCode] = " & typConnection.dbcConnector.Str2SQL(.RefCode)
                sSQL = sSQL & ", [RefName] = " & typConnection.dbcConnector.Str2SQL(.RefName)
                sSQL = sSQL & ", [TaxIDCode] = " & typConnection.dbcConnector.Str2SQL(.TaxIDCode)
                sSQL = sSQL & ", [CompBranch] = " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                sSQL = sSQL & ", [TxnDate] = " & typConnection.dbcConnector.Date2SQL(.TxnDate)
                sSQL = sSQL & ", [Claimable] = " & .Claimable
                sSQL = sSQL & ", [Individual] = " & .Individual
                sSQL = sSQL & ", [Overseas] = " & .Overseas
                sSQL = sSQL & ", [PNDType] = " & .PNDType
                sSQL = sSQL & ", [Status] = " & .Status
                sSQL = sSQL & ", [ReplDetailID] = " & .ReplDetailID
                sSQL = sSQL & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Deletes the single row whose ID matches the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ThaiTax_Detail(ByVal typThaiTax_Detail As cls_ThaiTax_Detail, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [ThaiTax_Detail] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typThaiTax_Detail.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function

    ' 20250512 Delete all tax details previously saved
    Public Shared Function GetSQL_Delete_ThaiTax_Detail(ByVal lDocTypeID As Long, ByVal lDocID As Long, ByVal typConnection As IConnectionVars) As String
        ' Deletes every row of one document, matched on DocTypeID and DocID together.
        ' SaveThaiTaxDetail_PromptPayment places this ahead of its inserts so that saving again
        ' replaces the earlier rows rather than duplicating them.
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [ThaiTax_Detail] "
            sSQL = sSQL & " WHERE [DocTypeID] = " & lDocTypeID
            sSQL = sSQL & " AND   [DocID] = " & lDocID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Marks one row, found by ID, as cancelled and not claimable. The row is kept, so its amounts
    ''' stay on record.
    ''' </summary>
    Public Shared Function GetSQL_Cancel_ThaiTax_Detail(ByVal typThaiTax_Detail As cls_ThaiTax_Detail, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE [ThaiTax_Detail] "
            sSQL = sSQL & "     SET Status = " & eThaiTaxStatus.Cancelled
            sSQL = sSQL & "     , Claimable = " & YesNoType.No
            sSQL = sSQL & " WHERE [ID] = " & typThaiTax_Detail.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Applies the same cancellation to every row of a document, matched on DocTypeID and DocID.
    ''' CancelThaiTaxDetail_PromptPayment calls this overload with the prompt payment reference
    ''' type.
    ''' </summary>
    Public Shared Function GetSQL_Cancel_ThaiTax_Detail(ByVal lDocRefTypeID As Long, ByVal lDocID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE [ThaiTax_Detail] "
            sSQL = sSQL & "     SET Status = " & eThaiTaxStatus.Cancelled
            sSQL = sSQL & "     , Claimable = " & YesNoType.No
            sSQL = sSQL & " WHERE [DocTypeID] = " & lDocRefTypeID
            sSQL = sSQL & " AND   [DocID] = " & lDocID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the SELECT of every column that Populate_ThaiTax_Detail reads. sCondition is
    ''' appended right after the FROM clause with no separator, so it must start with a space, as in
    ''' " WHERE [ID] = 5". An empty condition selects the whole table.
    ''' </summary>
    Public Shared Function GetSQL_ThaiTax_Detail(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [GLPeriodID] "
            sSQL = sSQL & ", [TaxCategory] "
            sSQL = sSQL & ", [TaxCodeID] "
            sSQL = sSQL & ", [GrossAmount] "
            sSQL = sSQL & ", [NetAmount] "
            sSQL = sSQL & ", [TaxAmount] "
            sSQL = sSQL & ", [Percentage] "
            sSQL = sSQL & ", [DocTypeID] "
            sSQL = sSQL & ", [DocID] "
            sSQL = sSQL & ", [DocDate] "
            sSQL = sSQL & ", [RefID] "
            sSQL = sSQL & ", [RefCode] "
            sSQL = sSQL & ", [RefName] "
            sSQL = sSQL & ", [TaxIDCode] "
            sSQL = sSQL & ", [CompBranch] "
            sSQL = sSQL & ", [TxnDate] "
            sSQL = sSQL & ", [Claimable] "
            sSQL = sSQL & ", [Individual] "
            sSQL = sSQL & ", [Overseas] "
            sSQL = sSQL & ", [PNDType] "
            sSQL = sSQL & ", [Status] "
            sSQL = sSQL & ", [ReplDetailID] "
            sSQL = sSQL & ", [Notes] "
            sSQL = sSQL & " FROM [ThaiTax_Detail] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Copies the object's Status onto every row that shares its DocTypeID and DocID; no other
    ''' column changes. An object for document 120 of type 3 updates all tax rows of that document
    ''' at once.
    ''' </summary>
    Public Shared Function GetSQL_Reverse_ThaiTax_Detail(ByVal typThaiTax_Detail As cls_ThaiTax_Detail,
                                              ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typThaiTax_Detail
                sSQL = " UPDATE [ThaiTax_Detail] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [Status] = " & .Status
                sSQL = sSQL & " WHERE [DocTypeID] = " & .DocTypeID
                sSQL = sSQL & " AND   [DocID] = " & .DocID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds inserts that record the original invoice of a replacement. It loads the replacement
    ''' record with False as the third argument and follows OrigInvoiceID to the original invoice
    ''' header. It then regenerates that invoice's tax details as a non-reversal under the invoice
    ''' reference type. Finally it sets each Status to Replaced and joins the inserts, separated by
    ''' blank lines. It returns the empty string when the converter yields Nothing, and the caller
    ''' executes the text.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Replaced(ByVal lReplDetailID As Long,
                                                  ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' Original Invoice is replaced, cancel the data
            SetCommonVariables(typConnection)
            ' SetCommonVariables must already have run at this point, because _typBASVars and
            ' _lDocRefTypeID_Invoice are passed to the converter just below.
            Dim typReplacementDetail = clsFMS_ReplacementDetail.GetFMS_ReplacementDetail(lReplDetailID, typConnection, False)
            Dim typInvoiceHeader = clsInvoiceHeader.GetFMS_InvoiceHeader(typReplacementDetail.OrigInvoiceID, typConnection)
            Dim arrTaxDetail = GetTaxDetailFromInvoice(_typBASVars, _lDocRefTypeID_Invoice, typInvoiceHeader, False, typConnection)
            If arrTaxDetail Is Nothing Then
                Return sSQL
            End If
            ' Setting Status here overrides the OK or ReplacedPosted value that
            ' GetTaxDetailFromInvoice chose for a non-reversal.
            For i = 0 To arrTaxDetail.Length - 1
                arrTaxDetail(i).Status = eThaiTaxStatus.Replaced
                sSQL = sSQL & GetSQL_Insert_ThaiTax_Detail(arrTaxDetail(i), typConnection) & vbNewLine & vbNewLine
            Next

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Fetches one row by building a WHERE clause on ID and delegating to the string overload. An
    ''' unknown ID gives back the unfilled object that Populate_ThaiTax_Detail returns for an empty
    ''' set.
    ''' </summary>
    Public Shared Function GetThaiTax_Detail(ByVal lThaiTax_DetailID As Long, ByVal typConnection As IConnectionVars) As cls_ThaiTax_Detail

        Dim typReturn As New cls_ThaiTax_Detail
        Try

            typReturn = GetThaiTax_Detail(" WHERE [ID] = " & lThaiTax_DetailID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Runs the SELECT with the caller's clause and maps only row 0 of the result, so a clause that
    ''' matches several rows yields just one. The clause needs a leading space, as explained at
    ''' GetSQL_ThaiTax_Detail.
    ''' </summary>
    Public Shared Function GetThaiTax_Detail(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_ThaiTax_Detail

        Dim typReturn As New cls_ThaiTax_Detail

        Try
            Dim sSQL As String = ""
            'Set required sql command from the agreed required format.
            sSQL = GetSQL_ThaiTax_Detail(typConnection, sSearchClause)
            'Return the recordset with the required information for the object.
            typReturn = Populate_ThaiTax_Detail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return typReturn

    End Function

    ''' <summary>
    ''' Changes only the Claimable column of the row with the given ID, writing the enum's numeric
    ''' value. Returns False and reports to the handler when execution fails or throws.
    ''' </summary>
    Public Shared Function Update_Claimable(ByVal lThaiTaxID As Long,
                                            ByVal iClaimable As YesNoType,
                                            ByVal typConnection As IConnectionVars) As Boolean
        Dim bSucceeded As Boolean = False

        Try

            Dim sSQL As String = ""
            sSQL = " UPDATE [ThaiTax_Detail] "
            sSQL = sSQL & " SET [Claimable] = " & iClaimable
            sSQL = sSQL & " WHERE [ID] = " & lThaiTaxID

            ' Execute the built SQL.
            bSucceeded = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bSucceeded Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bSucceeded

    End Function

    ''' <summary>
    ''' Turns a debtor invoice or credit note into one tax detail per distinct tax code. It finds
    ''' the GL period of DateField1, loads the debtor and picks a line query by NumField10. It sums
    ''' the line amounts per tax code in a hashtable, then builds each detail with the code and rate
    ''' from the TAX parameters. An empty array means no period, no lines or a query error; Nothing
    ''' means an exception occurred. typVar is only read.
    ''' </summary>
    Public Shared Function GetTaxDetailFromInvoice(ByRef typVar As clsDebtorBAS_Variables,
                                                   ByVal lDocRefTypeID As Long,
                                                   ByVal typInvHeader As cls_FMS_InvoiceHeader,
                                                   ByVal bIsReversal As Boolean,
                                                   ByVal typConnection As IConnectionVars) As cls_ThaiTax_Detail()

        Dim arrTaxDetail() As cls_ThaiTax_Detail = New cls_ThaiTax_Detail() {}
        Try
            Dim typGLPeriod As New cls_FMS_GL_Calendar
            Dim dtsTaxes As DataSet
            Dim sSQL As String = ""
            Dim typTaxAmt As New clsThaiTax_Amounts
            Dim sTaxCodeID As String = ""
            Dim htbTax As New Hashtable

            ' When no usable GL period is found, the user sees a message with the date in short
            ' format. The still-empty array is then returned, which callers cannot distinguish
            ' from an invoice with no lines.
            If Not clsGL_CalendarFunction.GetGLPeriodID(typInvHeader.DateField1, typGLPeriod, True, typConnection, eGLPeriodStatusField.GLStatus) Then
                ' 20130603 Same GLPeriod error message
                typConnection.chlHandler.MLMsg_Handler("GLPeriod_Generic_1", MsgBoxStyle.Exclamation, (New String() {typConnection.mlpProcessor.FormatDate(typInvHeader.DateField1, "DATE_Short")}))
                Return arrTaxDetail
            End If


            ' Get Debtor details
            Dim typDebtor As cls_Debtor = clsDebtor.GetDebtor(typInvHeader.CustID, typConnection, True, False)

            ' Add SQL Query
            Select Case typInvHeader.NumField10
                ' Manual invoices and credit notes, both ordinary and service, take the tax code
                ' from NumField3, net from Amount, tax from NumField5 and gross from NumField7.
                Case typVar.lInvoiceTypeID_Manual, typVar.lCreditNotesTypeID_Manual, typVar.lInvoiceTypeID_ManualService, typVar.lCreditNotesTypeID_ManualService

                    sSQL = " SELECT "
                    sSQL = sSQL & "  NumField3 AS TaxCodeID "

                    ' A reversal negates the amounts in SQL, so the summing below needs no sign
                    ' handling. A line with net 100, tax 7 and gross 107 arrives as -100, -7 and
                    ' -107.
                    If bIsReversal Then
                        sSQL = sSQL & ", Amount * -1 AS NetAmount "
                        sSQL = sSQL & ", NumField5 * -1 AS TaxAmount "
                        sSQL = sSQL & ", NumField7 * -1 AS GrossAmount "
                    Else
                        sSQL = sSQL & ", Amount AS NetAmount "
                        sSQL = sSQL & ", NumField5 AS TaxAmount "
                        sSQL = sSQL & ", NumField7 AS GrossAmount "
                    End If

                    sSQL = sSQL & "FROM FMS_InvoiceLines "
                    sSQL = sSQL & "WHERE InvoiceHeaderID = " & typInvHeader.ID

                ' Sales-order lines keep the tax code in NumField8, and gross, tax and net in
                ' NumField1, NumField2 and NumField3.
                Case typVar.lInvoiceTypeID_SalesOrder

                    sSQL = "SELECT "
                    sSQL = sSQL & "  NumField8 AS TaxCodeID "
                    If bIsReversal Then
                        sSQL = sSQL & ", NumField3 * -1 AS NetAmount "
                        sSQL = sSQL & ", NumField2 * -1 AS TaxAmount "
                        sSQL = sSQL & ", NumField1 * -1 AS GrossAmount "
                    Else
                        sSQL = sSQL & ", NumField3 AS NetAmount "
                        sSQL = sSQL & ", NumField2 AS TaxAmount "
                        sSQL = sSQL & ", NumField1 AS GrossAmount "
                    End If

                    sSQL = sSQL & "FROM FMS_InvoiceLines "
                    sSQL = sSQL & "WHERE InvoiceHeaderID = " & typInvHeader.ID

                ' The default tax ID is written into the SELECT as a constant, so every
                ' consignment line groups under that single code. Net is the sum of NumField2 and
                ' NumField4, while gross comes from Amount.
                Case typVar.lInvoiceTypeID_Consignment
                    sSQL = "SELECT "
                    sSQL = sSQL & clsTax.GetDefaultTaxID(typConnection) & " AS TaxCodeID "
                    If bIsReversal Then
                        sSQL = sSQL & ", (NumField2 + NumField4) * -1 AS NetAmount "
                        sSQL = sSQL & ", NumField3 * -1 AS TaxAmount "
                        sSQL = sSQL & ", Amount * -1 AS GrossAmount "
                    Else
                        sSQL = sSQL & ", NumField2 + NumField4 AS NetAmount "
                        sSQL = sSQL & ", NumField3 AS TaxAmount "
                        sSQL = sSQL & ", Amount AS GrossAmount "
                    End If

                    sSQL = sSQL & "FROM FMS_InvoiceLines "
                    sSQL = sSQL & "WHERE InvoiceHeaderID = " & typInvHeader.ID

            End Select

            ' Every case returns the same four aliased columns, so the summing loop does not
            ' depend on which branch built the query.
            dtsTaxes = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTaxes)
                Case TrueFalseErrorType.False_
                    With dtsTaxes
                        For iCount As Integer = 0 To .Tables(0).Rows.Count - 1
                            With .Tables(0).Rows(iCount)
                                ' The hashtable key is the tax code as text. The first row for a
                                ' code creates its totals, and later rows add to them. Two rows of
                                ' code 12, with gross 107 and 53.5 and tax 7 and 3.5, end as one
                                ' entry with gross 160.5 and tax 10.5.
                                sTaxCodeID = CStr(.Item("TaxCodeID"))
                                typTaxAmt = htbTax.Item(sTaxCodeID)
                                If typTaxAmt Is Nothing Then
                                    typTaxAmt = New clsThaiTax_Amounts
                                    typTaxAmt.GrossAmount = CDbl(.Item("GrossAmount"))
                                    typTaxAmt.NetAmount = CDbl(.Item("NetAmount"))
                                    typTaxAmt.TaxAmount = CDbl(.Item("TaxAmount"))
                                Else
                                    typTaxAmt.GrossAmount += .Item("GrossAmount")
                                    typTaxAmt.NetAmount += .Item("NetAmount")
                                    typTaxAmt.TaxAmount += .Item("TaxAmount")
                                End If
                                ' For an existing code, the same object was already changed in
                                ' place, so this assignment only matters for a new code.
                                htbTax(sTaxCodeID) = typTaxAmt
                            End With
                        Next
                    End With
                ' A query error is reported and the still-empty array is returned, so no details
                ' are produced.
                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return arrTaxDetail
            End Select

            ' ReDim to -1 gives a zero-length array, and each tax code then grows it by one
            ' element with ReDim Preserve.
            ReDim arrTaxDetail(-1)
            If Not IsNothing(htbTax) Then
                ' Hashtable enumeration follows neither insertion order nor key order. The
                ' returned details, and any inserts built from them, can therefore come out in a
                ' different order than the invoice lines.
                For Each sTaxCodeID In htbTax.Keys()
                    Dim lNextIndex As Integer = arrTaxDetail.Length
                    ReDim Preserve arrTaxDetail(lNextIndex)
                    arrTaxDetail(lNextIndex) = New cls_ThaiTax_Detail
                    typTaxAmt = htbTax.Item(sTaxCodeID)
                    ' The TAX parameter for the key supplies both the stored TaxCodeID and the
                    ' Percentage, which comes from NumField1.
                    Dim typParam = typConnection.prmParameters.GetParamClass("TAX", CLng(sTaxCodeID))
                    With arrTaxDetail(lNextIndex)
                        .GLPeriodID = typGLPeriod.ID
                        .TaxCategory = eThaiTaxCategory.eInvoice
                        .TaxCodeID = typParam.ID
                        .GrossAmount = typTaxAmt.GrossAmount
                        .NetAmount = typTaxAmt.NetAmount
                        .TaxAmount = typTaxAmt.TaxAmount
                        .Percentage = typParam.NumField1
                        .DocTypeID = lDocRefTypeID
                        .DocID = typInvHeader.ID
                        .DocDate = typInvHeader.DateField1
                        .RefID = typInvHeader.CustID
                        .RefCode = typInvHeader.CustCode
                        .RefName = typInvHeader.CustName
                        .TaxIDCode = typDebtor.ABN
                        .CompBranch = typDebtor.CompBranch
                        .TxnDate = Now
                        .Claimable = YesNoType.Yes
                        .Overseas = typDebtor.OverseasDebtor
                        ' For invoice tax, PNDType is always NONE and Individual is always No,
                        ' whatever the debtor is.
                        .PNDType = ePNDType.NONE
                        .Individual = YesNoType.No


                        ' Without a replacement link, the status depends only on whether this is a
                        ' reversal. With a link, ReplDetailID is stored first because
                        ' GetReplacementDetail reads it to build Notes. A reversal then marks the
                        ' replaced original, and a normal posting marks the replacement.
                        If typInvHeader.ReplacementDetailID = 0 Then
                            If bIsReversal Then
                                .Status = eThaiTaxStatus.ReversedInvalid
                            Else
                                .Status = eThaiTaxStatus.OK
                            End If
                        Else
                            .ReplDetailID = typInvHeader.ReplacementDetailID

                            ' GetReplacementDetail writes Notes and _OrigUpdated directly onto
                            ' this array element.
                            GetReplacementDetail(arrTaxDetail(lNextIndex), typConnection)

                            If bIsReversal Then
                                ' The original invoice is cancelled
                                .Status = eThaiTaxStatus.Replaced
                            Else
                                ' The replacement invoice
                                .Status = eThaiTaxStatus.ReplacedPosted
                            End If
                        End If

                    End With

                Next

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            ' Nothing, unlike the empty array, signals an exception. GetSQL_Insert_Replaced and
            ' InsertCancelledInvoice both test for it.
            arrTaxDetail = Nothing
        End Try

        Return arrTaxDetail

    End Function

    ''' <summary>
    ''' Fills Notes and _OrigUpdated from the replacement record named by ReplDetailID, loaded with
    ''' True as the third argument. When the detail's DocID equals the record's InvoiceID, the
    ''' detail belongs to the new invoice, so the message cites the original invoice number.
    ''' Otherwise the detail belongs to the original, and the message cites the replacement number.
    ''' The reason text is the second message argument in both cases.
    ''' </summary>
    Public Shared Sub GetReplacementDetail(ByRef typThaiTax_Detail As cls_ThaiTax_Detail,
                                           ByVal typConnection As IConnectionVars)
        Try
            Dim typReplacemetDetail As cls_FMS_ReplacementDetail = clsFMS_ReplacementDetail.GetFMS_ReplacementDetail(typThaiTax_Detail.ReplDetailID, typConnection, True)

            If typThaiTax_Detail.DocID = typReplacemetDetail.InvoiceID Then
                typThaiTax_Detail.Notes = typConnection.chlHandler.GetMLMessage("ReplacementTaxInvoice", New String() {typReplacemetDetail._OrigInvoiceNo, typReplacemetDetail._ReasonDesc})
            Else
                typThaiTax_Detail.Notes = typConnection.chlHandler.GetMLMessage("ReplacedTaxInvoice", New String() {typReplacemetDetail._ReplInvoiceNo, typReplacemetDetail._ReasonDesc})
            End If

            ' _OrigUpdated becomes True only when the record's OrigUpdated flag equals
            ' YesNoType.Yes.
            typThaiTax_Detail._OrigUpdated = (typReplacemetDetail.OrigUpdated = YesNoType.Yes)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Builds a creditor invoice's tax details: one row for its tax code, plus a second row under
    ''' the tax-free code when a tax-free amount exists. Amounts are negated, so NettAmount 1070
    ''' with TaxAmount 70 gives gross -1070, tax -70 and net -1000. An unresolved GL period shows a
    ''' message and returns an empty array; an exception returns Nothing.
    ''' </summary>
    Public Shared Function GetTaxDetailFromCreditorInvoice(ByVal lDocRefTypeID As Long,
                                                           ByVal typInvHeader As cls_FMS_CreditorInvoice,
                                                           ByVal bIsReverse As Boolean,
                                                           ByVal typConnection As IConnectionVars) As cls_ThaiTax_Detail()

        Dim arrTaxDetail() As cls_ThaiTax_Detail
        Try
            Dim typGLPeriod As New cls_FMS_GL_Calendar

            ReDim arrTaxDetail(-1)

            If Not clsGL_CalendarFunction.GetGLPeriodID(typInvHeader.InvoiceDate, typGLPeriod, True, typConnection, eGLPeriodStatusField.GLStatus) Then
                ' 20130603 Same GLPeriod error message
                typConnection.chlHandler.MLMsg_Handler("GLPeriod_Generic_1", MsgBoxStyle.Exclamation, (New String() {typConnection.mlpProcessor.FormatDate(typInvHeader.InvoiceDate, "DATE_Short")}))

                Return arrTaxDetail
            End If

            ' Get Creditor details
            Dim typCreditor As cls_Creditor = clsCreditor.GetCreditor(typInvHeader.CreditorID, typConnection, False)
            ' FlagField1 of the creditor's CREDITOR_TYPE parameter decides Individual, and both
            ' rows use the same value.
            Dim isCreditorIndividual As YesNoType = typConnection.prmParameters.GetParamClass("CREDITOR_TYPE", typCreditor.CreditorTypeID).FlagField1 ' 20240827 Cleaned up business in placed in config instead of the flag. [paramID={2,20}]

            Dim typTaxCode As cls_Param
            ' The header's BasCategoryID serves as the TAX parameter ID, which gives the stored
            ' code and its rate.
            typTaxCode = typConnection.prmParameters.GetParamClass("TAX", typInvHeader.BasCategoryID)
            ReDim Preserve arrTaxDetail(0)
            arrTaxDetail(0) = New cls_ThaiTax_Detail
            With arrTaxDetail(0)
                .GLPeriodID = typGLPeriod.ID
                .TaxCategory = eThaiTaxCategory.eInvoice
                .TaxCodeID = typTaxCode.ID
                .GrossAmount = typInvHeader.NettAmount * -1
                .TaxAmount = typInvHeader.TaxAmount * -1
                ' Net is derived after negation, so it carries the same sign as gross and tax.
                .NetAmount = .GrossAmount - .TaxAmount
                .Percentage = typTaxCode.NumField1
                .DocTypeID = lDocRefTypeID
                .DocID = typInvHeader.ID
                .DocDate = typInvHeader.InvoiceDate
                .RefID = typInvHeader.CreditorID
                .RefCode = typInvHeader._Creditor.Code
                .RefName = typInvHeader._Creditor.Name
                .TaxIDCode = typCreditor.ABN
                .CompBranch = typCreditor.CompBranch
                .TxnDate = Now
                .Claimable = YesNoType.Yes
                .Overseas = typCreditor.IsOverseasCreditor
                .Individual = isCreditorIndividual
                .PNDType = ePNDType.NONE
                If bIsReverse Then
                    .Status = eThaiTaxStatus.ReversedInvalid
                Else
                    .Status = eThaiTaxStatus.OK
                End If
            End With

            ' 20250411 Tax Free
            If typInvHeader.BasGSTFreeAmount > 0 Then
                ' The tax-free code is the TAX parameter whose FlagField1 is "0". Its row carries
                ' no tax and a zero rate, and gross equals net. A tax-free amount of zero or less
                ' adds no row.
                typTaxCode = typConnection.prmParameters.GetParamClass("TAX", SearchParam_SortByTypes.FlagField1,
                                                                       "0")
                ' The array has exactly one element at this point, so ReDim Preserve to 1 keeps
                ' the first row and adds the second.
                ReDim Preserve arrTaxDetail(1)
                arrTaxDetail(1) = New cls_ThaiTax_Detail
                With arrTaxDetail(1)
                    .GLPeriodID = typGLPeriod.ID
                    .TaxCategory = eThaiTaxCategory.eInvoice
                    .TaxCodeID = typTaxCode.ID
                    .GrossAmount = typInvHeader.BasGSTFreeAmount * -1
                    .NetAmount = typInvHeader.BasGSTFreeAmount * -1
                    .TaxAmount = 0
                    .Percentage = 0
                    .DocTypeID = lDocRefTypeID
                    .DocID = typInvHeader.ID
                    .DocDate = typInvHeader.InvoiceDate
                    .RefID = typInvHeader.CreditorID
                    .RefCode = typInvHeader._Creditor.Code
                    .RefName = typInvHeader._Creditor.Name
                    .TaxIDCode = typCreditor.ABN
                    .CompBranch = typCreditor.CompBranch
                    .TxnDate = Now
                    .Claimable = YesNoType.Yes
                    .Overseas = typCreditor.IsOverseasCreditor
                    .Individual = isCreditorIndividual
                    .PNDType = ePNDType.NONE
                    If bIsReverse Then
                        .Status = eThaiTaxStatus.ReversedInvalid
                    Else
                        .Status = eThaiTaxStatus.OK
                    End If
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            arrTaxDetail = Nothing
        End Try
        Return arrTaxDetail
    End Function


    ''' <summary>
    ''' Creates one withholding detail per entry in the receipt's WithholdingTax list, all in the
    ''' given GL period and all tied to the receipt's customer. Payment and withheld amounts are
    ''' negated before net is derived, so a payment of 1000 with 30 withheld gives gross -1000, tax
    ''' -30 and net -970. Status is not assigned. No entries give an empty array; an exception gives
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetWTaxDetailFromCashReceipt(ByVal lDocRefTypeID As Long,
                                                        ByVal typCashReceipt As cls_FMS_CashReceiptsHeader,
                                                        ByVal lGLPeriodID As Long,
                                                        ByVal typConnection As IConnectionVars) As cls_ThaiTax_Detail()

        Dim arrTaxDetail() As cls_ThaiTax_Detail = New cls_ThaiTax_Detail() {}
        Try

            ReDim arrTaxDetail(-1)

            ' Get Debtor details
            Dim typDebtor As cls_Debtor = clsDebtor.GetDebtor(typCashReceipt.CustomerID, typConnection, True, False)
            ' Each pass grows the array to indx + 1 elements, so it ends with exactly Count
            ' elements.
            For indx = 0 To typCashReceipt.WithholdingTax.Count - 1
                ReDim Preserve arrTaxDetail(indx)
                arrTaxDetail(indx) = New cls_ThaiTax_Detail
                With arrTaxDetail(indx)
                    .GLPeriodID = lGLPeriodID
                    .TaxCategory = eThaiTaxCategory.eWithholding
                    .TaxCodeID = typCashReceipt.WithholdingTax(indx).TaxID
                    .GrossAmount = typCashReceipt.WithholdingTax(indx).PaymentAmount * -1
                    .TaxAmount = typCashReceipt.WithholdingTax(indx).WTAmount * -1
                    .NetAmount = .GrossAmount - .TaxAmount
                    .Percentage = typCashReceipt.WithholdingTax(indx).TaxRate
                    .DocTypeID = lDocRefTypeID
                    .DocID = typCashReceipt.ID
                    .DocDate = typCashReceipt.ReceiptDate
                    .RefID = typCashReceipt.CustomerID
                    .RefCode = typCashReceipt._CustomerCode
                    .RefName = typCashReceipt._CustomerName
                    .TaxIDCode = typDebtor.ABN
                    .CompBranch = typDebtor.CompBranch
                    .TxnDate = Now
                    .Claimable = YesNoType.Yes
                    .Overseas = typDebtor.OverseasDebtor
                    ' The only financial institute can provide us a cert of deduction for certain tax code
                    ' At the moment we hardcoded to Corporate
                    .Individual = YesNoType.No
                    ' PNDType is no longer individual, but its type of disbursement instead, which can be Prompt Payment or Cash Receipts -> Debtor -> CR5
                    .PNDType = ePNDType.NONE
                End With
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            arrTaxDetail = Nothing
        End Try
        Return arrTaxDetail
    End Function

    ''' <summary>
    ''' Works like the cash receipt version, but for a creditor payment and without negation: a
    ''' payment of 1000 with 30 withheld gives gross 1000, tax 30 and net 970. Individual comes from
    ''' the creditor type's FlagField1. PNDType comes from NumField1 of the WTAX_PNDTYPE parameter
    ''' chosen by the payment's withholding form. Status is not assigned.
    ''' </summary>
    Public Shared Function GetWTaxDetailFromCreditorPayment(ByVal lDocRefTypeID As Long,
                                                            ByVal typCreditorPayment As cls_FMS_CreditorPaymentsHeader,
                                                            ByVal lGLPeriodID As Long,
                                                            ByVal typConnection As IConnectionVars) As _
                                                                                    cls_ThaiTax_Detail()

        Dim arrTaxDetail() As cls_ThaiTax_Detail = New cls_ThaiTax_Detail() {}
        Try

            ReDim arrTaxDetail(-1)

            ' Get Creditor details
            Dim typCreditor As cls_Creditor = clsCreditor.GetCreditor(typCreditorPayment.CreditorID, typConnection, False)
            Dim typCreditorType As cls_Param = clsParamVar.GetClass(typConnection, "CREDITOR_TYPE", ReturnTypes.ID,
                                                                    typCreditor.CreditorTypeID, False)
            For indx = 0 To typCreditorPayment.WithholdingTax.Count - 1

                ReDim Preserve arrTaxDetail(indx)
                arrTaxDetail(indx) = New cls_ThaiTax_Detail
                With arrTaxDetail(indx)
                    .GLPeriodID = lGLPeriodID
                    .TaxCategory = eThaiTaxCategory.eWithholding
                    .TaxCodeID = typCreditorPayment.WithholdingTax(indx).TaxID
                    .GrossAmount = typCreditorPayment.WithholdingTax(indx).PaymentAmount
                    .TaxAmount = typCreditorPayment.WithholdingTax(indx).WTAmount
                    .NetAmount = .GrossAmount - .TaxAmount
                    .Percentage = typCreditorPayment.WithholdingTax(indx).TaxRate
                    .DocTypeID = lDocRefTypeID
                    .DocID = typCreditorPayment.ID
                    .DocDate = typCreditorPayment.PaymentDate
                    .RefID = typCreditor.ID
                    .RefCode = typCreditor.Code
                    ' A non-empty lodgement reference is used as the reference name instead of the
                    ' creditor's name.
                    If typCreditor.LodgementReference = "" Then
                        .RefName = typCreditor.Name
                    Else
                        .RefName = typCreditor.LodgementReference
                    End If
                    .TaxIDCode = typCreditor.ABN
                    .CompBranch = typCreditor.CompBranch
                    .TxnDate = Now
                    .Claimable = YesNoType.Yes
                    .Overseas = typCreditor.IsOverseasCreditor
                    .Individual = typCreditorType.FlagField1 ' 20240827 Cleaned up business in placed in config instead of the flag. [paramID={2,19}]
                    .PNDType = clsParamVar.GetEnum(typConnection, "WTAX_PNDTYPE", typCreditorPayment.WithholdingTaxForm.PNDTypeID, ReturnTypes.NumField1, False) ' 20240827 Cleaned up business in placed in config instead of the flag. [paramID={2,19}]
                End With
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            arrTaxDetail = Nothing
        End Try
        Return arrTaxDetail
    End Function

    ''' <summary>
    ''' Rewrites all tax rows of a prompt payment as one batch. The batch first deletes every row
    ''' for the prompt payment reference type and this payment's ID. It then inserts one row per tax
    ''' line, followed by one row per withholding entry. The batch goes to ExecTransaction once. If
    ''' either converter returns Nothing, reading its Length throws, nothing is executed and the
    ''' method returns False.
    ''' </summary>
    Public Shared Function SaveThaiTaxDetail_PromptPayment(ByVal typFMS_PromptPayment As cls_FMS_PromptPayment,
                                                           ByVal typConnection As IConnectionVars) As Boolean

        Dim bSucceeded As Boolean = False

        Try
            Dim sSQL As String = ""
            ' This must run before the converters and the delete, because all of them read
            ' _lDocRefTypeID_PromptPayment and GetWTaxDetailFromPromptPayment does not load it.
            SetCommonVariables(typConnection)


            Dim iCount As Integer = 0
            Dim typTaxDetail(), typWTaxDetail() As cls_ThaiTax_Detail
            typTaxDetail = GetTaxDetailFromPromptPayment(typFMS_PromptPayment, typConnection)
            typWTaxDetail = GetWTaxDetailFromPromptPayment(typFMS_PromptPayment, typConnection)
            ' The delete comes first so that the following inserts replace the rows from any
            ' earlier save.
            sSQL = sSQL & GetSQL_Delete_ThaiTax_Detail(_lDocRefTypeID_PromptPayment, typFMS_PromptPayment.ID, typConnection)
            For iCount = 0 To typTaxDetail.Length - 1
                sSQL = sSQL & GetSQL_Insert_ThaiTax_Detail(typTaxDetail(iCount), typConnection) & vbNewLine
            Next
            For iCount = 0 To typWTaxDetail.Length - 1
                sSQL = sSQL & GetSQL_Insert_ThaiTax_Detail(typWTaxDetail(iCount), typConnection) & vbNewLine
            Next

            ' The ExecTransaction result is returned as it is; this method reports nothing itself
            ' when it is False.
            bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return bSucceeded

    End Function

    ''' <summary>
    ''' Marks every row of the prompt payment as cancelled and not claimable through the
    ''' document-level cancel statement, rather than deleting the rows.
    ''' </summary>
    Public Shared Function CancelThaiTaxDetail_PromptPayment(ByVal typFMS_PromptPayment As cls_FMS_PromptPayment,
                                                             ByVal typConnection As IConnectionVars) As Boolean

        Dim bSucceeded As Boolean = False

        Try
            Dim sSQL As String = ""
            SetCommonVariables(typConnection)

            sSQL = sSQL & GetSQL_Cancel_ThaiTax_Detail(_lDocRefTypeID_PromptPayment, typFMS_PromptPayment.ID, typConnection)
            bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return bSucceeded

    End Function


    ''' <summary>
    ''' Creates one tax detail per prompt payment line whose BASCategoryID is not 0, so the array
    ''' can be shorter than the number of lines. Each detail uses the line's own amounts and texts.
    ''' Net is Amount minus GSTAmount, so 107 and 7 give 100. The header supplies the period, date,
    ''' payee tax ID and branch. An exception returns Nothing.
    ''' </summary>
    Public Shared Function GetTaxDetailFromPromptPayment(ByVal typPromptPayment As cls_FMS_PromptPayment,
                                                         ByVal typConnection As IConnectionVars) As cls_ThaiTax_Detail()

        ' 20130604 Use PromptPaymentLine info for TaxDetaiLine instead of PromptPayment Header
        Dim arrTaxDetail() As cls_ThaiTax_Detail
        Try
            SetCommonVariables(typConnection)
            ReDim arrTaxDetail(-1)

            Dim dtPromptPaymentLine As DataTable
            Dim lNextIndex As Integer
            Dim typTaxCode As cls_Param

            dtPromptPaymentLine = clsPromptPaymentLine.GetPromptPaymentLinesDataset(typPromptPayment.ID, typConnection).Tables(0)
            With dtPromptPaymentLine
                For indx As Integer = 0 To .Rows.Count - 1
                    If .Rows(indx).Item("BASCategoryID") <> 0 Then
                        lNextIndex = arrTaxDetail.Length
                        ReDim Preserve arrTaxDetail(lNextIndex)
                        arrTaxDetail(lNextIndex) = New cls_ThaiTax_Detail
                        ' The line's BASCategoryID is looked up as the TAX parameter, which gives
                        ' the stored code ID and the rate from NumField1.
                        typTaxCode = typConnection.prmParameters.GetParamClass("TAX", CLng(.Rows(indx).Item("BASCategoryID")))
                        With arrTaxDetail(lNextIndex)
                            .GLPeriodID = typPromptPayment.GLPeriodID
                            .TaxCategory = eThaiTaxCategory.eInvoice
                            .TaxCodeID = typTaxCode.ID
                            .GrossAmount = CDbl(dtPromptPaymentLine.Rows(indx).Item("Amount"))
                            .TaxAmount = CDbl(dtPromptPaymentLine.Rows(indx).Item("GSTAmount"))
                            .NetAmount = CDbl(dtPromptPaymentLine.Rows(indx).Item("Amount") - dtPromptPaymentLine.Rows(indx).Item("GSTAmount"))
                            .Percentage = typTaxCode.NumField1
                            .DocTypeID = _lDocRefTypeID_PromptPayment
                            .DocID = typPromptPayment.ID
                            .DocDate = typPromptPayment.PaymentDate
                            ' RefID is fixed at 0, and the line's Reference and Description
                            ' columns fill the reference code and name.
                            .RefID = 0
                            .RefCode = dtPromptPaymentLine.Rows(indx).Item("Reference").ToString
                            .RefName = dtPromptPaymentLine.Rows(indx).Item("Description").ToString
                            .TaxIDCode = typPromptPayment.TaxID ' 20130604 TaxIDCode field created here is to capture the Prompt Payment's Payee ID
                            .CompBranch = typPromptPayment.CompBranch
                            .TxnDate = Now
                            .Claimable = YesNoType.Yes
                            .Overseas = YesNoType.No
                            .PNDType = ePNDType.NONE
                            .Individual = YesNoType.No
                            .Status = eThaiTaxStatus.OK
                        End With
                    End If
                Next
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            arrTaxDetail = Nothing
        End Try
        Return arrTaxDetail

    End Function

    ''' <summary>
    ''' Creates one unnegated withholding detail per entry in the payment's WithholdingTax list, so
    ''' a payment of 500 with 15 withheld gives net 485. The withholding form supplies the tax ID,
    ''' branch and PND type. This relies on _lDocRefTypeID_PromptPayment having been loaded by an
    ''' earlier SetCommonVariables call; otherwise DocTypeID is written as 0.
    ''' </summary>
    Public Shared Function GetWTaxDetailFromPromptPayment(ByVal typPromptPayment As cls_FMS_PromptPayment,
                                                          ByVal typConnection As IConnectionVars) As cls_ThaiTax_Detail()

        Dim arrTaxDetail() As cls_ThaiTax_Detail
        Try
            ReDim arrTaxDetail(-1)

            For indx As Integer = 0 To typPromptPayment.WithholdingTax.Count - 1
                ReDim Preserve arrTaxDetail(indx)
                arrTaxDetail(indx) = New cls_ThaiTax_Detail
                With arrTaxDetail(indx)
                    .GLPeriodID = typPromptPayment.GLPeriodID
                    .TaxCategory = eThaiTaxCategory.eWithholding
                    .TaxCodeID = typPromptPayment.WithholdingTax(indx).TaxID
                    .GrossAmount = typPromptPayment.WithholdingTax(indx).PaymentAmount
                    .TaxAmount = typPromptPayment.WithholdingTax(indx).WTAmount
                    .NetAmount = .GrossAmount - .TaxAmount
                    .Percentage = typPromptPayment.WithholdingTax(indx).TaxRate
                    .DocTypeID = _lDocRefTypeID_PromptPayment
                    .DocID = typPromptPayment.ID
                    .DocDate = typPromptPayment.PaymentDate
                    ' Unlike the tax lines, which use 0, the withholding rows store the prompt
                    ' payment's own ID as RefID.
                    .RefID = typPromptPayment.ID
                    .RefCode = ""
                    .RefName = typPromptPayment.PayeeName
                    .TaxIDCode = typPromptPayment.WithholdingTaxForm.TaxID
                    .CompBranch = typPromptPayment.WithholdingTaxForm.CompBranch
                    .TxnDate = Now
                    .Claimable = YesNoType.Yes
                    .Overseas = YesNoType.No
                    ' D16224 Thai Tax Report: records without a company branch are individuals.
                    .Individual = clsCommonFunctions.BooleanToYesNo(typPromptPayment.WithholdingTaxForm.CompBranch = "", typConnection)
                    ' PNDType is NumField1 of the WTAX_PNDTYPE parameter selected by the form's
                    ' PNDTypeID, returned as the enum.
                    .PNDType = clsParamVar.GetEnum(typConnection, "WTAX_PNDTYPE", typPromptPayment.WithholdingTaxForm.PNDTypeID, ReturnTypes.NumField1, False) ' 20240827 Cleaned up business in placed in config instead of the flag. [paramID={2,19}]
                End With

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            arrTaxDetail = Nothing
        End Try
        Return arrTaxDetail
    End Function

    ''' <summary>
    ''' Turns a bank reconciliation extra into tax details that have no source document, so DocID
    ''' and RefID are 0. It returns an empty array, without a message, when BAS_CategoryID is 0 or
    ''' no GL period exists for TranDate. Otherwise the first row uses BAS_CategoryID directly as
    ''' TaxCodeID, together with the given rate. A positive BasGSTFreeAmount adds a second, tax-free
    ''' row under lDefaultTaxFreeID. Amounts keep their sign, and Status is not assigned.
    ''' </summary>
    Public Shared Function GetTaxDetailFromBankRecExtra(ByVal typReconciliationExtra As cls_FMS_ReconciliationExtra,
                                                        ByVal lDocTypeID As Long,
                                                        ByVal lDefaultTaxFreeID As Long,
                                                        ByVal typConnection As IConnectionVars) As cls_ThaiTax_Detail()
        Dim arrTaxDetail() As cls_ThaiTax_Detail = New cls_ThaiTax_Detail() {}
        Try
            Dim typPeriod As New cls_FMS_GL_Calendar
            Dim lNextIndex As Integer

            If typReconciliationExtra.BAS_CategoryID = 0 Then
                Return arrTaxDetail
            End If
            If Not clsGL_CalendarFunction.GetGLPeriodID(typReconciliationExtra.TranDate, typPeriod, True, typConnection, eGLPeriodStatusField.GLStatus) Then
                Return arrTaxDetail
            End If

            ReDim Preserve arrTaxDetail(0)

            lNextIndex = 0
            arrTaxDetail(lNextIndex) = New cls_ThaiTax_Detail
            With arrTaxDetail(lNextIndex)
                .GLPeriodID = typPeriod.ID
                .TaxCategory = eThaiTaxCategory.eInvoice
                .TaxCodeID = typReconciliationExtra.BAS_CategoryID
                .GrossAmount = typReconciliationExtra.Amount
                .TaxAmount = typReconciliationExtra.TaxAmount
                ' Net is gross minus tax, so an amount of 214 with tax 14 gives net 200.
                .NetAmount = .GrossAmount - .TaxAmount
                .Percentage = typReconciliationExtra.TaxRate
                .DocTypeID = lDocTypeID
                .DocID = 0
                .DocDate = typReconciliationExtra.TranDate
                .RefID = 0
                .RefCode = typReconciliationExtra.RefCode
                .RefName = typReconciliationExtra.RefName
                .TaxIDCode = typReconciliationExtra.ABN
                .CompBranch = typReconciliationExtra.CompBranch
                .TxnDate = Now
                .Claimable = YesNoType.Yes
                .Overseas = YesNoType.No
                .Individual = YesNoType.No
                .PNDType = ePNDType.NONE
            End With

            ' 20250411 Tax Free
            If typReconciliationExtra.BasGSTFreeAmount > 0 Then
                ' The first row already fills index 0, so ReDim Preserve to 1 keeps it and makes
                ' room for the tax-free row.
                ReDim Preserve arrTaxDetail(1)

                lNextIndex = 1
                arrTaxDetail(lNextIndex) = New cls_ThaiTax_Detail
                With arrTaxDetail(lNextIndex)
                    .GLPeriodID = typPeriod.ID
                    .TaxCategory = eThaiTaxCategory.eInvoice
                    .TaxCodeID = lDefaultTaxFreeID
                    .GrossAmount = typReconciliationExtra.BasGSTFreeAmount
                    .TaxAmount = 0
                    .NetAmount = typReconciliationExtra.BasGSTFreeAmount
                    .Percentage = 0
                    .DocTypeID = lDocTypeID
                    .DocID = 0
                    .DocDate = typReconciliationExtra.TranDate
                    .RefID = 0
                    .RefCode = typReconciliationExtra.RefCode
                    .RefName = typReconciliationExtra.RefName
                    .TaxIDCode = typReconciliationExtra.ABN
                    .CompBranch = typReconciliationExtra.CompBranch
                    .TxnDate = Now
                    .Claimable = YesNoType.Yes
                    .Overseas = YesNoType.No
                    .Individual = YesNoType.No
                    .PNDType = ePNDType.NONE
                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            arrTaxDetail = Nothing
        End Try
        Return arrTaxDetail

    End Function

    ''' <summary>
    ''' Records a cancelled invoice's tax details as new rows. It looks up the cancel reason and the
    ''' translated cancelled label, then loads the invoice. When the invoice total is non-zero, it
    ''' regenerates the details under the credit-note or invoice reference type, chosen by record
    ''' type. Each detail is marked cancelled and given the note "label: reason", and all inserts
    ''' run in one ExecSQL call. Zero-total invoices, service invoices and service credit notes
    ''' produce no details.
    ''' </summary>
    Public Shared Function InsertCancelledInvoice(ByVal lInvoiceID As Long,
                                                  ByVal lCancelReasonID As Long,
                                                  ByVal typConnection As IConnectionVars) As Boolean
        Dim bSucceeded As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim typInvoice As cls_FMS_InvoiceHeader
            Dim arrTaxDetail() As cls_ThaiTax_Detail = New cls_ThaiTax_Detail() {}
            Dim sCancelReason As String = typConnection.prmParameters.GetParamClass("INV_CANCEL_REASON", lCancelReasonID).Description
            ' The label is the Description of the TRANSLATIONS parameter whose value field is
            ' Cancelled, so the note follows the configured wording.
            Dim sCancelStatus As String = typConnection.prmParameters.GetParamClass("TRANSLATIONS", SearchParam_SortByTypes.ValueField, "Cancelled").Description
            ' The record-type comparisons and converter calls below read the cached IDs and
            ' _typBASVars, so this call has to precede them.
            SetCommonVariables(typConnection)

            typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)

            ' A zero total skips conversion and leaves the empty array, so the loop below builds
            ' no statements.
            If typInvoice.TotalAmount <> 0 Then
                ' 20130130 Get Record Type instead of direct amount to tell between CNote, Oracle is SrvAmount < 0
                If typInvoice.Type_InvCred = _lRecordTypeCreditNote Then

                    ' Credit notes are stored under the credit note reference type, and both
                    ' branches generate non-reversal amounts.
                    arrTaxDetail = GetTaxDetailFromInvoice(_typBASVars, _lDocRefTypeID_CreditNote, typInvoice, False, typConnection)

                ElseIf typInvoice.Type_InvCred <> _lRecordTypeServiceInvoice And
                    typInvoice.Type_InvCred <> _lRecordTypeServiceCreditNote Then
                    ' Any record type other than credit note, service invoice or service credit
                    ' note is handled as an ordinary invoice.
                    arrTaxDetail = GetTaxDetailFromInvoice(_typBASVars, _lDocRefTypeID_Invoice, typInvoice, False, typConnection)

                End If
            End If

            ' Nothing comes only from an exception inside GetTaxDetailFromInvoice, which has
            ' already reported it. This method then returns True without inserting anything.
            If arrTaxDetail Is Nothing Then
                Return True
            End If

            For iCount As Integer = 0 To arrTaxDetail.Length - 1
                arrTaxDetail(iCount).Status = eThaiTaxStatus.Cancelled
                ' A translated label of Cancelled and a reason of Wrong customer give the note
                ' "Cancelled: Wrong customer".
                arrTaxDetail(iCount).Notes = sCancelStatus & ": " & sCancelReason
                sSQL = sSQL & GetSQL_Insert_ThaiTax_Detail(arrTaxDetail(iCount), typConnection) & vbNewLine & vbNewLine
            Next
            ' All inserts go to a single ExecSQL call, not to ExecTransaction as in the prompt
            ' payment save.
            bSucceeded = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bSucceeded Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bSucceeded

    End Function

End Class
