' Reads, writes and changes the state of creditor invoices in the FMS_CreditorInvoice table by
' building SQL text and handing it to the connector held in an IConnectionVars. Loading runs
' GetFMS_CreditorInvoice, then GetSQL_FMS_CreditorInvoice, then Populate_FMS_CreditorInvoice, and
' then optionally attaches the creditor, sender/receiver, distributions and containers. Saving
' runs InsertFMS_CreditorInvoice or UpdateFMS_CreditorInvoice, which write the header and then the
' child distributions, containers, purchase order links and manifests inside one transaction,
' unless the caller has already opened one. Status moves between Working, Updated, Distributed and
' Reversed through the flag builders and CancelInvoice. Nearly every routine reports exceptions
' through chlHandler.Err_Handler and returns a default value instead of rethrowing.
#Region " Imports "

Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports AdvancedTextBox
Imports CentralHandlerLibrary

Imports System.Drawing.Printing

#End Region

''' <summary>
''' Almost all members are Shared and work only through the IConnectionVars passed in. Instance
''' state exists only for the iGetDetails lookup, which the constructor sets up. IDisposable is
''' implemented, but the class holds nothing that needs releasing.
''' </summary>
Public Class clsCreditorInvoice
    Implements iGetDetails, IDisposable

    ''' <summary>
    ''' Shared cache of the parameter ID for the Creditor document reference type, used to find this
    ''' invoice's rows in FMS_CreditorTransaction. Zero means it has not been looked up yet.
    ''' UpdateFMS_CreditorInvoice fills it on first need, and every later call in the process reuses
    ''' that value, whatever connection is passed.
    ''' </summary>
    Private Shared _lDocTypeID As Long

    ''' <summary>
    ''' Set once by the constructor. GetDetails uses it to limit lookups to plain invoices (True) or
    ''' to adjustment notes (False), so service, working and other record kinds never match through
    ''' this interface.
    ''' </summary>
    Private _bInvoiceOnly As Boolean
