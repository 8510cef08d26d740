' Converts a posted creditor service invoice into a tax invoice. It reverses the service invoice
' with a credit note and posts a new tax invoice in its place. ConvertServiceInvoiceToTaxInvoice
' loads and checks the source invoice and reads settings into shared fields: the auto-numbering
' flag, and the GL pairs and tax invoice type from SetVariables. It then builds both documents as
' edited clones through GetCreditNotes and GetTaxInvoice. The credit note is inserted and posted,
' then the tax invoice, then the source is flagged as converted, each step running only if the one
' before returned True.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Every member is Shared, so the cached settings in these fields outlive a single call and are not
''' tied to the typConnection passed in.
''' </summary>
Public Class clsCreditor_ServiceInvoiceConversion
#Region "Global Variables"
    ''' <summary>
    ''' "CREDITOR" defaults, created on the first conversion and reused afterwards; read only for
    ''' the closed-period rule.
    ''' </summary>
    Private Shared _typDefaultCreditorValueVar As clsDefaultValueVar
    ''' <summary>
    ''' "CREDITOR_INVOICE" defaults, created lazily like the field above and read for
    ''' AUTO_CREDITORINVOICENO.
    ''' </summary>
    Private Shared _typDefaultCreditorInvoice As clsDefaultValueVar

    ''' <summary>
    ''' Set only by ConvertServiceInvoiceToTaxInvoice; when False, the credit note's number and the
    ''' converted source's stored number both get a "*" prefix.
    ''' </summary>
    Private Shared _bAutoInvoice As Boolean

    ''' <summary>
    ''' Service-invoice tax GL pair filled by SetVariables; a distribution matching both values is
    ''' treated as the tax line to move. Zero means not yet loaded.
    ''' </summary>
    Private Shared _lServiceInvoice_GL_TaxAccount As Long = 0
    Private Shared _lServiceInvoice_GL_Location As Long = 0

    ''' <summary>
    ''' Target GL pair that matched tax distributions are moved to on the new tax invoice.
    ''' </summary>
    Private Shared _lTaxInvoice_GL_TaxAccount As Long = 0
    Private Shared _lTaxInvoice_GL_Location As Long = 0

    ''' <summary>
    ''' Document reference type ID stamped on both the credit note and the tax invoice.
    ''' </summary>
    Private Shared _lDocReferenceTypeID_TaxInvoice As Long = 0

