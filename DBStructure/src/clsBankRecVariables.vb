''' <summary>
''' Loads bank-reconciliation lookup values once from parameter tables and keeps them in shared
''' fields for the rest of the program. Initialise reads four parameter groups in turn. For each row
''' it matches NumField1 against an enum member, then stores either a populated cls_Param or the
''' row's ID in the matching field. It then finds three more IDs with single lookups. Fields are
''' only meaningful after Initialise has run; any field whose row is not found keeps Nothing or
''' zero.
''' </summary>
Public Class clsBankRecVariables
    ''' <summary>
    ''' Only Initialise sets this flag, and nothing in this class clears it, so the cached values
    ''' last for the life of the process.
    ''' </summary>
    Public Shared Initialised As Boolean

    ''' <summary>
    ''' Full parameter records for document reference types, taken from DOCUMENT_REF_TYPE rows; a
    ''' type with no matching row stays Nothing.
    ''' </summary>
    Public Shared BankRecReferenceType_CashReceipt As LANTAVIA.Entities.cls_Param
    Public Shared BankRecReferenceType_Creditorpayment As LANTAVIA.Entities.cls_Param
    Public Shared BankRecReferenceType_ReconciliationExtra As LANTAVIA.Entities.cls_Param
    Public Shared BankRecReferenceType_CreditorInvoice As LANTAVIA.Entities.cls_Param
    Public Shared BankRecReferenceType_Journal As LANTAVIA.Entities.cls_Param
    Public Shared BankRecReferenceType_PromptPay As LANTAVIA.Entities.cls_Param
    Public Shared BankRecReferenceType_Creditorpayment_AutoEFT As LANTAVIA.Entities.cls_Param
    Public Shared BankRecReferenceType_CreditorAdjustmentNote As LANTAVIA.Entities.cls_Param
    Public Shared BankRecReferenceType_BankDeposit As LANTAVIA.Entities.cls_Param

    ''' <summary>
    ''' These hold database row IDs, not enum codes. For example, a row whose NumField1 equals
    ''' eBankReconciliationStatus.Closed and whose ID is 42 makes BankRecStatusID_Closed 42; with no
    ''' such row it stays 0.
    ''' </summary>
    Public Shared BankRecStatusID_Entered As Long
    Public Shared BankRecStatusID_Closed As Long
    Public Shared BankRecStatusID_Balanced As Long
    Public Shared BankRecStatusID_UnBalanced As Long
    Public Shared BankRecStatusID_Cancelled As Long

    ''' <summary>
    ''' Row IDs from the RECONCILIATION_EXTRA_STATUS group, mapped the same way as the bank rec
    ''' statuses.
    ''' </summary>
    Public Shared ReconciliationExtraStatusID_Entered As Long
    Public Shared ReconciliationExtraStatusID_Distributed As Long
    Public Shared ReconciliationExtraStatusID_Cancelled As Long

    ''' <summary>
    ''' Full parameter records from the RECONCILIATION_EXTRA_TYPE group.
    ''' </summary>
    Public Shared ReconciliationExtraType_Income As LANTAVIA.Entities.cls_Param
    Public Shared ReconciliationExtraType_Expense As LANTAVIA.Entities.cls_Param

    ''' <summary>
    ''' Filled by direct GetParamID lookups after the four parameter groups have been read.
    ''' </summary>
    Public Shared ExtraIncomeTaxMatrixID As Long
    Public Shared ExtraExpenseTaxMatrixID As Long
    Public Shared ExtraItemBASDocumentTypeID As Long


    ''' <summary>
    ''' typConnection supplies the parameter reader, the dataset checker and the error handler used
    ''' for every step.
    ''' </summary>
    Public Shared Sub Initialise(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            'Global, so that it is not reinitialised unless this function is called from a 'new' menu procedure....
            If Initialised Then Exit Sub
            ' The flag is set before any loading starts, so an exception part way through still
            ' marks the work as done; later calls exit early and do not retry.
            Initialised = True

            Dim dstData As DataSet


            'Document Reference Type parameters..................................................
            dstData = typConnection.prmParameters.GetParamDataset("DOCUMENT_REF_TYPE", True, False)


            ' An empty group reports the connector's last error as critical, but loading goes on
            ' with the next group; the fields for this group keep their defaults.
            If typConnection.dbcConnector.DatasetIsEmpty(dstData) = TriState.True Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else

                For intCount = 0 To dstData.Tables(0).Rows.Count - 1
                    ' Rows are matched by the code in NumField1, not by position or ID. Rows with
                    ' codes not listed are skipped. If two rows share a code, the later row
                    ' overwrites the earlier one.
                    Select Case dstData.Tables(0).Rows(intCount)("NumField1")
                        Case eDocumentReferenceType.CashReceipt
                            ' PopulateParam builds the parameter object from row intCount of the
                            ' dataset.
                            BankRecReferenceType_CashReceipt = typConnection.prmParameters.PopulateParam(dstData, intCount)

                        Case eDocumentReferenceType.Creditor
                            ' The Creditor code fills the creditor payment field.
                            BankRecReferenceType_Creditorpayment = typConnection.prmParameters.PopulateParam(dstData, intCount)


                        Case eDocumentReferenceType.ReconciliationExtra
                            BankRecReferenceType_ReconciliationExtra = typConnection.prmParameters.PopulateParam(dstData, intCount)


                        Case eDocumentReferenceType.CreditorInvoice
                            BankRecReferenceType_CreditorInvoice = typConnection.prmParameters.PopulateParam(dstData, intCount)


                        Case eDocumentReferenceType.Journal
                            BankRecReferenceType_Journal = typConnection.prmParameters.PopulateParam(dstData, intCount)

                        Case eDocumentReferenceType.PromptPay
                            BankRecReferenceType_PromptPay = typConnection.prmParameters.PopulateParam(dstData, intCount)

                        Case eDocumentReferenceType.CreditorAutoEFT
                            BankRecReferenceType_Creditorpayment_AutoEFT = typConnection.prmParameters.PopulateParam(dstData, intCount)

                        Case eDocumentReferenceType.CreditorAdjustmentNote
                            BankRecReferenceType_CreditorAdjustmentNote = typConnection.prmParameters.PopulateParam(dstData, intCount)

                        Case eDocumentReferenceType.BankDeposit
                            BankRecReferenceType_BankDeposit = typConnection.prmParameters.PopulateParam(dstData, intCount)


                    End Select

                Next
            End If

            'Bank Rec Status parameters..........................................................
            dstData = typConnection.prmParameters.GetParamDataset("BANK_RECONCILIATION_STATUS", True, False)

            If typConnection.dbcConnector.DatasetIsEmpty(dstData) = TriState.True Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else

                For intCount = 0 To dstData.Tables(0).Rows.Count - 1
                    ' For statuses only the row's ID column is kept, not a full parameter object.
                    Select Case dstData.Tables(0).Rows(intCount)("NumField1")
                        Case eBankReconciliationStatus.Entered
                            BankRecStatusID_Entered = dstData.Tables(0).Rows(intCount)("ID")
                        Case eBankReconciliationStatus.Closed
                            BankRecStatusID_Closed = dstData.Tables(0).Rows(intCount)("ID")
                        Case eBankReconciliationStatus.Cancelled
                            BankRecStatusID_Cancelled = dstData.Tables(0).Rows(intCount)("ID")
                        Case eBankReconciliationStatus.Balanced
                            BankRecStatusID_Balanced = dstData.Tables(0).Rows(intCount)("ID")
                        Case eBankReconciliationStatus.Unbalanced
                            BankRecStatusID_UnBalanced = dstData.Tables(0).Rows(intCount)("ID")

                    End Select
                Next
            End If

            'Reconcilliation Extra status parameters...............................................
            dstData = typConnection.prmParameters.GetParamDataset("RECONCILIATION_EXTRA_STATUS", True, False)

            ' Same empty-group handling as above: report the error and leave these status IDs at
            ' zero.
            If typConnection.dbcConnector.DatasetIsEmpty(dstData) = TriState.True Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else

                For intCount = 0 To dstData.Tables(0).Rows.Count - 1
                    Select Case dstData.Tables(0).Rows(intCount)("NumField1")
                        Case eReconciliationExtraStatus.Entered
                            ReconciliationExtraStatusID_Entered = dstData.Tables(0).Rows(intCount)("ID")
                        Case eReconciliationExtraStatus.Distributed
                            ReconciliationExtraStatusID_Distributed = dstData.Tables(0).Rows(intCount)("ID")
                        Case eReconciliationExtraStatus.Cancelled
                            ReconciliationExtraStatusID_Cancelled = dstData.Tables(0).Rows(intCount)("ID")

                    End Select
                Next
            End If

            'Reconcilliation Extra type..........................................................
            dstData = typConnection.prmParameters.GetParamDataset("RECONCILIATION_EXTRA_TYPE", True, False)

            ' An empty type group leaves both extra-type fields as Nothing.
            If typConnection.dbcConnector.DatasetIsEmpty(dstData) = TriState.True Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else

                For intCount = 0 To dstData.Tables(0).Rows.Count - 1
                    Select Case dstData.Tables(0).Rows(intCount)("NumField1")
                        Case eReconciliationExtraType.Income
                            ReconciliationExtraType_Income = typConnection.prmParameters.PopulateParam(dstData, intCount)
                        Case eReconciliationExtraType.Expense
                            ReconciliationExtraType_Expense = typConnection.prmParameters.PopulateParam(dstData, intCount)

                    End Select
                Next
            End If

            ' Finds the GL_MATRIX_NAME row whose text is BANK_REC_TAX_INCOME. These three lookups
            ' run even when the earlier groups were empty.
            ExtraIncomeTaxMatrixID = typConnection.prmParameters.GetParamID("GL_MATRIX_NAME", LANTAVIA.Enums.SearchParam_Types.ParamText, "BANK_REC_TAX_INCOME", LANTAVIA.Enums.SearchParam_SortByTypes.NumField1)
            ExtraExpenseTaxMatrixID = typConnection.prmParameters.GetParamID("GL_MATRIX_NAME", LANTAVIA.Enums.SearchParam_Types.ParamText, "BANK_REC_TAX_EXPENSE", LANTAVIA.Enums.SearchParam_SortByTypes.NumField1)
            ' Unlike the two matrix lookups, this one searches BAS_DOCUMENT_TYPE by its numeric
            ' field rather than by text.
            ExtraItemBASDocumentTypeID = typConnection.prmParameters.GetParamID("BAS_DOCUMENT_TYPE", LANTAVIA.Enums.SearchParam_Types.NumField1, 5, LANTAVIA.Enums.SearchParam_SortByTypes.NumField1)

        Catch ex As Exception

            ' Any exception stops the remaining loads, so every field after the failing step keeps
            ' its default. Because Initialised is already true, a later call will not fill them
            ' in.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