#Region " Constructor "

    ''' <summary>
    ''' typConnection is used only to report an exception; the instance keeps nothing from it.
    ''' </summary>
    Public Sub New(ByVal bInvoiceOnly As Boolean, ByVal typConnection As IConnectionVars)
        Try
            _bInvoiceOnly = bInvoiceOnly
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region


#Region " Standard Property Statements "

#Region " Field Getters & Setters "

#End Region

#End Region

#Region " Populate Statements "

    ''' <summary>
    ''' Maps one row of the first table of dtsDataset onto a new cls_FMS_CreditorInvoice, and lRow
    ''' picks the row (default 0). An empty dataset gives back the blank object as constructed. A
    ''' failed query is reported and still returns the blank object, so callers cannot tell the two
    ''' cases apart from the result. Columns are read by name, so the SELECT feeding this method
    ''' must include every column used here, as GetSQL_FMS_CreditorInvoice does.
    ''' </summary>
    Public Shared Function Populate_FMS_CreditorInvoice(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CreditorInvoice

        Dim typFMS_CreditorInvoice As New cls_FMS_CreditorInvoice

        Try
            ' DatasetIsEmpty answers in three states: NotSet means the query failed, True means no
            ' rows, False means at least one row. The True case has no branch here, which leaves
            ' the fresh object untouched.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.NotSet
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    '"FMS_CreditorInvoice" invoice table
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Text columns go through ToString, which turns DBNull into an empty
                        ' string. Numeric and flag columns are assigned directly, so a NULL in one
                        ' of them raises a cast exception. The Catch below then returns the object
                        ' filled only up to that field.
                        typFMS_CreditorInvoice.ID = .Item("ID")
                        typFMS_CreditorInvoice.InvoiceNo = .Item("InvoiceNo").ToString
                        typFMS_CreditorInvoice.InvoiceRef = .Item("InvoiceRef").ToString
                        ' The record kind is stored as an integer and cast straight to
                        ' eCreditorInvoiceRecType. InsertFMS_CreditorInvoice later switches on
                        ' this value to pick the numbering sequence, and GetDetails filters on it.
                        typFMS_CreditorInvoice.AdjustNoteFlag = CType(.Item("AdjustNoteFlag"), eCreditorInvoiceRecType)
                        typFMS_CreditorInvoice.AdjustNoteInvoiceID = .Item("AdjustNoteInvoiceID")

                        typFMS_CreditorInvoice.CreditorID = .Item("CreditorID")

                        typFMS_CreditorInvoice.BasCategoryID = .Item("BasCategoryID")

                        typFMS_CreditorInvoice.DocReferenceID = .Item("DocReferenceID")
                        typFMS_CreditorInvoice.DocReferenceTypeID = .Item("DocReferenceTypeID")

                        typFMS_CreditorInvoice.GrossAmount = .Item("GrossAmount")
                        typFMS_CreditorInvoice.TaxAmount = .Item("TaxAmount")
                        typFMS_CreditorInvoice.Discount = .Item("Discount")
                        typFMS_CreditorInvoice.NettAmount = .Item("NettAmount")
                        typFMS_CreditorInvoice.BasGSTFreeAmount = .Item("BasGSTFreeAmount")

                        typFMS_CreditorInvoice.Notes = .Item("Notes").ToString
                        typFMS_CreditorInvoice.InvoiceDoc = .Item("InvoiceDoc").ToString
                        typFMS_CreditorInvoice.Reference = .Item("Reference").ToString
                        ' The nullable date columns (InvoiceDate, DueDate, EnteredDate,
                        ' LastUpdated, WhenApproved) are copied only when present. Otherwise the
                        ' property keeps the value a new cls_FMS_CreditorInvoice starts with.
                        If Not IsDBNull(.Item("InvoiceDate")) Then typFMS_CreditorInvoice.InvoiceDate = .Item("InvoiceDate")
                        If Not IsDBNull(.Item("DueDate")) Then typFMS_CreditorInvoice.DueDate = .Item("DueDate")

                        typFMS_CreditorInvoice.NumField1 = .Item("NumField1")
                        typFMS_CreditorInvoice.NumField2 = .Item("NumField2")
                        typFMS_CreditorInvoice.TextField1 = .Item("TextField1").ToString
                        typFMS_CreditorInvoice.TextField2 = .Item("TextField2").ToString
                        typFMS_CreditorInvoice.FlagField1 = CType(.Item("FlagField1"), YesNoType)
                        typFMS_CreditorInvoice.FlagField2 = CType(.Item("FlagField2"), YesNoType)
                        typFMS_CreditorInvoice.FlagField3 = CType(.Item("FlagField3"), YesNoType)

                        typFMS_CreditorInvoice.InvoiceUpdated = CType(.Item("InvoiceUpdated"), YesNoType)
                        typFMS_CreditorInvoice.IsDistributed = CType(.Item("IsDistributed"), YesNoType)
                        typFMS_CreditorInvoice.StatusID = .Item("StatusID")

                        typFMS_CreditorInvoice.GLPeriodID = .Item("GLPeriodID")
                        typFMS_CreditorInvoice.RecipientCreated = .Item("RecipientCreated")
                        typFMS_CreditorInvoice.ReconciliatedFlag = CType(.Item("ReconciliatedFlag"), YesNoType)

                        typFMS_CreditorInvoice.PurchaseOrderID = .Item("PurchaseOrderID")
                        typFMS_CreditorInvoice.PurchaseOrderNo_FreeText = .Item("PurchaseOrderNo_FreeText")
                        typFMS_CreditorInvoice.PurchaseCreditID = .Item("PurchaseCreditID")

                        If Not IsDBNull(.Item("EnteredDate")) Then typFMS_CreditorInvoice.EnteredDate = .Item("EnteredDate")
                        typFMS_CreditorInvoice.EnteredByID = .Item("EnteredByID")
                        If Not IsDBNull(.Item("LastUpdated")) Then typFMS_CreditorInvoice.LastUpdated = .Item("LastUpdated")
                        typFMS_CreditorInvoice.LastUpdatedByID = .Item("LastUpdatedByID")

                        typFMS_CreditorInvoice.SenderReceiverID = .Item("SenderReceiverID")
                        typFMS_CreditorInvoice.DoNotBackCalcTax = CType(.Item("DoNotBackCalcTax"), YesNoType)

                        typFMS_CreditorInvoice.InvoicePrinted = .Item("InvoicePrinted")
                        typFMS_CreditorInvoice.DoNotApplyTax = CType(.Item("DoNotApplyTax"), YesNoType)

                        typFMS_CreditorInvoice.PaymentApprovedFlag = CType(.Item("PaymentApprovedFlag"), YesNoType)
                        typFMS_CreditorInvoice.ApprovedbyID = .Item("ApprovedByID")
                        If Not IsDBNull(.Item("WhenApproved")) Then typFMS_CreditorInvoice.WhenApproved = .Item("WhenApproved")

                        typFMS_CreditorInvoice.IsNegativeGSTFree = CType(.Item("IsNegativeGSTFree"), YesNoType)
                        typFMS_CreditorInvoice.PaymentHoldID = .Item("PaymentHoldID")

                        typFMS_CreditorInvoice.CurrencyID = .Item("CurrencyID")
                        typFMS_CreditorInvoice.ExchangeRate = .Item("ExchangeRate")

                    End With
            End Select

        Catch ex As Exception
            ' Exceptions are reported and not rethrown; the partly filled object is still returned
            ' below.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CreditorInvoice

    End Function

    ''' <summary>
    ''' Loads the invoice's creditor by CreditorID, fills its postal and operational addresses, and
    ''' attaches the result as _Creditor. GetFMS_CreditorInvoice calls it on every load.
    ''' </summary>
    Public Shared Sub PopulateCreditor(ByVal typCreditorInvoice As cls_FMS_CreditorInvoice, ByVal typConnection As IConnectionVars)
        Try
            Dim typCreditor As cls_Creditor
            Dim sSQL As String = ""
            ' clsCreditor supplies the SELECT and this WHERE is appended to it. CreditorID is
            ' numeric, so it is concatenated unquoted.
            sSQL = clsCreditor.GetSQL_Creditor(" WHERE ID = " & typCreditorInvoice.CreditorID, typConnection)
            typCreditor = clsCreditor.Populate_Creditor(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            ' Each address is fetched by its own ID after the creditor row is loaded, because
            ' those IDs come from that row. The order of these lines therefore matters.
            clsAddress.GetAddress(typConnection, typCreditor.PostalAddressID, typCreditor.PostalAddress)
            clsAddress.GetAddress(typConnection, typCreditor.OperationalAddressID, typCreditor.OperationalAddress)
            ' Attached last, so an exception in any lookup above leaves the invoice's _Creditor as
            ' it was, and the error goes to Err_Handler.
            typCreditorInvoice._Creditor = typCreditor
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub PopulateSenderReceiver(ByVal typCreditorInvoice As cls_FMS_CreditorInvoice, ByVal typConnection As IConnectionVars)
        Try
            ' A SenderReceiverID of 0 means no sender/receiver is set. The early exit leaves
            ' _SenderReceiver unchanged and skips the lookup.
            If typCreditorInvoice.SenderReceiverID = 0 Then Exit Sub
            Dim typSenderReceiver As cls_SenderReceiver
            typSenderReceiver = clsSenderReceiver.GetSenderReceiver(typCreditorInvoice.SenderReceiverID, typConnection)

            typCreditorInvoice._SenderReceiver = typSenderReceiver
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region " Record creating / updating / deleting Statements "

    ''' <summary>
    ''' Saves an existing invoice and its children. Steps run in order, each only while bSuccess is
    ''' still True: header UPDATE, distributions, containers, transaction due date, the single
    ''' PurchaseOrder link, the PurchaseCredit link, the many-to-many purchase order links, then
    ''' manifests. With bWithinTransaction True the caller owns the transaction: nothing is begun,
    ''' committed or rolled back here, and the caller must act on a False result. bSkipPOUpdates
    ''' suppresses both purchase order steps but not the purchase credit step.
    ''' </summary>
    Public Shared Function UpdateFMS_CreditorInvoice(ByVal typFMS_CreditorInvoice As cls_FMS_CreditorInvoice, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False, Optional bSkipPOUpdates As Boolean = False) As Boolean

        Dim bSuccess As Boolean = False
        Try

            Dim sSql As String = ""

            ' The transaction is begun here only when the caller has not opened one. The matching
            ' commit or rollback at the end checks the same condition.
            If Not bWithinTransaction Then typConnection.dbcConnector.BeginTransaction()

            'update "FMS_CreditorInvoice"
            sSql = GetSQL_Update_FMS_CreditorInvoice(typFMS_CreditorInvoice, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)

            'save invoice distributions
            If bSuccess And typFMS_CreditorInvoice.InvoiceUpdated = YesNoType.False Then
                ' Distributions are rewritten only while the invoice is not yet updated. Once
                ' InvoiceUpdated is True, the stored distributions are left as they are.
                bSuccess = clsCreditorInvoiceDistribution.SaveInvoiceDistributions(typFMS_CreditorInvoice, typConnection)
            End If

            'save invoice containers
            If bSuccess Then
                ' Containers are saved on every update, whatever the invoice's updated state.
                bSuccess = clsCreditorInvoiceContainer.SaveCreditorInvoiceContainers(typFMS_CreditorInvoice, typConnection)
            End If

            'if invoice is being set as updated - update due date on transaction
            If typFMS_CreditorInvoice.InvoiceUpdated = YesNoType.True And bSuccess Then
                ' The document type ID is fetched from parameters once and then served from the
                ' shared _lDocTypeID field.
                If _lDocTypeID = 0 Then _lDocTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.SearchCriteria, eDocumentReferenceType.Creditor)
                ' An updated invoice has creditor transaction rows with their own DueDate, so the
                ' invoice's due date is copied onto them to keep both in step. Rows are matched by
                ' DocumentReferenceID equal to the invoice ID together with the Creditor document
                ' type. Transactions of other document types that share the same reference number
                ' are therefore left alone.
                sSql = "UPDATE FMS_CreditorTransaction "
                sSql &= " SET DueDate = " & typConnection.dbcConnector.Date2SQL(typFMS_CreditorInvoice.DueDate)
                sSql &= " WHERE DocumentReferenceID = " & typFMS_CreditorInvoice.ID
                sSql &= " AND DocumentTypeID = " & _lDocTypeID
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
            End If

            ' Re-links the header's single purchase order in two statements. First,
            ' GetSQL_RemoveInvoiceIDFromPurchaseOrder, with lPurchaseOrderID 0 and lNotThisPOID
            ' set to the current order, releases every other order that still points at this
            ' invoice. For example, after the user switches from PO 10 to PO 12, PO 10 is released
            ' and returned to AwaitingInvoice. Second, the current order is pointed at the invoice
            ' and marked Invoiced.
            If bSuccess And typFMS_CreditorInvoice.PurchaseOrderID > 0 And Not bSkipPOUpdates Then
                sSql = GetSQL_RemoveInvoiceIDFromPurchaseOrder(typFMS_CreditorInvoice.ID, 0, typConnection, typFMS_CreditorInvoice.PurchaseOrderID)

                bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)

                sSql = GetSQL_SetInvoiceIDToPurchaseOrder(typFMS_CreditorInvoice.ID, typFMS_CreditorInvoice.PurchaseOrderID, typConnection)

                bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
            End If

            ' The purchase credit link is written even when bSkipPOUpdates is True.
            If bSuccess And typFMS_CreditorInvoice.PurchaseCreditID > 0 Then
                sSql = GetSQL_SetInvoiceIDToPurchaseCredit(typFMS_CreditorInvoice.ID, typFMS_CreditorInvoice.PurchaseCreditID, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
            End If

            If bSuccess And Not bSkipPOUpdates Then
                ' The changed flag lets an invoice whose purchase order list was emptied still
                ' reach the delete step. An empty list with no change does nothing.
                If (typFMS_CreditorInvoice.InvoicePurchaseOrder.Count > 0) Or typFMS_CreditorInvoice._bInvoicePurchaseOrderChanged Then
                    ' The purchase order IDs still in the in-memory list are passed to the delete
                    ' routine with the invoice ID. The loop below then inserts a link row for
                    ' every entry in the list.
                    Dim lstRemainingInvoicePurchaseOrders As List(Of Long) = (From x In typFMS_CreditorInvoice.InvoicePurchaseOrder Select x.PurchaseOrderID).ToList()

                    bSuccess = clsCreditorInvoicePurchaseOrder.DeleteFMS_CreditorInvoicePurchaseOrders(typFMS_CreditorInvoice.ID, lstRemainingInvoicePurchaseOrders, typConnection)

                    With typFMS_CreditorInvoice
                        For Each typInvoicePurchaseOrder As cls_FMS_CreditorInvoicePurchaseOrder In .InvoicePurchaseOrder
                            ' Make sure that the relationship to the header object is reestablished.
                            typInvoicePurchaseOrder.CreditorInvoiceID = .ID
                            ' True is passed as the third argument, matching the in-transaction
                            ' flag this class uses for its own inserts. The loop stops at the
                            ' first failed insert and leaves bSuccess False for the commit step.
                            bSuccess = clsCreditorInvoicePurchaseOrder.InsertFMS_CreditorInvoicePurchaseOrder(typInvoicePurchaseOrder, typConnection, True)
                            If Not bSuccess Then Exit For
                        Next
                    End With
                End If
            End If

            'save invoice manifests
            If bSuccess Then
                ' Manifests are saved when any are attached, or when the changed flag shows the
                ' list was altered, including an edit that emptied it.
                If (typFMS_CreditorInvoice.InvoiceManifests.Count > 0) OrElse typFMS_CreditorInvoice._bInvoiceManifestsChanged Then

                    bSuccess = clsCreditorInvoiceManifest.SaveCreditorInvoiceManifests(typFMS_CreditorInvoice, typConnection)

                End If

            End If

            ' When this method owns the transaction, a commit is tried only if every step
            ' succeeded. A failed step and a failed commit both end in a rollback and a report of
            ' the connector's last error. Under a caller's transaction no error is reported here.
            If Not bWithinTransaction Then
                If bSuccess Then
                    bSuccess = typConnection.dbcConnector.CommitTransaction()
                End If

                If Not bSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' In the exception path, too, the rollback happens only when this method began the
            ' transaction.
            If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
            bSuccess = False
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Inserts a new invoice and its children, then writes the new identity into
    ''' typFMS_CreditorInvoice.ID so the caller can use it. Transaction handling mirrors
    ''' UpdateFMS_CreditorInvoice. Here distributions are always saved, no transaction due date is
    ''' touched, no other purchase orders are released, and purchase order links are only inserted,
    ''' since a new invoice has no earlier links.
    ''' </summary>
    Public Shared Function InsertFMS_CreditorInvoice(ByRef typFMS_CreditorInvoice As cls_FMS_CreditorInvoice, ByVal typConnection As IConnectionVars, Optional ByVal bInTransaction As Boolean = False) As Boolean

        Dim bSuccess As Boolean = False

        Try

            Dim sSql As String = ""

            If Not bInTransaction Then typConnection.dbcConnector.BeginTransaction()

            ' With _AutoInvoiceNo the number is generated on the server in the same batch. A T-SQL
            ' variable @InvoiceNo is declared and set from the SQL returned by
            ' clsCommonFunctions.GenerateNumber, and GetSQL_Insert_FMS_CreditorInvoice writes
            ' @InvoiceNo in place of a literal. The DECLARE/SET and the INSERT must therefore go
            ' in a single ExecTransaction call.
            If typFMS_CreditorInvoice._AutoInvoiceNo Then
                sSql = sSql & " DECLARE @InvoiceNo AS nvarchar(50) "
                '
                Select Case typFMS_CreditorInvoice.AdjustNoteFlag
                    ' Each record kind uses its own numbering key, so invoices, adjustments,
                    ' service documents and working invoices get separate series. A kind not
                    ' listed leaves @InvoiceNo unset; a declared T-SQL variable that is never set
                    ' is NULL.
                    Case eCreditorInvoiceRecType.Invoice
                        sSql &= " SET @InvoiceNo = (" & clsCommonFunctions.GenerateNumber("CREDITOR_INVOICE", typConnection) & ")"
                    Case eCreditorInvoiceRecType.Adjustment
                        sSql &= " SET @InvoiceNo = (" & clsCommonFunctions.GenerateNumber("CREDITOR_ADJUSTMENT", typConnection) & ")"
                    Case eCreditorInvoiceRecType.ServiceInvoice
                        sSql &= " SET @InvoiceNo = (" & clsCommonFunctions.GenerateNumber("CREDITOR_SERVICEINVOICE", typConnection) & ")"
                    Case eCreditorInvoiceRecType.ServiceAdjustment
                        sSql &= " SET @InvoiceNo = (" & clsCommonFunctions.GenerateNumber("CREDITOR_SERVICEADJUSTMENT", typConnection) & ")"
                    Case eCreditorInvoiceRecType.WorkingInvoice
                        sSql &= " SET @InvoiceNo = (" & clsCommonFunctions.GenerateNumber("CREDITOR_INVOICE_TEMPLATE", typConnection) & ")"
                End Select
            End If

            sSql = sSql & GetSQL_Insert_FMS_CreditorInvoice(typFMS_CreditorInvoice, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
            ' The identity is read right after the insert and before any child save, because every
            ' child routine below keys its rows to typFMS_CreditorInvoice.ID.
            If bSuccess Then typFMS_CreditorInvoice.ID = typConnection.dbcConnector.Identity()

            'save invoice distributions
            If bSuccess Then
                bSuccess = clsCreditorInvoiceDistribution.SaveInvoiceDistributions(typFMS_CreditorInvoice, typConnection)
            End If

            'save invoice containers
            If bSuccess Then
                bSuccess = clsCreditorInvoiceContainer.SaveCreditorInvoiceContainers(typFMS_CreditorInvoice, typConnection)
            End If

            ' Only the current purchase order is linked; a new invoice has no earlier order to
            ' release.
            If bSuccess And typFMS_CreditorInvoice.PurchaseOrderID > 0 Then
                sSql = GetSQL_SetInvoiceIDToPurchaseOrder(typFMS_CreditorInvoice.ID, typFMS_CreditorInvoice.PurchaseOrderID, typConnection)

                bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
            End If


            If bSuccess And typFMS_CreditorInvoice.PurchaseCreditID > 0 Then
                sSql = GetSQL_SetInvoiceIDToPurchaseCredit(typFMS_CreditorInvoice.ID, typFMS_CreditorInvoice.PurchaseCreditID, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
            End If

            ' Each purchase order link is given the new invoice ID before insert, because that ID
            ' did not exist when the links were built in memory.
            If bSuccess AndAlso typFMS_CreditorInvoice.InvoicePurchaseOrder.Count > 0 Then
                With typFMS_CreditorInvoice
                    For Each typInvoicePurchaseOrder As cls_FMS_CreditorInvoicePurchaseOrder In .InvoicePurchaseOrder
                        ' Make sure that the relationship to the header object is reestablished.
                        typInvoicePurchaseOrder.CreditorInvoiceID = .ID
                        bSuccess = clsCreditorInvoicePurchaseOrder.InsertFMS_CreditorInvoicePurchaseOrder(typInvoicePurchaseOrder, typConnection, True)
                        If Not bSuccess Then Exit For
                    Next
                End With
            End If

            'save invoice manifests
            If bSuccess Then
                ' Manifests use the same trigger as in the update: some are attached, or the list
                ' has been marked as changed.
                If (typFMS_CreditorInvoice.InvoiceManifests.Count > 0) OrElse typFMS_CreditorInvoice._bInvoiceManifestsChanged Then

                    bSuccess = clsCreditorInvoiceManifest.SaveCreditorInvoiceManifests(typFMS_CreditorInvoice, typConnection)

                End If

            End If

            If Not bInTransaction Then
                If bSuccess Then
                    bSuccess = typConnection.dbcConnector.CommitTransaction()
                End If

                If Not bSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

            If Not bInTransaction Then typConnection.dbcConnector.RollbackTransaction()

            bSuccess = False

        End Try

        Return bSuccess

    End Function

#End Region

#Region " Sql Statements "

    ''' <summary>
    ''' Returns two statements that release purchase orders from an invoice. lPurchaseOrderID &gt; 0
    ''' limits both statements to that order. lNotThisPOID &gt; 0 excludes one order. With both set
    ''' to 0, every order linked to lInvoiceID is released. The stock distribution statement comes
    ''' first because it finds its rows by joining on PurchaseOrder.InvoiceID, which the second
    ''' statement sets to 0. Reversing the order would leave nothing to join.
    ''' </summary>
    Public Shared Function GetSQL_RemoveInvoiceIDFromPurchaseOrder(ByVal lInvoiceID As Long, ByVal lPurchaseOrderID As Long, ByVal typConnection As IConnectionVars, Optional ByVal lNotThisPOID As Long = 0) As String

        Dim sSql As String = ""

        Try

            ' Stock distributions recorded against received purchase orders are flagged
            ' NeedsRedistributionFlag whenever their order is released from the invoice.
            sSql = sSql & " UPDATE WMS_StockDistribution SET NeedsRedistributionFlag = " & YesNoType.True

            sSql = sSql & " FROM PurchaseOrder "

            sSql = sSql & " INNER JOIN WMS_StockDistribution ON WMS_StockDistribution.DocumentID = PurchaseOrder.ID AND WMS_StockDistribution.DocumentType = " & eStockDistributionType.PurchaseOrderReceived

            sSql = sSql & " WHERE PurchaseOrder.InvoiceID = " & lInvoiceID

            ' The same optional filters are applied to both statements, so the same set of orders
            ' is flagged and released.
            If lPurchaseOrderID > 0 Then
                sSql = sSql & " AND PurchaseOrder.ID =" & lPurchaseOrderID
            End If


            If lNotThisPOID > 0 Then
                sSql = sSql & " AND PurchaseOrder.ID <> " & lNotThisPOID
            End If

            ' The newline separates the two statements so they run as one batch.
            sSql = sSql & vbNewLine

            sSql = sSql & "UPDATE PurchaseOrder SET InvoiceID = 0 "

            ' Released orders go back to the AwaitingInvoice financial status, the reverse of
            ' GetSQL_SetInvoiceIDToPurchaseOrder. The status ID is resolved through
            ' clsPurchaseOrderFinStatusVar and not taken from the enum value.
            sSql = sSql & ", FinancialStatusID = " & clsPurchaseOrderFinStatusVar.GetValue(ePurchaseOrderFinStatus.AwaitingInvoice, typConnection)

            sSql = sSql & " WHERE InvoiceID = " & lInvoiceID

            If lPurchaseOrderID > 0 Then
                sSql = sSql & " AND ID =" & lPurchaseOrderID
            End If

            If lNotThisPOID > 0 Then
                sSql = sSql & " AND ID <> " & lNotThisPOID
            End If
        Catch ex As Exception
            ' On failure the caller gets a statement that executes the LogCriticalError procedure
            ' with this method's name, instead of an empty or partial string. The other SQL
            ' builders in this class follow the same pattern.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' Points one purchase order at the invoice and sets its financial status to Invoiced, resolved
    ''' through clsPurchaseOrderFinStatusVar. Insert and update both call it after the header row
    ''' exists.
    ''' </summary>
    Public Shared Function GetSQL_SetInvoiceIDToPurchaseOrder(ByVal lInvoiceID As Long, ByVal lPurchaseOrderID As Long, ByVal typConnection As IConnectionVars) As String

        Dim sSql As String = ""

        Try
            sSql = "UPDATE PurchaseOrder" & " SET InvoiceID =  " & lInvoiceID

            sSql = sSql & ", FinancialStatusID = " & clsPurchaseOrderFinStatusVar.GetValue(ePurchaseOrderFinStatus.Invoiced, typConnection)

            sSql = sSql & " WHERE ID =" & lPurchaseOrderID
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' Purchase credit counterpart of GetSQL_SetInvoiceIDToPurchaseOrder, resolving Invoiced
    ''' through clsPurchaseCreditFinStatusVar. CancelInvoice reverses it by setting InvoiceID back
    ''' to 0 and the status to AwaitingInvoice.
    ''' </summary>
    Public Shared Function GetSQL_SetInvoiceIDToPurchaseCredit(ByVal lInvoiceID As Long, ByVal lPurchaseCreditID As Long, ByVal typConnection As IConnectionVars) As String

        Dim sSql As String = ""

        Try

            sSql = sSql & " UPDATE PurchaseCredit "
            sSql = sSql & "   SET InvoiceID =  " & lInvoiceID

            sSql = sSql & " , FinancialStatusID = " & clsPurchaseCreditFinStatusVar.GetValue(ePurchaseCreditFinStatus.Invoiced, typConnection)
            sSql = sSql & " WHERE ID =" & lPurchaseCreditID

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' Checks whether another live invoice of the same creditor already uses sInvoiceNo, or the
    ''' invoice reference when bInvoiceRef is True. lExistID excludes the record being edited, and
    ''' reversed invoices are ignored. For example, while editing invoice 42 with number A1, another
    ''' active invoice of the same creditor numbered A1 gives True, but one that is only reversed
    ''' gives False.
    ''' </summary>
    Public Shared Function IsExistInvoice(ByVal sInvoiceNo As String, ByVal lExistID As Long, ByVal lCreditorID As Long, ByVal typConnection As IConnectionVars, Optional bInvoiceRef As Boolean = False) As Boolean
        Try
            Dim sSql As String = ""
            Dim sSql_Condition As String = ""
            Dim dtsResult As DataSet
            Dim sFieldName As String = ""

            If bInvoiceRef Then
                sFieldName = "InvoiceRef"
            Else
                sFieldName = "InvoiceNo"
            End If

            ' Str2SQL turns the text into a SQL literal; the numeric filters are concatenated
            ' directly.
            sSql_Condition = " WHERE " & sFieldName & " = " & typConnection.dbcConnector.Str2SQL(sInvoiceNo)
            sSql_Condition &= " AND ID <> " & lExistID
            sSql_Condition &= " AND CreditorID = " & lCreditorID
            sSql_Condition &= " AND StatusID <> " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Reversed, typConnection)

            sSql = GetSQL_FMS_CreditorInvoice(typConnection, sSql_Condition)

            dtsResult = typConnection.dbcConnector.GetDataSet(sSql)

            ' A failed lookup, and the exception path below, both return True. A caller checking
            ' for duplicates therefore treats an error as a clash and does not accept the number.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
                Case TrueFalseErrorType.NotSet
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return True
        End Try
        ' Reached only if DatasetIsEmpty returns a value outside its three known states.
        Return False
    End Function

    ''' <summary>
    ''' Checks whether any invoice already carries sCode in its Reference column. lCreditorID and
    ''' lExceptID narrow the search only when greater than 0. Unlike IsExistInvoice, reversed
    ''' invoices are not excluded.
    ''' </summary>
    Public Shared Function IsExist_CreditorReference(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional lCreditorID As Long = 0, Optional lExceptID As Long = 0) As Boolean
        Dim sSQL As String = ""
        Dim dtsResult As DataSet

        Dim bResult As Boolean = False
        Try

            sSQL = " SELECT * FROM [FMS_CreditorInvoice]"
            sSQL &= " WHERE [Reference] = " & typConnection.dbcConnector.Str2SQL(sCode)
            If lCreditorID > 0 Then sSQL &= " AND  CreditorID = " & lCreditorID
            If lExceptID > 0 Then sSQL &= " AND  ID <> " & lExceptID

            dtsResult = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Here a failed lookup returns False, the opposite of IsExistInvoice's handling of the
            ' same state.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
                Case TrueFalseErrorType.NotSet
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' bResult is never changed above, so this line returns False. It is reached only after an
        ' exception or an unexpected DatasetIsEmpty state.
        Return bResult
    End Function

    ''' <summary>
    ''' The column list and the VALUES list are built in the same order and must stay aligned one to
    ''' one. A new column has to be added at the same position in both. ID is left out because the
    ''' table assigns it, and InsertFMS_CreditorInvoice reads it back with Identity().
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_CreditorInvoice(ByVal typFMS_CreditorInvoice As cls_FMS_CreditorInvoice, ByVal typConnection As IConnectionVars) As String

        Dim sSql As String = ""

        Try

            With typFMS_CreditorInvoice
                'Insert into "FMS_CreditorInvoice"
                sSql = " INSERT INTO [FMS_CreditorInvoice] "
                sSql = sSql & " ( "
                sSql = sSql & "  [InvoiceNo] "
                sSql = sSql & ", [InvoiceRef] "
                sSql = sSql & ", [AdjustNoteFlag] "
                sSql = sSql & ", [AdjustNoteInvoiceID] "
                sSql = sSql & ", [InvoiceUpdated] "
                sSql = sSql & ", [IsDistributed] "
                sSql = sSql & ", [StatusID] "

                sSql = sSql & ", [CreditorID] "

                sSql = sSql & ", [BasCategoryID] "

                sSql = sSql & ", [DocReferenceID] "
                sSql = sSql & ", [DocReferenceTypeID] "

                sSql = sSql & ", [GrossAmount] "
                sSql = sSql & ", [TaxAmount] "
                sSql = sSql & ", [Discount] "
                sSql = sSql & ", [NettAmount] "
                sSql = sSql & ", [BasGSTFreeAmount] "

                sSql = sSql & ", [Notes] "
                sSql = sSql & ", [InvoiceDoc] "
                sSql = sSql & ", [Reference] "

                sSql = sSql & ", [InvoiceDate] "
                sSql = sSql & ", [DueDate] "

                sSql = sSql & ", [NumField1] "
                sSql = sSql & ", [NumField2] "
                sSql = sSql & ", [TextField1] "
                sSql = sSql & ", [TextField2] "
                sSql = sSql & ", [FlagField1] "
                sSql = sSql & ", [FlagField2] "
                sSql = sSql & ", [FlagField3] "

                sSql = sSql & ", [GLPeriodID] "
                sSql = sSql & ", [RecipientCreated] "
                sSql = sSql & ", [ReconciliatedFlag] "

                sSql = sSql & ", [PurchaseOrderID] "
                sSql = sSql & ", [PurchaseOrderNo_FreeText] "
                sSql = sSql & ", [PurchaseCreditID] "

                sSql = sSql & ", [EnteredDate] "
                sSql = sSql & ", [EnteredByID] "
                sSql = sSql & ", [LastUpdated] "
                sSql = sSql & ", [LastUpdatedByID] "

                sSql = sSql & ", [SenderReceiverID] "
                sSql = sSql & ", [DoNotBackCalcTax] "

                sSql = sSql & ", [InvoicePrinted] "
                sSql = sSql & ", [DoNotApplyTax] "

                sSql = sSql & ", [PaymentApprovedFlag] "
                sSql = sSql & ", [ApprovedByID] "
                sSql = sSql & ", [WhenApproved] "

                sSql = sSql & ", [IsNegativeGSTFree] "
                sSql = sSql & ", [PaymentHoldID] "

                sSql = sSql & ", [CurrencyID] "
                sSql = sSql & ", [ExchangeRate] "

                sSql = sSql & " ) "
                sSql = sSql & " VALUES "
                sSql = sSql & " ( "

                'InvoiceNo
                If ._AutoInvoiceNo Then
                    ' The placeholder works only because InsertFMS_CreditorInvoice puts the
                    ' DECLARE and SET for @InvoiceNo in front of this statement in the same batch.
                    ' Built on its own with _AutoInvoiceNo set, this SQL refers to an undeclared
                    ' variable.
                    sSql = sSql & "  @InvoiceNo "
                Else
                    sSql = sSql & "  " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
                End If

                sSql = sSql & ", " & typConnection.dbcConnector.Str2SQL(.InvoiceRef)
                ' Enum-typed flags are written as their integer values, matching the integer
                ' columns read back by Populate_FMS_CreditorInvoice.
                sSql = sSql & ", " & CType(.AdjustNoteFlag, Integer)
                sSql = sSql & ", " & .AdjustNoteInvoiceID
                sSql = sSql & ", " & CType(.InvoiceUpdated, Integer)
                sSql = sSql & ", " & CType(.IsDistributed, Integer)
                ' A new row always starts in Working status, whatever StatusID the object holds.
                ' Later moves go through GetSQL_UpdateInvoiceUpdatedFlag,
                ' GetSQL_UpdateInvoiceDistributedFlag and CancelInvoice.
                sSql = sSql & ", " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Working, typConnection)

                'CreditorID
                sSql = sSql & ", " & .CreditorID

                'Bas Category
                sSql = sSql & ", " & .BasCategoryID

                sSql = sSql & ", " & .DocReferenceID
                sSql = sSql & ", " & .DocReferenceTypeID

                sSql = sSql & ", " & .GrossAmount
                sSql = sSql & ", " & .TaxAmount
                sSql = sSql & ", " & .Discount
                sSql = sSql & ", " & .NettAmount
                sSql = sSql & ", " & .BasGSTFreeAmount

                sSql = sSql & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSql = sSql & ", " & typConnection.dbcConnector.Str2SQL(.InvoiceDoc)
                sSql = sSql & ", " & typConnection.dbcConnector.Str2SQL(.Reference)

                sSql = sSql & ", " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
                sSql = sSql & ", " & typConnection.dbcConnector.Date2SQL(.DueDate)

                sSql = sSql & ", " & .NumField1
                sSql = sSql & ", " & .NumField2
                sSql = sSql & ", " & typConnection.dbcConnector.Str2SQL(.TextField1)
                sSql = sSql & ", " & typConnection.dbcConnector.Str2SQL(.TextField2)
                sSql = sSql & ", " & CType(.FlagField1, Integer)
                sSql = sSql & ", " & CType(.FlagField2, Integer)
                sSql = sSql & ", " & CType(.FlagField3, Integer)

                sSql = sSql & ", " & .GLPeriodID
                sSql = sSql & ", " & .RecipientCreated
                sSql = sSql & ", " & CType(.ReconciliatedFlag, Integer)

                sSql = sSql & ", " & .PurchaseOrderID
                ' This text value goes through Str2RowFilter, unlike the other text columns, which
                ' use Str2SQL.
                sSql = sSql & ", " & typConnection.dbcConnector.Str2RowFilter(.PurchaseOrderNo_FreeText)
                sSql = sSql & ", " & .PurchaseCreditID

                ' EnteredDate and LastUpdated come from the database server's clock, so the
                ' object's own values for them are not written.
                sSql = sSql & ", " & "GetDate() "
                sSql = sSql & ", " & .EnteredByID
                sSql = sSql & ", " & "getdate() "
                sSql = sSql & ", " & .LastUpdatedByID

                sSql = sSql & ", " & .SenderReceiverID
                sSql = sSql & ", " & CType(.DoNotBackCalcTax, Integer)

                sSql = sSql & ", " & .InvoicePrinted
                sSql = sSql & ", " & CType(.DoNotApplyTax, Integer)

                sSql = sSql & ", " & CType(.PaymentApprovedFlag, Integer)
                sSql = sSql & ", " & .ApprovedbyID
                ' WhenApproved goes through Date2SQL like the other dates. The insert carries the
                ' approval columns, but the update statement below does not.
                sSql = sSql & ", " & typConnection.dbcConnector.Date2SQL(.WhenApproved)

                sSql = sSql & ", " & CType(.IsNegativeGSTFree, Integer)
                sSql = sSql & ", " & .PaymentHoldID

                sSql = sSql & ", " & .CurrencyID
                sSql = sSql & ", " & .ExchangeRate

                sSql = sSql & " ) "

            End With

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' Writes every header column except ID, EnteredDate, PurchaseOrderNo_FreeText and the approval
    ''' columns PaymentApprovedFlag, ApprovedByID and WhenApproved. Saving an invoice therefore
    ''' never changes its approval, which moves only through ApproveInvoicesForPayment and
    ''' GetSQL_UpdateInvoiceUpdatedFlag. Unlike the insert, StatusID is taken from the object.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_CreditorInvoice(ByVal typFMS_CreditorInvoice As cls_FMS_CreditorInvoice, ByVal typConnection As IConnectionVars) As String

        Dim sSql As String = ""

        Try

            With typFMS_CreditorInvoice
                'Update "FMS_CreditorInvoice"
                sSql = " UPDATE [FMS_CreditorInvoice] "
                sSql = sSql & " SET "

                sSql = sSql & "  [InvoiceNo] = " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
                sSql = sSql & ", [InvoiceRef] = " & typConnection.dbcConnector.Str2SQL(.InvoiceRef)
                sSql = sSql & ", [AdjustNoteFlag] = " & CType(.AdjustNoteFlag, Integer)
                sSql = sSql & ", [AdjustNoteInvoiceID] = " & .AdjustNoteInvoiceID
                sSql = sSql & ", [InvoiceUpdated] = " & CType(.InvoiceUpdated, Integer)
                sSql = sSql & ", [IsDistributed] = " & CType(.IsDistributed, Integer)
                sSql = sSql & ", [StatusID] = " & .StatusID

                sSql = sSql & ", [CreditorID] = " & .CreditorID

                sSql = sSql & ", [BasCategoryID] = " & .BasCategoryID

                sSql = sSql & ", [DocReferenceID] = " & .DocReferenceID
                sSql = sSql & ", [DocReferenceTypeID] = " & .DocReferenceTypeID

                sSql = sSql & ", [GrossAmount] = " & .GrossAmount
                sSql = sSql & ", [TaxAmount] = " & .TaxAmount
                sSql = sSql & ", [Discount] = " & .Discount
                sSql = sSql & ", [NettAmount] = " & .NettAmount
                sSql = sSql & ", [BasGSTFreeAmount] = " & .BasGSTFreeAmount

                sSql = sSql & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSql = sSql & ", [InvoiceDoc] = " & typConnection.dbcConnector.Str2SQL(.InvoiceDoc)
                sSql = sSql & ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)

                sSql = sSql & ", [InvoiceDate] = " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
                sSql = sSql & ", [DueDate] = " & typConnection.dbcConnector.Date2SQL(.DueDate)

                sSql = sSql & ", [NumField1] = " & .NumField1
                sSql = sSql & ", [NumField2] = " & .NumField2
                sSql = sSql & ", [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1)
                sSql = sSql & ", [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2)
                sSql = sSql & ", [FlagField1] = " & CType(.FlagField1, Integer)
                sSql = sSql & ", [FlagField2] = " & CType(.FlagField2, Integer)
                sSql = sSql & ", [FlagField3] = " & CType(.FlagField3, Integer)

                sSql = sSql & ", [GLPeriodID] = " & .GLPeriodID
                sSql = sSql & ", [RecipientCreated] = " & .RecipientCreated
                sSql = sSql & ", [ReconciliatedFlag] = " & CType(.ReconciliatedFlag, Integer)

                sSql = sSql & ", [PurchaseOrderID] = " & .PurchaseOrderID
                sSql = sSql & ", [PurchaseCreditID] = " & .PurchaseCreditID

                sSql = sSql & ", [EnteredByID] = " & .EnteredByID
                ' LastUpdated is stamped with the server clock on every save; the object's value
                ' is not used.
                sSql = sSql & ", [LastUpdated] = getdate() "
                sSql = sSql & ", [LastUpdatedByID] = " & .LastUpdatedByID

                sSql = sSql & ", [SenderReceiverID] = " & .SenderReceiverID
                sSql = sSql & ", [DoNotBackCalcTax] = " & CType(.DoNotBackCalcTax, Integer)

                sSql = sSql & ", [InvoicePrinted] = " & .InvoicePrinted
                sSql = sSql & ", [DoNotApplyTax] = " & CType(.DoNotApplyTax, Integer)

                sSql = sSql & ", [IsNegativeGSTFree] = " & CType(.IsNegativeGSTFree, Integer)
                sSql = sSql & ", [PaymentHoldID] = " & .PaymentHoldID

                sSql = sSql & ", [CurrencyID] = " & .CurrencyID
                sSql = sSql & ", [ExchangeRate] = " & .ExchangeRate

                sSql = sSql & " WHERE "
                sSql = sSql & " [ID] "
                sSql = sSql & " = "
                ' The row is matched on the object's ID, so the object must already have been
                ' inserted and read back.
                sSql = sSql & .ID

            End With

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' Deletes only the header row. Distributions, containers, purchase order links and manifests
    ''' are not touched by this statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_CreditorInvoice(ByVal typFMS_CreditorInvoice As cls_FMS_CreditorInvoice, ByVal typConnection As IConnectionVars) As String

        Dim sSql As String = ""

        Try
            With typFMS_CreditorInvoice
                'Delete "FMS_CreditorInvoice"
                sSql = " DELETE [FMS_CreditorInvoice] "
                sSql = sSql & " WHERE "
                sSql = sSql & " [ID] = " & .ID
            End With

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' sCondition is appended as given, so it must supply its own leading space and WHERE keyword,
    ''' as every caller in this class does. The column list must keep every column that
    ''' Populate_FMS_CreditorInvoice reads by name.
    ''' </summary>
    Public Shared Function GetSQL_FMS_CreditorInvoice(typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSql As String = ""

        Try

            sSql = " SELECT "

            sSql = sSql & "  [ID] "
            sSql = sSql & ", [InvoiceNo] "
            sSql = sSql & ", [InvoiceRef] "
            sSql = sSql & ", [AdjustNoteFlag] "
            sSql = sSql & ", [AdjustNoteInvoiceID] "
            sSql = sSql & ", [InvoiceUpdated] "
            sSql = sSql & ", [IsDistributed] "
            sSql = sSql & ", [StatusID] "

            sSql = sSql & ", [CreditorID] "

            sSql = sSql & ", [BasCategoryID] "

            sSql = sSql & ", [DocReferenceID] "
            sSql = sSql & ", [DocReferenceTypeID] "

            sSql = sSql & ", [GrossAmount] "
            sSql = sSql & ", [TaxAmount] "
            sSql = sSql & ", [Discount] "
            sSql = sSql & ", [NettAmount] "
            sSql = sSql & ", [BasGSTFreeAmount] "

            sSql = sSql & ", [Notes] "
            sSql = sSql & ", [InvoiceDoc] "
            sSql = sSql & ", [Reference] "

            sSql = sSql & ", [InvoiceDate] "
            sSql = sSql & ", [DueDate] "

            sSql = sSql & ", [NumField1] "
            sSql = sSql & ", [NumField2] "
            sSql = sSql & ", [TextField1] "
            sSql = sSql & ", [TextField2] "
            sSql = sSql & ", [FlagField1] "
            sSql = sSql & ", [FlagField2] "
            sSql = sSql & ", [FlagField3] "

            sSql = sSql & ", [GLPeriodID] "
            sSql = sSql & ", [RecipientCreated] "
            sSql = sSql & ", [ReconciliatedFlag] "

            sSql = sSql & ", [PurchaseOrderID] "
            sSql = sSql & ", [PurchaseOrderNo_FreeText] "
            sSql = sSql & ", [PurchaseCreditID] "

            sSql = sSql & ", [EnteredDate] "
            sSql = sSql & ", [EnteredByID] "
            sSql = sSql & ", [LastUpdated] "
            sSql = sSql & ", [LastUpdatedByID] "

            sSql = sSql & ", [SenderReceiverID] "
            sSql = sSql & ", [DoNotBackCalcTax] "

            sSql = sSql & ", [InvoicePrinted] "
            sSql = sSql & ", [DoNotApplyTax] "

            sSql = sSql & ", [PaymentApprovedFlag] "
            sSql = sSql & ", [ApprovedByID] "
            sSql = sSql & ", [WhenApproved] "

            sSql = sSql & ", [IsNegativeGSTFree] "
            sSql = sSql & ", [PaymentHoldID] "

            sSql = sSql & ", [CurrencyID] "
            sSql = sSql & ", [ExchangeRate] "

            sSql = sSql & " FROM [FMS_CreditorInvoice] "

            sSql = sSql & sCondition

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' Builds the move between Working and Updated. True sets status to Updated. False returns the
    ''' invoice to Working and also withdraws payment approval by clearing the approver and approval
    ''' time. Approval can then be given again only after the invoice is updated once more, since
    ''' ApproveInvoicesForPayment requires InvoiceUpdated = 1. GLPeriodID is written in both cases.
    ''' </summary>
    Public Shared Function GetSQL_UpdateInvoiceUpdatedFlag(ByVal lInvoiceID As Long, ByVal ynValue As LANTAVIA.Enums.YesNoType, ByVal lGLPeriodID As Long, ByVal typConnection As IConnectionVars) As String

        Dim sSql As String = ""

        Try

            'Update "FMS_CreditorInvoice"
            sSql = " UPDATE [FMS_CreditorInvoice] "
            sSql = sSql & " SET "
            sSql = sSql & " [InvoiceUpdated] = " & CType(ynValue, Integer) & " "
            If ynValue = YesNoType.True Then
                sSql = sSql & " , [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Updated, typConnection) & " "
            Else
                sSql = sSql & " , [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Working, typConnection) & " "
            End If
            sSql = sSql & " , [GLPeriodID] = " & lGLPeriodID

            If ynValue = YesNoType.False Then
                'also remove approval lock via flag and clear current lock data
                sSql = sSql & " , PaymentApprovedFlag = " & 0
                sSql = sSql & " , ApprovedByID = 0, WhenApproved = NULL "
            End If

            sSql = sSql & " WHERE "
            ' The trailing newline lets callers append further statements to the same batch.
            sSql = sSql & " [ID] = " & lInvoiceID & " " & vbNewLine

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' Builds the move between Updated and Distributed. True sets status to Distributed. False
    ''' falls back to Updated, not Working, because distribution follows the update step.
    ''' InvoiceUpdated is left as it is.
    ''' </summary>
    Public Shared Function GetSQL_UpdateInvoiceDistributedFlag(ByVal lInvoiceID As Long, ByVal ynValue As LANTAVIA.Enums.YesNoType, ByVal typConnection As IConnectionVars) As String

        Dim sSql As String = ""

        Try

            'Update "FMS_CreditorInvoice"
            sSql = " UPDATE [FMS_CreditorInvoice] "
            sSql = sSql & " SET "
            sSql = sSql & " [IsDistributed] = " & CType(ynValue, Integer) & " "

            If ynValue = YesNoType.True Then
                sSql = sSql & " , [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Distributed, typConnection) & " "
            Else
                sSql = sSql & " , [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Updated, typConnection) & " "
            End If

            sSql = sSql & " WHERE "
            sSql = sSql & " [ID] = " & lInvoiceID & " " & vbNewLine

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