#End Region
#Region "GET Methods"
    ''' <summary>
    ''' Fills the four GL fields from the general ledger client and the tax invoice type ID, then
    ''' checks each in turn; the first value below 1 shows its own message and leaves the result
    ''' False, so True means all five are at least 1.
    ''' </summary>
    Private Shared Function SetVariables(typConnection As IConnectionVars) As Boolean
        SetVariables = False
        Try
            gcsiClient.GeneralLedger.SetCreditorService_GLDetails(_lServiceInvoice_GL_TaxAccount, _lServiceInvoice_GL_Location)
            gcsiClient.GeneralLedger.SetCreditorTax_GLDetails(_lTaxInvoice_GL_TaxAccount, _lTaxInvoice_GL_Location)

            If _lServiceInvoice_GL_TaxAccount < 1 Then
                typConnection.chlHandler.MLMsg_Handler("ServiceTaxAccount_1", MsgBoxStyle.Exclamation)
                Exit Try
            End If
            If _lServiceInvoice_GL_Location < 1 Then
                typConnection.chlHandler.MLMsg_Handler("ServiceTaxAccount_2", MsgBoxStyle.Exclamation)
                Exit Try
            End If

            If _lTaxInvoice_GL_TaxAccount < 1 Then
                typConnection.chlHandler.MLMsg_Handler("TaxAccount_1", MsgBoxStyle.Exclamation)
                Exit Try
            End If
            If _lTaxInvoice_GL_Location < 1 Then
                typConnection.chlHandler.MLMsg_Handler("TaxAccount_2", MsgBoxStyle.Exclamation)
                Exit Try
            End If

            ' Val turns a non-numeric lookup result into 0, which the check below then rejects.
            _lDocReferenceTypeID_TaxInvoice = CLng(Val(clsCreditorInvoiceTypeVar.GetValue(e_Creditor_Invoice_Type.Creditor_Tax_Invoice, ReturnTypes.ID, typConnection).ToString()))

            If _lDocReferenceTypeID_TaxInvoice < 1 Then
                typConnection.chlHandler.MLMsg_Handler("clsCreditor_ServiceInvoiceConversion_4", MsgBoxStyle.Exclamation)
                Exit Try
            End If


            SetVariables = True
        Catch ex As Exception
            ' An exception leaves the result False, so callers stop as for a failed check.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds reversing distributions: each amount is negated and ID and CreditorInvoiceID are
    ''' zeroed, so no link to the source rows is carried. On exception an empty array is returned.
    ''' </summary>
    Private Shared Function GetCreditNotesDistributions(typInvoiceDistributions As cls_FMS_CreditorInvoiceDist(), typConnection As IConnectionVars) As cls_FMS_CreditorInvoiceDist()
        GetCreditNotesDistributions = Array.Empty(Of cls_FMS_CreditorInvoiceDist)()
        Try
            ' Array.Clone returns Object, so CType restores the typed array.
            Dim typNewInvoiceDistributions As cls_FMS_CreditorInvoiceDist() = CType(typInvoiceDistributions.Clone(), cls_FMS_CreditorInvoiceDist())

            ' GET Invoice Distributions
            For iCount = 0 To typNewInvoiceDistributions.Count - 1

                With typNewInvoiceDistributions(iCount)
                    ' A distribution of 250.00 becomes -250.00, so the credit note's lines cancel
                    ' the source's.
                    .Amount *= -1
                    .ID = 0
                    .CreditorInvoiceID = 0

                End With
            Next
            GetCreditNotesDistributions = typNewInvoiceDistributions
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds the credit note from a clone of the service invoice. It flags it as a credit note
    ''' linked back to the source ID, dates it to the conversion date, negates the header amounts
    ''' and distributions, blanks the reference, document, notes and order link, and sets posted
    ''' status. On exception a new empty invoice is returned.
    ''' </summary>
    Private Shared Function GetCreditNotes(typInvoice As cls_FMS_CreditorInvoice, dteCreditNotesDate As Date, typConnection As IConnectionVars) As cls_FMS_CreditorInvoice
        GetCreditNotes = New cls_FMS_CreditorInvoice
        Try
            Dim typNewInvoice As New cls_FMS_CreditorInvoice



            typNewInvoice = typInvoice.Clone()

            With typNewInvoice
                ._AutoInvoiceNo = _bAutoInvoice


                .AdjustNoteFlag = eCreditorInvoiceRecType.Creditnote
                If Not _bAutoInvoice Then
                    ' With manual numbering "INV100" becomes "*INV100"; with auto numbering the
                    ' number is left as cloned.
                    .InvoiceNo = String.Concat("*", .InvoiceNo)
                End If

                ' The clone still carries the source ID at this point, which becomes the credit
                ' note's back link.
                .AdjustNoteInvoiceID = .ID
                .InvoiceDate = dteCreditNotesDate
                .DueDate = dteCreditNotesDate

                .DocReferenceID = 0
                .DocReferenceTypeID = _lDocReferenceTypeID_TaxInvoice

                ' Gross 110 with tax 10 becomes -110 and -10, mirroring the sign change made on
                ' the distributions.
                .GrossAmount *= -1
                .TaxAmount *= -1
                .Discount *= -1
                .NettAmount *= -1
                .BasGSTFreeAmount *= -1

                .Reference = ""
                .InvoiceDoc = ""
                .Notes = ""
                .PurchaseOrderID = 0

                .EnteredDate = Now
                .EnteredByID = typConnection.chlHandler.UserID

                .LastUpdatedByID = typConnection.chlHandler.UserID
                .StatusID = clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.PostedInvoice, typConnection)

                ' GET Invoice Distributions
                .InvoiceDistributions = GetCreditNotesDistributions(.InvoiceDistributions, typConnection)

                ' NoValue is the state ConvertServiceInvoiceToTaxInvoice rejects on a source as
                ' not yet updated; clsUpdate.UpdateInvoice is run on this document after insert.
                .InvoiceUpdated = YesNoType.NoValue

            End With

            GetCreditNotes = typNewInvoice

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds the tax invoice as a clone that keeps the source's number, amounts (with their
    ''' original sign) and reference. Only the record type, dates, document type, status, audit
    ''' fields and tax distributions change. On exception a new empty invoice is returned.
    ''' </summary>
    Private Shared Function GetTaxInvoice(typServiceInvoice As cls_FMS_CreditorInvoice, dteTaxInvoiceDate As Date, typConnection As IConnectionVars) As cls_FMS_CreditorInvoice
        GetTaxInvoice = New cls_FMS_CreditorInvoice
        Try

            Dim typNewInvoice As New cls_FMS_CreditorInvoice


            typNewInvoice = typServiceInvoice.Clone()

            With typNewInvoice
                .AdjustNoteFlag = eCreditorInvoiceRecType.Invoice
                ._AutoInvoiceNo = _bAutoInvoice
                .InvoiceDate = dteTaxInvoiceDate
                .DueDate = dteTaxInvoiceDate

                .DocReferenceTypeID = _lDocReferenceTypeID_TaxInvoice
                .InvoiceUpdated = YesNoType.NoValue

                .EnteredDate = Now
                .EnteredByID = typConnection.chlHandler.UserID

                .LastUpdatedByID = typConnection.chlHandler.UserID
                .StatusID = clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.PostedInvoice, typConnection)

                ' get invoice distributions
                .InvoiceDistributions = GetTaxInvoiceDistributions(.InvoiceDistributions, typConnection)
            End With

            ' If no tax distribution was found, InvoiceDistributions is an empty array here, which
            ' the caller treats as failure before any write.
            GetTaxInvoice = typNewInvoice

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Copies service invoice lines, clearing NumField1, both date fields, the header link and the
    ''' notes of each line.
    ''' </summary>
    Private Shared Function GetTaxInvoiceLines(typServiceInvoiceLines As cls_FMS_InvoiceLines(), typConnection As IConnectionVars) As cls_FMS_InvoiceLines()
        GetTaxInvoiceLines = Array.Empty(Of cls_FMS_InvoiceLines)()
        Try
            Dim typNewServiceInvoiceLines As cls_FMS_InvoiceLines() = CType(typServiceInvoiceLines.Clone(), cls_FMS_InvoiceLines())

            ' GET Service Invoice Lines
            For iCount = 0 To typNewServiceInvoiceLines.Count - 1

                With typNewServiceInvoiceLines(iCount)
                    .NumField1 = 0
                    .DateField1 = Nothing
                    .DateField2 = Nothing

                    .InvoiceHeaderID = 0

                    .Notes = ""

                    For iSubline = 0 To .InvoiceSublines.Count - 1
                        With .InvoiceSublines(iSubline)
                        End With
                    Next

                End With

            Next

            GetTaxInvoiceLines = typNewServiceInvoiceLines

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function
    ''' <summary>
    ''' Copies the distributions, moving each one on the service tax pair to the tax invoice pair
    ''' and zeroing every ID and parent link. With service pair 50/3 and tax pair 60/3, a line on
    ''' 50/3 becomes 60/3 while 50/4 stays unchanged. When nothing matches, a message is shown and
    ''' an empty array returned.
    ''' </summary>
    Private Shared Function GetTaxInvoiceDistributions(typServiceInvoiceDistributions As cls_FMS_CreditorInvoiceDist(), typConnection As IConnectionVars) As cls_FMS_CreditorInvoiceDist()
        GetTaxInvoiceDistributions = Array.Empty(Of cls_FMS_CreditorInvoiceDist)()
        Try
            Dim typNewServiceInvoiceDistributions As cls_FMS_CreditorInvoiceDist() = CType(typServiceInvoiceDistributions.Clone(), cls_FMS_CreditorInvoiceDist())


            ' Reloads only when either tax account is still below 1; otherwise the values cached
            ' by an earlier call are reused.
            If _lServiceInvoice_GL_TaxAccount < 1 OrElse _lTaxInvoice_GL_TaxAccount < 1 Then
                If SetVariables(typConnection) = False Then
                    Exit Try
                End If
            End If

            Dim bFound As Boolean = False

            ' GET Invoice Distributions
            For iCount = 0 To typNewServiceInvoiceDistributions.Count - 1
                With typNewServiceInvoiceDistributions(iCount)
                    ' Both account and location must match; an account match alone leaves the line
                    ' on its original accounts.
                    If .GL_AccountID = _lServiceInvoice_GL_TaxAccount AndAlso .GL_LocationID = _lServiceInvoice_GL_Location Then

                        .GL_AccountID = _lTaxInvoice_GL_TaxAccount
                        .GL_LocationID = _lTaxInvoice_GL_Location

                        bFound = True
                    End If

                    .ID = 0
                    .CreditorInvoiceID = 0
                End With


            Next

            If bFound = False Then
                typConnection.chlHandler.MLMsg_Handler("clsCreditor_ServiceInvoiceConversion_2", MsgBoxStyle.Critical)
                Exit Try
            End If

            GetTaxInvoiceDistributions = typNewServiceInvoiceDistributions

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Converts one service invoice and returns True only if every step succeeded; lTaxInvoiceID is
    ''' written only on success. With bInGlobalTransaction True no transaction is begun, committed
    ''' or rolled back here, so undoing a False result is left to the caller's transaction.
    ''' </summary>
    Public Shared Function ConvertServiceInvoiceToTaxInvoice(lInvoiceID As Long, dteTaxInvoiceDate As Date, ByRef lTaxInvoiceID As Long, bInGlobalTransaction As Boolean, typConnection As IConnectionVars) As Boolean
        ConvertServiceInvoiceToTaxInvoice = False
        Dim tranStarted As Boolean = False

        Try
            ' Lazy creation; later calls reuse the first instance even when a different
            ' typConnection is passed.
            If _typDefaultCreditorValueVar Is Nothing Then
                _typDefaultCreditorValueVar = New clsDefaultValueVar(typConnection, "CREDITOR")
            End If

            ' The closed-period check runs only when the CREDITOR default equals the Yes ID; a
            ' closed period for the tax invoice date ends with False.
            If _typDefaultCreditorValueVar.GetValue_DefaultValue("CREDITOR_DISALLOW_TRANSACTION_TO_CLOSED_PERIODS") = clsYesNoVar.GetValue(typConnection, YesNoType.Value_Yes, ReturnTypes.ID) Then

                If clsGL_ValidatePeriod.IsClosePeriod(dteTaxInvoiceDate, eGLPeriodStatusField.FMS_GLStatusID, "Tax Invoice Date", typConnection, False) Then Exit Try

            End If

            Dim typNewServiceInvoice As cls_FMS_CreditorInvoice

            ' GET Invoice
            typNewServiceInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(lInvoiceID, typConnection, True, True)
            ' An ID below 1 means the invoice was not loaded.
            If typNewServiceInvoice.ID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("clsCreditor_ServiceInvoiceConversion_1", MsgBoxStyle.Critical)
                Exit Try
            End If

            ' Only records flagged as service invoices may be converted.
            If typNewServiceInvoice.AdjustNoteFlag <> eCreditorInvoiceRecType.ServiceInvoice Then
                typConnection.chlHandler.MLMsg_Handler("clsCreditor_ServiceInvoiceConversion_2", MsgBoxStyle.Critical)
                Exit Try
            End If

            ' FlagField3 = Yes is what UpdateConvertedFlag writes, so an invoice converted earlier
            ' is refused here.
            If typNewServiceInvoice.FlagField3 = YesNoType.Value_Yes Then
                typConnection.chlHandler.MLMsg_Handler("clsCreditor_ServiceInvoiceConversion_3", MsgBoxStyle.Exclamation)
                Exit Try
            End If

            ' A source still marked NoValue is refused.
            If typNewServiceInvoice.InvoiceUpdated = YesNoType.NoValue Then
                typConnection.chlHandler.MLMsg_Handler("clsCreditor_ServiceInvoiceConversion_5", MsgBoxStyle.Exclamation)
                Exit Try
            End If

            If _typDefaultCreditorInvoice Is Nothing Then
                _typDefaultCreditorInvoice = New clsDefaultValueVar(typConnection, "CREDITOR_INVOICE")
            End If

            ' Val maps a non-numeric setting to 0, which then compares unequal to the Yes ID and
            ' gives manual numbering.
            _bAutoInvoice = CInt(Val(_typDefaultCreditorInvoice.GetValue("AUTO_CREDITORINVOICENO", EnumReturnValue.NumField1))) = clsYesNoVar.GetValue(typConnection, YesNoType.Value_Yes, ReturnTypes.ID)

            ' Must run before GetCreditNotes, which stamps _lDocReferenceTypeID_TaxInvoice on the
            ' credit note.
            If SetVariables(typConnection) = False Then Exit Try


            Dim clsUpdate As New clsCreditorInvoiceUpdate(typConnection) 'clsCreditorInvoiceUpdate
            Dim typStockUpdateVariables As New clsCreditorInvoiceUpdate_Variables(typConnection)
            ' Checked before any write so a configuration problem ends the call with nothing
            ' stored.
            If clsCreditorInvoiceUpdate.ValidateVariables(typStockUpdateVariables, typConnection) = False Then Exit Try


            Dim typCreditNotes As cls_FMS_CreditorInvoice
            ' Both documents are built from the same loaded source and before the transaction
            ' begins.
            typCreditNotes = GetCreditNotes(typNewServiceInvoice, dteTaxInvoiceDate, typConnection)

            Dim typTaxInvoice As cls_FMS_CreditorInvoice
            typTaxInvoice = GetTaxInvoice(typNewServiceInvoice, dteTaxInvoiceDate, typConnection)
            ' An empty distribution list means no tax line was mapped, so the call ends before
            ' touching the database.
            If typTaxInvoice.InvoiceDistributions Is Nothing OrElse typTaxInvoice.InvoiceDistributions.Length = 0 Then Exit Try


            ' In a global transaction the result is set True only so the chained steps below run.
            If bInGlobalTransaction = True Then
                ConvertServiceInvoiceToTaxInvoice = True
            Else
                ' tranStarted records that this call owns the transaction, for the rollback in the
                ' Catch block.
                ConvertServiceInvoiceToTaxInvoice = typConnection.dbcConnector.BeginTransaction
                tranStarted = ConvertServiceInvoiceToTaxInvoice
            End If
            '----------------------------------------------------------
            ' Insert Credit notes 
            If ConvertServiceInvoiceToTaxInvoice = True Then ConvertServiceInvoiceToTaxInvoice = clsCreditorInvoice.InsertFMS_CreditorInvoice(typCreditNotes, typConnection, True)
            '----------------------------------------------------------

            ' Update Ledger
            If ConvertServiceInvoiceToTaxInvoice = True Then ConvertServiceInvoiceToTaxInvoice = clsUpdate.UpdateInvoice(typStockUpdateVariables, typCreditNotes.ID, True, typConnection, Nothing, False)

            '----------------------------------------------------------
            ' Insert New Invoice
            If ConvertServiceInvoiceToTaxInvoice = True Then ConvertServiceInvoiceToTaxInvoice = clsCreditorInvoice.InsertFMS_CreditorInvoice(typTaxInvoice, typConnection, True)
            '----------------------------------------------------------

            ' Update Ledger
            If ConvertServiceInvoiceToTaxInvoice = True Then ConvertServiceInvoiceToTaxInvoice = clsUpdate.UpdateInvoice(typStockUpdateVariables, typTaxInvoice.ID, True, typConnection, Nothing, False)

            ' Read after the tax invoice insert and ledger update both succeeded.
            If ConvertServiceInvoiceToTaxInvoice = True Then lTaxInvoiceID = typTaxInvoice.ID

            ' Marks the source as converted inside the same transaction, so a later failure rolls
            ' the flag back too.
            If ConvertServiceInvoiceToTaxInvoice = True Then ConvertServiceInvoiceToTaxInvoice = UpdateConvertedFlag(typNewServiceInvoice, typConnection)

            If bInGlobalTransaction = False Then

                If ConvertServiceInvoiceToTaxInvoice = True Then ConvertServiceInvoiceToTaxInvoice = typConnection.dbcConnector.CommitTransaction

                If ConvertServiceInvoiceToTaxInvoice = True Then
                    tranStarted = False
                Else
                    ' Any failed step or failed commit rolls back all four writes and reports the
                    ' connector's stored error.
                    typConnection.dbcConnector.RollbackTransaction()
                    tranStarted = False
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

            End If

        Catch ex As Exception
            ' Rolls back only a transaction this call began; a caller's global transaction is left
            ' to the caller.
            If tranStarted = True Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Sets FlagField3 to Yes on the passed object and in its database row. With manual numbering
    ''' it also prefixes the stored InvoiceNo with "*", the same number given to the credit note.
    ''' Returns False and reports the connector error if the statement fails.
    ''' </summary>
    Private Shared Function UpdateConvertedFlag(typServiceInvoice As cls_FMS_CreditorInvoice, typConnection As IConnectionVars) As Boolean
        UpdateConvertedFlag = False

        Try

            Dim sSql As String = ""

            With typServiceInvoice

                .FlagField3 = YesNoType.Value_Yes

                sSql = " UPDATE [FMS_CreditorInvoice] "
                sSql &= " SET "
                sSql &= "  [FlagField3] = " & CInt(.FlagField3)
                If _bAutoInvoice = False Then sSql &= ", [InvoiceNo] = " & typConnection.dbcConnector.Str2SQL(String.Concat("*", .InvoiceNo))
                sSql &= " WHERE [ID] = " & .ID

            End With

            If typConnection.dbcConnector.ExecTransaction(sSql) Then
                UpdateConvertedFlag = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