#End Region

#Region " Other Functions "

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the clause overload, passing both options
    ''' through.
    ''' </summary>
    Public Shared Function GetFMS_CreditorInvoice(ByVal lFMS_CreditorInvoiceID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bGetSenderReceiver As Boolean = True, Optional ByVal bGetInvoiceFullDetails As Boolean = False) As cls_FMS_CreditorInvoice

        Dim typFMS_CreditorInvoice As New cls_FMS_CreditorInvoice

        Try
            typFMS_CreditorInvoice = GetFMS_CreditorInvoice(" WHERE [ID] = " & lFMS_CreditorInvoiceID, typConnection, bGetSenderReceiver, bGetInvoiceFullDetails)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CreditorInvoice

    End Function

    ''' <summary>
    ''' Loads one invoice by any WHERE clause. Only the first matching row is used, even when the
    ''' clause matches several. The creditor is always attached. The sender/receiver is attached
    ''' unless bGetSenderReceiver is False. Full details add distributions and containers, but not
    ''' purchase order links or manifests. When no row matches, the blank object still goes through
    ''' PopulateCreditor with whatever CreditorID it starts with.
    ''' </summary>
    Public Shared Function GetFMS_CreditorInvoice(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars, Optional ByVal bGetSenderReceiver As Boolean = True, Optional ByVal bGetInvoiceFullDetails As Boolean = False) As cls_FMS_CreditorInvoice

        Dim typFMS_CreditorInvoice As New cls_FMS_CreditorInvoice

        Try
            Dim sSql As String = ""

            sSql = GetSQL_FMS_CreditorInvoice(typConnection, sSearchClause)

            typFMS_CreditorInvoice = Populate_FMS_CreditorInvoice(typConnection.dbcConnector.GetDataSet(sSql), typConnection)

            PopulateCreditor(typFMS_CreditorInvoice, typConnection)

            If bGetSenderReceiver Then
                PopulateSenderReceiver(typFMS_CreditorInvoice, typConnection)
            End If

            If bGetInvoiceFullDetails Then
                typFMS_CreditorInvoice.InvoiceDistributions = clsCreditorInvoiceDistribution.GetCreditorInvoiceDistributions(typFMS_CreditorInvoice.ID, typConnection)
                typFMS_CreditorInvoice.InvoiceContainers = clsCreditorInvoiceContainer.GetCreditorInvoiceContainers_GenericList(typFMS_CreditorInvoice.ID, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CreditorInvoice

    End Function
#End Region

#Region "GetDetails"

    ''' <summary>
    ''' Lookup used by search text boxes. It resolves one invoice by ID or by InvoiceNo (sCode) and
    ''' fills lID and sCode on success. sSearch1 optionally filters on InvoiceUpdated and sSearch2
    ''' on CreditorID. _bInvoiceOnly fixes the record kind. The instance has no connection of its
    ''' own, so all database work goes through chlHandler.DatabaseObject.
    ''' </summary>
    Private Function IgetDetails_GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Try

            Dim sSql As String

            sSql = ""
            sSql = sSql & " SELECT "

            ' For non-ID searches, TOP 2 is enough to tell a unique match from an ambiguous one
            ' without reading more rows. A search by ID needs no limit.
            If eSearch <> eSearchField.ID Then
                sSql = sSql & "  TOP 2 "
            End If

            sSql = sSql & "  [ID] "
            sSql = sSql & "  , [InvoiceNo] "
            sSql = sSql & " FROM "
            sSql = sSql & "   [FMS_CreditorInvoice] "

            If eSearch = eSearchField.ID Then
                sSql = sSql & " WHERE [ID] = " & lID
            Else
                sSql = sSql & " WHERE "

                Select Case eSearch
                    Case eSearchField.Code
                        sSql = sSql & " [InvoiceNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                    Case Else
                        'do nothing
                End Select

                ' Val reads the leading number of the text, so an empty or non-numeric sSearch2
                ' gives 0 and no creditor filter is added. For example, "17" adds AND CreditorID =
                ' 17.
                If Val(sSearch2) <> 0 Then
                    sSql = sSql & " AND CreditorID = " & CLng(Val(sSearch2))
                End If
            End If

            ' Any non-empty sSearch1 becomes an InvoiceUpdated filter. For example, "1" keeps only
            ' updated invoices and "0" only those not yet updated.
            If sSearch1 <> "" Then
                sSql = sSql & " AND [InvoiceUpdated] = " & CLng(Val(sSearch1))
            End If

            ' Every lookup is limited to one record kind. Service documents, working invoices and
            ' other kinds are never returned here.
            If _bInvoiceOnly Then
                sSql = sSql & " AND [AdjustNoteFlag] = " & eCreditorInvoiceRecType.Invoice
            Else
                sSql = sSql & " AND [AdjustNoteFlag] = " & eCreditorInvoiceRecType.Adjustment
            End If


            Dim dtsResult As DataSet
            dtsResult = chlHandler.DatabaseObject.GetDataSet(sSql)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsResult)
                Case TrueFalseErrorType.NotSet
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.False
                    ' Two rows mean the code is ambiguous. The lookup fails and the ByRef
                    ' arguments are left unchanged.
                    If dtsResult.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        ' On a unique match the stored invoice number and ID are written back to
                        ' the caller. The description is cleared because invoices have none in
                        ' this lookup.
                        sCode = dtsResult.Tables(0).Rows(0)("InvoiceNo")
                        sDescription = ""
                        lID = dtsResult.Tables(0).Rows(0)("ID")
                        Return True
                    End If
            End Select

        Catch ex As Exception
            ' This path reports with Exclamation, unlike the Critical style used elsewhere in the
            ' class, and then falls through to False.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Exclamation)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Reverses an invoice in one batch. It sets status to Reversed, releases the purchase order
    ''' and purchase credit, flags affected stock distributions, undoes type-specific effects, and
    ''' unwinds manifest links. lExistStatusID is the status the caller last saw. If the stored
    ''' status has changed since, the user gets a message and nothing is written.
    ''' </summary>
    Public Shared Function CancelInvoice(ByVal lInvoiceID As Long, ByVal lExistStatusID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False

        Dim sSQL As String = ""

        Try
            Dim typInvoice As New cls_FMS_CreditorInvoice
            Dim typInvoiceManifest As New cls_FMS_CreditorInvoiceManifest
            Dim colInvoiceManifests As New List(Of cls_FMS_CreditorInvoiceManifest)

            typInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(lInvoiceID, typConnection)

            ' Guards against acting on stale data, for example when another user has already
            ' updated or reversed the invoice since it was displayed.
            If typInvoice.StatusID <> lExistStatusID Then
                typConnection.chlHandler.MLMsg_Handler("clsCreditorInvoice_1", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' Statements are concatenated into one string and separated only by spaces or
            ' newlines, so they all go to CompleteTransaction together.
            sSQL = " UPDATE [FMS_CreditorInvoice] "
            sSQL = sSQL & " SET [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Reversed, typConnection)
            sSQL = sSQL & " WHERE [ID] = " & lInvoiceID

            sSQL &= " UPDATE PurchaseOrder "
            sSQL &= "   SET InvoiceID = 0 "
            sSQL = sSQL & " , FinancialStatusID = " & clsPurchaseOrderFinStatusVar.GetValue(ePurchaseOrderFinStatus.AwaitingInvoice, typConnection)

            ' When the header names a purchase order it is released by its own ID; otherwise
            ' orders are matched by their InvoiceID.
            If typInvoice.PurchaseOrderID > 0 Then
                sSQL = sSQL & " WHERE ID = " & typInvoice.PurchaseOrderID
            Else
                sSQL = sSQL & " WHERE InvoiceID = " & typInvoice.ID
            End If
            sSQL = sSQL & vbNewLine

            ' Stock distributions of the received purchase order are flagged for redistribution,
            ' matched with the same purchase order choice as the release statement above.
            sSQL = sSQL & " UPDATE WMS_StockDistribution SET NeedsRedistributionFlag = " & YesNoType.True
            sSQL = sSQL & " FROM PurchaseOrder "
            sSQL = sSQL & " INNER JOIN WMS_StockDistribution ON WMS_StockDistribution.DocumentID = PurchaseOrder.ID AND WMS_StockDistribution.DocumentType = " & eStockDistributionType.PurchaseOrderReceived
            If typInvoice.PurchaseOrderID > 0 Then
                sSQL = sSQL & " WHERE PurchaseOrder.ID = " & typInvoice.PurchaseOrderID & vbNewLine
            Else
                sSQL = sSQL & " WHERE PurchaseOrder.InvoiceID = " & typInvoice.ID & vbNewLine
            End If

            ' A purchase credit is released and set back to AwaitingInvoice only when the invoice
            ' names one.
            If typInvoice.PurchaseCreditID > 0 Then

                sSQL &= " UPDATE PurchaseCredit "
                sSQL &= "   SET InvoiceID = 0 "
                sSQL = sSQL & " , FinancialStatusID = " & clsPurchaseCreditFinStatusVar.GetValue(ePurchaseCreditFinStatus.AwaitingInvoice, typConnection)

                sSQL = sSQL & " WHERE ID = " & typInvoice.PurchaseCreditID & vbNewLine

            End If

            ' Select Case evaluates each lookup in turn until one equals DocReferenceTypeID.
            ' Subcontractor-referenced invoices cancel their subcontractor payments.
            ' Manifest-referenced invoices set the referenced manifest back to Not_Invoiced. Other
            ' kinds need no extra statement.
            Select Case typInvoice.DocReferenceTypeID
                Case clsCreditorInvoiceTypeVar.GetValue(e_Creditor_Invoice_Type.SubcontractorReference, ReturnTypes.ID, typConnection)
                    sSQL &= clsSubcontractorPaymentFunction.GetSQL_CancelSubcontractorPaymentByInvoiceID(lInvoiceID, typConnection)

                Case clsCreditorInvoiceTypeVar.GetValue(e_Creditor_Invoice_Type.Manifest, ReturnTypes.ID, typConnection)
                    sSQL &= clsManifestInvoicingFunction.GetSQL_UpdateManifestFinancialStatus(typInvoice.DocReferenceID, eSubcontractorPaymentStatus.Not_Invoiced, typConnection)

                Case Else
                    'do nothing
            End Select

            ' Each manifest linked through FMS_CreditorInvoiceManifest gets its fully invoiced
            ' flag cleared, with its linked amount and this invoice ID passed to the builder. The
            ' link rows are then removed.
            colInvoiceManifests = clsCreditorInvoiceManifest.GetFMS_CreditorInvoiceManifestList(lInvoiceID, typConnection)

            For Each typInvoiceManifest In colInvoiceManifests
                sSQL &= clsManifestInvoicingFunction.GetSQL_UpdateManifestFullyInvoicedStatusAndInvoiceTotal(typInvoiceManifest.ManifestID, YesNoType.False, typInvoiceManifest.Amount, lInvoiceID, typConnection)
                ' This DELETE removes every link of the invoice and is appended once per manifest,
                ' so only its first run in the batch removes rows.
                sSQL &= " DELETE FROM FMS_CreditorInvoiceManifest WHERE CreditorInvoiceID = " & lInvoiceID & vbNewLine
            Next

            ' The whole batch is handed to clsCommonFunctions.CompleteTransaction, and its result
            ' becomes the return value. False is returned early only for the stale status case.
            bResult = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Sets or clears the printed flag of one invoice as 1 or 0. ExecSQL runs it directly, outside
    ''' any transaction, and a failure is reported with the connector's last error.
    ''' </summary>
    Public Shared Function SetInvoicePrinted(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bIsPrinted As Boolean = True) As Boolean
        Dim bSuccess As Boolean = False
        Dim nInvoicePrinted As Integer = 1
        Try
            If Not bIsPrinted Then nInvoicePrinted = 0
            Dim sSql As String = ""

            sSql = " UPDATE [FMS_CreditorInvoice] "
            sSql = sSql & " SET [InvoicePrinted] = " & nInvoicePrinted
            sSql = sSql & " WHERE [ID] = " & lInvoiceID

            bSuccess = typConnection.dbcConnector.ExecSQL(sSql)

            If Not bSuccess Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Marks several invoices as printed in one statement. For example, IDs 5 and 9 produce WHERE
    ''' [ID] IN ( 5, 9 ). There is no overload for clearing the flag on a list.
    ''' </summary>
    Public Shared Function SetInvoicePrinted(ByVal lstInvoiceIDs As List(Of Long), ByVal typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try

            Dim sSql As String = ""

            sSql = " UPDATE [FMS_CreditorInvoice] "
            sSql = sSql & " SET [InvoicePrinted] = 1 "
            sSql = sSql & " WHERE [ID] IN ( "

            For ix As Integer = 0 To lstInvoiceIDs.Count - 1
                If ix > 0 Then sSql = sSql & ", "
                sSql = sSql & lstInvoiceIDs(ix)
            Next ix

            sSql = sSql & " ) "

            bSuccess = typConnection.dbcConnector.ExecSQL(sSql)

            If Not bSuccess Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Returns the ID of a live invoice with this number for the creditor, ignoring reversed ones.
    ''' It returns 0 when none matches or the lookup fails, and the first row's ID when several
    ''' match.
    ''' </summary>
    Public Shared Function GetInvoiceID(ByVal sInvoiceNo As String, ByVal lCreditorID As Long, ByVal typConnection As IConnectionVars) As Long

        Dim lInvoiceID As Long = 0

        Try

            Dim sSql As String = ""
            Dim sSql_Condition As String = ""

            With typConnection.dbcConnector
                sSql_Condition = " WHERE [InvoiceNo] = " & typConnection.dbcConnector.Str2SQL(sInvoiceNo)
                sSql_Condition &= " AND CreditorID = " & lCreditorID
                sSql_Condition &= " AND StatusID <> " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Reversed, typConnection)

                sSql = GetSQL_FMS_CreditorInvoice(typConnection, sSql_Condition)

                Dim dtsResult As DataSet = typConnection.dbcConnector.GetDataSet(sSql)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
                    Case TrueFalseErrorType.NotSet
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                        Return 0
                    Case TrueFalseErrorType.True
                        Return 0
                    Case TrueFalseErrorType.False
                        ' The ID is read as text and converted with Val, then narrowed to Long on
                        ' assignment.
                        lInvoiceID = Val(dtsResult.Tables(0).Rows(0)("ID").ToString)
                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lInvoiceID

    End Function

    ''' <summary>
    ''' Checks whether another live invoice of the same creditor, other than lInvoiceID, uses
    ''' sInvoiceRef. It gives the same answer as IsExistInvoice with bInvoiceRef True, except that a
    ''' failed lookup or an exception returns False here, not True.
    ''' </summary>
    Public Shared Function CheckInvoiceRefExists(ByVal sInvoiceRef As String, ByVal lCreditorID As Long, ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try

            Dim sSql As String = ""
            Dim sSql_Condition As String = ""

            With typConnection.dbcConnector
                sSql_Condition = " WHERE [InvoiceRef] = " & typConnection.dbcConnector.Str2SQL(sInvoiceRef)
                sSql_Condition &= " AND CreditorID = " & lCreditorID
                sSql_Condition &= " AND ID <> " & lInvoiceID
                sSql_Condition &= " AND StatusID <> " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Reversed, typConnection)

                sSql = GetSQL_FMS_CreditorInvoice(typConnection, sSql_Condition)

                Dim dtsResult As DataSet = typConnection.dbcConnector.GetDataSet(sSql)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
                    Case TrueFalseErrorType.NotSet
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                        Return False
                    Case TrueFalseErrorType.True
                        Return False
                    Case TrueFalseErrorType.False
                        bResult = True
                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


        Return bResult
    End Function

    ''' <summary>
    ''' Exports one invoice to a PDF file through the FMS_RecipientCreatedInvoice print layout. The
    ''' invoice ID reaches the layout as the %InvoiceID% entry of the hashtable. The result is
    ''' whatever clsPrinting.PrintToPDF returns, or False after an exception.
    ''' </summary>
    Public Shared Function PrintInvoiceToPDF(lInvoiceID As Long, sFilePathAndFilename As String, typConnection As IConnectionVars) As Boolean
        Dim bExported As Boolean = False

        Try
            Dim psPrinterSettings As New PrinterSettings
            Dim htInvoiceHashtable As New Hashtable

            htInvoiceHashtable("%InvoiceID%") = lInvoiceID

            bExported = clsPrinting.PrintToPDF(sFilePathAndFilename, "FMS_RecipientCreatedInvoice", typConnection, htInvoiceHashtable)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bExported

    End Function

    ''' <summary>
    ''' Approves the listed invoices for payment under the current user, stamped with the server
    ''' clock. Only invoices not yet approved and already updated are changed, so an invoice
    ''' approved earlier keeps its original approver and time. Success means the statement ran, not
    ''' that any row changed. For example, IDs 3 and 7 give IN (3,7).
    ''' </summary>
    Public Shared Function ApproveInvoicesForPayment(ByVal lstInvoiceID As List(Of Long), ByVal typConnection As IConnectionVars) As Boolean

        Dim bSuccess As Boolean = False

        Try
            Dim sSql As String = ""

            sSql = "UPDATE FMS_CreditorInvoice SET PaymentApprovedFlag = " & 1
            sSql &= " , ApprovedbyID = " & typConnection.chlHandler.UserID
            sSql &= " , WhenApproved = GetDate() "
            sSql &= " FROM FMS_CreditorInvoice "
            sSql &= " WHERE ID IN (" & String.Join(",", lstInvoiceID) & ") "
            sSql &= " AND PaymentApprovedFlag = " & 0

            sSql &= " AND InvoiceUpdated = " & 1      'ensure invoice is updated


            bSuccess = typConnection.dbcConnector.ExecSQL(sSql)
            If Not bSuccess Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            Return bSuccess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Clears the payment hold on the listed invoices, but only if none of them is record-locked.
    ''' Each invoice's lock is checked first, and any lock state other than False, including an
    ''' error, counts as locked. If even one is locked, the user is shown the collected invoice
    ''' numbers and lock holders, and no invoice is changed.
    ''' </summary>
    Public Shared Function RemovePaymentHoldForInvoices(ByVal lstInvoiceID As List(Of Long), ByVal typConnection As IConnectionVars) As Boolean

        Try
            Dim sSql As String = ""

            Dim sLockedInvoiceNumbers As String = ""

            For Each lInvoiceID In lstInvoiceID
                Dim sUserName As String = ""

                ' The lock record is looked up by the CreditorInvoice record lock type, resolved
                ' from parameters on each pass, and by the invoice ID.
                Dim typRecordLock As cls_RecordLock = clsRecordLock.Populate(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.SearchCriteria, eRecordLockType.CreditorInvoice), lInvoiceID, typConnection)

                If clsRecordLock.CheckLock(typRecordLock, False, typConnection, sUserName) <> TrueFalseErrorType.False Then
                    ' The invoice is loaded without its sender/receiver only to get its number for
                    ' the message.
                    Dim sInvoiceNo As String = clsCreditorInvoice.GetFMS_CreditorInvoice(lInvoiceID, typConnection, False).InvoiceNo

                    sLockedInvoiceNumbers &= "Invoice " & sInvoiceNo & " locked by " & sUserName
                End If

            Next

            If sLockedInvoiceNumbers <> "" Then
                typConnection.chlHandler.MLMsg_Handler("stdRecordsLocked", MsgBoxStyle.Exclamation, {sLockedInvoiceNumbers})
                Return False
            Else
                sSql = "UPDATE FMS_CreditorInvoice SET PaymentHoldID = 0 "
                sSql &= " FROM FMS_CreditorInvoice "
                sSql &= " WHERE ID IN (" & String.Join(",", lstInvoiceID) & ") "

                ' Rows with no hold are skipped, so invoices that have none are not rewritten.
                sSql &= " AND PaymentHoldID <> 0 "

            End If

            ' Runs directly through ExecSQL, outside any transaction.
            Dim bSuccess As Boolean = typConnection.dbcConnector.ExecSQL(sSql)

            If Not bSuccess Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            Return bSuccess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Records that Dispose has already run; the class has no resources to release.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The disposing branch is empty because the class holds nothing to release. Only the flag
        ' is set.
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector that finalization is not needed after an explicit Dispose.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
