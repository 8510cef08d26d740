' Defines a flat table of named string constants and nothing else, so it holds no state, needs no
' instance and imposes no call order. Code elsewhere reads a member through the class name and
' gets back the quoted text, which in most entries is an upper-case key. Callers compile against
' the member name, while any run-time comparison or lookup sees only the quoted text, and the two
' do not always read alike. Blank lines split the members into runs sorted roughly by the first
' letter of the member name.
Option Strict On
Option Explicit On

''' <summary>
''' In Visual Basic every Const member is implicitly Shared, so each one is read as
''' clsParamName.Name without creating an object, and an instance would expose nothing more.
''' Constant values are copied into calling code when that code is compiled, so a changed quoted
''' value reaches another assembly only after it is rebuilt, and any text already saved under the
''' old value no longer matches the new one.
''' </summary>
Public Class clsParamName

	''' <summary>
	''' Most values are the member name split into upper-case words joined by underscores, so
	''' AccidentsFileStatus gives ACCIDENTS_FILE_STATUS. That pattern cannot be used to rebuild a
	''' value from a name, because many members below drop, add, shorten or reorder words. When
	''' tracing where a key is used, search for the quoted text as well as the member name.
	''' </summary>
	Public Const ABALodgeRefSequence = "ABA_LODGEREF_SEQUENCE"
	Public Const ABASetting = "ABA_SETTING"
	Public Const AccidentsFileStatus = "ACCIDENTS_FILE_STATUS"
	Public Const AccountClassification = "ACCOUNT_CLASSIFICATION"
	''' <summary>
	''' Here and in ADJUSTMENTTYPE the words run together with no underscore, as they also do in
	''' DATABASEGROUP, DAYOFWEEK, EVENTTYPE, IMPORTMAPPINGTYPE, VOUCHERTYPE, TRUEFALSE and YESNO. An
	''' underscore-based guess such as ADHOC_REPORT is a different string and does not equal this
	''' value.
	''' </summary>
	Public Const AdhocReport = "ADHOCREPORT"
	Public Const AdjustmentType = "ADJUSTMENTTYPE"
	Public Const Alignment = "ALIGNMENT"
	''' <summary>
	''' The alternate-format members come in pairs, a Formats list and a matching FormatLink, for
	''' customer orders, debtor statements, purchase credit invoices, sales order invoices and sales
	''' order pick slips. Both halves of each pair share a value stem, for example
	''' ALT_CUSTOMERORDER_FORMATS and ALT_CUSTOMERORDER_FORMAT_LINK, so the halves can be matched by
	''' that stem.
	''' </summary>
	Public Const AltCustomerOrderFormatLink = "ALT_CUSTOMERORDER_FORMAT_LINK"
	Public Const AltCustomerOrderFormats = "ALT_CUSTOMERORDER_FORMATS"
	''' <summary>
	''' The value leaves out the word DEBTOR that the member name carries, so this pair resolves to
	''' ALT_STATEMENT_FORMAT_LINK and ALT_STATEMENT_FORMATS. A text search for DEBTOR will not find
	''' these two keys.
	''' </summary>
	Public Const AltDebtorStatementFormatLink = "ALT_STATEMENT_FORMAT_LINK"
	Public Const AltDebtorStatementFormats = "ALT_STATEMENT_FORMATS"
    Public Const AltenatePalletLabelFormat = "ALTERNATE_PALLET_LABEL_FORMAT"
	Public Const AlternateExportDetails = "ALTERNATE_EXPORT_DETAILS"
	''' <summary>
	''' In the values, PurchaseCred becomes PC and SalesOrd becomes SO in this and the following
	''' pairs, and the pick-slip pair writes PICKSLIP as one word.
	''' </summary>
	Public Const AltPurchaseCredInvFormatLink = "ALT_PC_INVOICE_FORMAT_LINK"
	Public Const AltPurchaseCredInvFormats = "ALT_PC_INVOICE_FORMATS"
	Public Const AltSalesOrdInvFormatLink = "ALT_SO_INVOICE_FORMAT_LINK"
	Public Const AltSalesOrdInvFormats = "ALT_SO_INVOICE_FORMATS"
	Public Const AltSalesOrdPickFormatLink = "ALT_SO_PICKSLIP_FORMAT_LINK"
	Public Const AltSalesOrdPickFormats = "ALT_SO_PICKSLIP_FORMATS"
	''' <summary>
	''' The value is only the fixed text API_KEYS. No key, token or credential is held in this
	''' class.
	''' </summary>
	Public Const APIKeys = "API_KEYS"
	Public Const APIType = "API_TYPE"
	Public Const APIAuthorisationType = "API_AUTHORISATION_TYPE"
	Public Const ApportionMethod = "APPORTION_METHOD"
	Public Const ArchiveModule = "ARCHIVE_MODULE"
	Public Const ArrowDirection = "ARROW_DIRECTION"
	''' <summary>
	''' The asset member names put an underscore after Asset, and the values start with ASSET_. The
	''' depreciation member shortens its value to ASSET_DEPREC_METHOD, so a search for DEPRECIATION
	''' misses it.
	''' </summary>
	Public Const Asset_Category = "ASSET_CATEGORY"
	Public Const Asset_Department = "ASSET_DEPARTMENT"
    Public Const Asset_DepreciationMethod = "ASSET_DEPREC_METHOD"
    Public Const Asset_Location = "ASSET_LOCATION"
    Public Const Asset_TransactionType = "ASSET_TRANSACTION_TYPE"
	Public Const Audit_Source = "AUDIT_SOURCE"
	Public Const AutoChequePrintFormat = "AUTO_CHEQUE_PRINT_FORMAT"
    Public Const AutoDistributionConfig = "AUTO_DISTRIBUTION_CONFIG"
    Public Const AutoNumber = "AUTO_NUMBER"
    Public Const B2BCommodity = "B2B_COMMODITY"
	Public Const B2BCriteria = "B2B_CRITERIA"
    ''' <summary>
    ''' Unlike most members, this value adds a prefix the name lacks: Bank yields FMS_BANK, not
    ''' BANK. None of the BANK_ members on the following lines equals FMS_BANK.
    ''' </summary>
    Public Const Bank = "FMS_BANK"
    Public Const Bank_ABA_File_Format = "BANK_ABA_FILE_FORMAT"
	Public Const BankDepositPrintFormat = "BANK_DEPOSIT_PRINT_FORMAT"
    Public Const BankReconciliationStatus = "BANK_RECONCILIATION_STATUS"
	Public Const BankRecPrintingFormat = "BANK_REC_PRINTING_FORMAT"
	Public Const BarcodeCharacterSet = "BARCODE_CHARACTERSET"
	Public Const BarcodeOrientation = "BARCODE_ORIENTATION"
	Public Const BarcodeScanAction = "BARCODE_SCAN_ACTION"
	Public Const BarcodeSetting = "BARCODE_SETTING"
	Public Const BarCodeSymbology = "BARCODE_SYMBOLOGY"
	Public Const BarcodeType = "BARCODE_TYPE"
	Public Const BASCategory = "BAS_CATEGORY"
	Public Const BASDefaultTax = "BAS_DEFAULT_TAX"
	Public Const BASDocumentType = "BAS_DOCUMENT_TYPE"
    Public Const BASPeriodStatus = "BAS_PERIOD_STATUS"
    Public Const BatchCardCompletionFormat = "BATCH_CARD_COMPLETION_FORMAT"
	Public Const BatchCardPackagePrint = "BATCH_CARD_PACKAGE_PRINT_FORMAT"
	Public Const BatchCardPrintFormat = "BATCH_CARD_PRINT_FORMAT"
	Public Const BatchCardStatus = "BATCH_CARD_STATUS"
	Public Const BatchPickJobPrintingFormat = "BATCH_PICK_JOB_PRINTING_FORMAT"
	Public Const BatchPickJobStatus = "BATCH_PICK_JOB_STATUS"
	''' <summary>
	''' The value drops the word Rating and gives BIN_ACCESS. The next member writes BINLOCATION as
	''' one word, so the bin keys do not share one spelling of their prefix.
	''' </summary>
	Public Const BinAccessRating = "BIN_ACCESS"
	Public Const BinLocationDisplayOption = "BINLOCATION_DISPLAY_OPTION"
	Public Const BOMPrintingFormat = "BOM_PRINTING_FORMAT"
	Public Const BulkPickSlipPrintingFormat = "BULK_PICKSLIP_PRINTING_FORMAT"
	Public Const BulkPOSortOrder = "BULK_PO_SORT_ORDER"
	Public Const BypassStrongPasswords = "BYPASS_STRONG_PASSWORDS"
    Public Const Carrier = "CARRIER"
	Public Const CarrierCommodity = "CARRIER_COMMODITY"
	Public Const CarrierService = "CARRIER_SERVICE"
	Public Const CashReceiptPrintCopies = "CASH_RECEIPT_PRINT_COPIES"
	Public Const CashReceiptPrintFormat = "CASH_RECEIPT_PRINT_FORMAT"
	Public Const CashReceiptStatus = "CASH_RECEIPT_STATUS"
    ''' <summary>
    ''' The value reorders the member's words and uses the CN prefix, giving CN_CHARGE_METHOD.
    ''' CNQuoteStatus, ConsignmentDuplicateType and ConsignPickupRequestStatus also resolve to CN_
    ''' values, while most other consignment keys spell CONSIGNMENT or CONSIGN in full.
    ''' </summary>
    Public Const ChargeMethod_Consignment = "CN_CHARGE_METHOD"
    Public Const ChargeOrCostType = "CHARGE_OR_COST_TYPE"
    Public Const ChargeType = "CHARGE_TYPE"
	Public Const ChargeTypeFeatures = "CHARGE_TYPE_FEATURES"
    Public Const ChassisStatus = "CHASSIS_STATUS"
    Public Const ChassisType = "CHASSIS_TYPE"
	Public Const CheckContinuation = "CHECK_CONTINUATION"
	Public Const ChequeRunChequeStatus = "CHEQUE_RUN_CHEQUE_STATUS"
	Public Const ChequeStatus = "CHEQUE_STATUS"
    Public Const ChequeType = "CHEQUE_TYPE"
    Public Const ClientPreferencesFields = "CLIENT_PREFERENCES_FIELDS"
    Public Const ClientPreferencesGroupName = "CLIENT_PREFERENCES_GROUPNAME"
    Public Const CNQuoteStatus = "CN_QUOTE_STATUS"
    Public Const Colour = "COLOUR"
    Public Const Commodity = "COMMODITY"
	Public Const CommodityChargeMethod = "COMMODITY_CHARGE_METHOD"
	''' <summary>
	''' The member says Fields but the value says NAMES, giving CONSIGN_DATE_NAMES.
	''' ManifestDateFields and RunSheetDateFields follow the same pattern with MANIFEST_DATE_NAMES
	''' and RUNSHEET_DATE_NAMES.
	''' </summary>
	Public Const ConsignDateFields = "CONSIGN_DATE_NAMES"
	''' <summary>
	''' Financial becomes FIN in this value, and Operational becomes OPER on
	''' ConsignOperationalStatus. The two stay separate keys, CONSIGN_FIN_STATUS and
	''' CONSIGN_OPER_STATUS.
	''' </summary>
	Public Const ConsignFinancialStatus = "CONSIGN_FIN_STATUS"
	Public Const ConsignmentCopies = "CONSIGNMENT_COPIES"
    Public Const ConsignmentCreditReason = "CONSIGNMENT_CREDIT_REASON"
    Public Const ConsignmentCreditScope = "CONSIGNMENT_CREDIT_SCOPE"
    Public Const ConsignmentCreditStatus = "CONSIGNMENT_CREDIT_STATUS"
	Public Const ConsignmentDisplayOptions = "CONSIGNMENT_DISPLAY_OPTIONS"
	Public Const ConsignmentDuplicateType = "CN_DUPLICATE_TYPE"
    Public Const ConsignmentFormField = "CONSIGNMENT_FORM_FIELD"
    ''' <summary>
    ''' Three import-exception members exist for consignments, customer orders and stock orders.
    ''' Only the first two carry IMPORT in their values; the stock order one is
    ''' STOCK_ORDER_EXCEPTION_TYPE.
    ''' </summary>
    Public Const ConsignmentImportExceptionType = "CONSIGNMENT_IMPORT_EXCEPTION_TYPE"
	Public Const ConsignmentLabelFormats = "CONSIGNMENT_LABEL_FORMATS"
	Public Const ConsignmentNumberStatus = "CONSIGNMENT_NUMBER_STATUS"
	Public Const ConsignmentPickupOption = "CONSIGNMENT_PICKUP_OPTION"
	Public Const ConsignmentPrefix = "CONSIGNMENT_PREFIX"
	Public Const ConsignmentPriceAdviceType = "CONSIGNMENT_PRICE_ADVICE_TYPE"
	Public Const ConsignOperationalStatus = "CONSIGN_OPER_STATUS"
	Public Const ConsignPickupRequestStatus = "CN_PICKUP_REQ_STATUS"
	Public Const ContainerTrackingStatus = "CONTAINER_TRACKING_STATUS"
	Public Const ContainerType = "CONTAINER_TYPE"
	Public Const CostDisplayMethod = "COST_DISPLAY_METHOD"
	Public Const CostOfSalesPrintFormat = "COST_OF_SALES_PRINT_FORMAT"
	Public Const CostUpdateMethod = "COST_UPDATE_METHOD"
    Public Const Country = "COUNTRY"
    Public Const CreditCardTypes = "CREDIT_CARD_TYPES"
    Public Const CreditorAccountStatus = "CREDITOR_ACCOUNT_STATUS"
    Public Const CreditorCustomFields = "CREDITOR_CUSTOM_FIELDS"
	''' <summary>
	''' The creditor and debtor ATB members form mirrored sets: a Detail print format, a DueAgeings
	''' key and a DueDetail print format. CREDITOR_DETAIL_ATB_PRINTFORMAT and
	''' CREDITOR_DUE_DETAIL_ATB_PRINTFORMAT differ only by the DUE_ word, so a one-word slip selects
	''' the other key.
	''' </summary>
	Public Const CreditorDetailATBPrintFormat = "CREDITOR_DETAIL_ATB_PRINTFORMAT"
	Public Const CreditorDueAgeings = "CREDITOR_DUE_AGEINGS"
    Public Const CreditorDueDetailATBPrintFormat = "CREDITOR_DUE_DETAIL_ATB_PRINTFORMAT"
    Public Const CreditorGroup = "CREDITOR_GROUP"
    Public Const CreditorInvoiceExport = "CREDITOR_INVOICE_EXPORT"
    Public Const CreditorInvoiceType = "CREDITOR_INVOICE_TYPE"
    Public Const CreditorJournalReason = "CREDITOR_JOURNAL_REASON"
	''' <summary>
	''' The value ends in PRINTFORMAT although the member name ends in Print, and Txn becomes TXN.
	''' The record-type member after it also uses TXN, matching its debtor counterpart
	''' DEBTOR_TXN_RECORD_TYPE.
	''' </summary>
	Public Const CreditorOutstandingTxnPrint = "CREDITOR_OUTSTANDING_TXN_PRINTFORMAT"
	Public Const CreditorTransactionRecordType = "CREDITOR_TXN_RECORD_TYPE"
    Public Const CreditorType = "CREDITOR_TYPE"
    Public Const CreditReason = "CREDIT_REASON"
    Public Const CreditType = "CREDIT_TYPE"
    ''' <summary>
    ''' The CRM members spell out As String, as do Lab_Test, MFGCostUpdateColumns,
    ''' DocumentSectionsSetting and a few others. Every member of the class is initialized from a
    ''' string literal, so the explicit clause does not give these constants a different type from
    ''' their neighbours.
    ''' </summary>
    Public Const CRM_Category As String = "CRM_CATEGORY"
    Public Const CRM_Code As String = "CRM_CODE"
    Public Const CRM_NotesType As String = "CRM_NOTES_TYPE"
    Public Const CRM_ProgressionStatus As String = "CRM_PROGRESSION_STATUS"
	Public Const CRM_ReferenceType As String = "CRM_REFERENCE_TYPE"
	Public Const CRM_Status As String = "CRM_STATUS"
	Public Const CubicPreference = "CUBIC_PREFERENCE"
	Public Const CurrencyType = "CURRENCY_TYPE"
    Public Const CustomerGroup = "CUSTOMER_GROUP"
    Public Const CustomerOrderConfirmationFileType = "CUSTOMER_ORDER_CONFIRMATION_FILE_TYPE"
    Public Const CustomerOrderDespatchPrinter = "CUSTOMER_ORDER_DESPATCH_PRINTER"
	Public Const CustomerOrderFinStatus = "CUSTOMER_ORDER_FINANCIAL_STATUS"
	Public Const CustomerOrderImportExceptionType = "CUSTOMER_ORDER_IMPORT_EXCEPTION_TYPE"
	''' <summary>
	''' The member name leaves out the word Physical that the value carries, which separates it from
	''' CustomerOrderFinStatus and its CUSTOMER_ORDER_FINANCIAL_STATUS. SalesOrderStatus and
	''' SalesOrderFinStatus repeat this split with SALES_ORDER_PHYSICAL_STATUS and
	''' SALES_ORDER_FINANCIAL_STATUS.
	''' </summary>
	Public Const CustomerOrderStatus = "CUSTOMER_ORDER_PHYSICAL_STATUS"
	Public Const CustomerPalletAccount = "CUSTOMER_PALLET_ACCOUNT"
	Public Const CustomerPickSlip = "CUSTOMER_PICK_SLIP"
	Public Const CustomerProductPriceList = "CUSTOMER_PRODUCT_PRICE_LIST"
    Public Const DatabaseGroup = "DATABASEGROUP"
    ''' <summary>
    ''' Database becomes DB and the last two words run together, giving DB_REFERENCETYPE.
    ''' DatabaseGroup just above keeps DATABASEGROUP unshortened.
    ''' </summary>
    Public Const DatabaseReferenceType = "DB_REFERENCETYPE"
	Public Const DataCaptureStatus = "DATA_CAPTURE_STATUS"
	Public Const DataType = "DATA_TYPE"
    Public Const DataWizardModule = "DATA_WIZARD_MODULE"
    Public Const DateRangeCheck = "DATE_RANGE_CHECK"
    ''' <summary>
    ''' Inside this class the name DayOfWeek hides the System.DayOfWeek enumeration, and Font and
    ''' FontStyle hide any imported types with the same names. Code added to this class must qualify
    ''' those types. Outside the class the constants are reached through clsParamName and cause no
    ''' clash.
    ''' </summary>
    Public Const DayOfWeek = "DAYOFWEEK"
    Public Const DebitCredit = "DEBIT_CREDIT"
	''' <summary>
	''' The invoice-only variant appends _INVOICEONLY to the base value, so the base key is a prefix
	''' of the variant, and a starts-with test on the base text matches both.
	''' </summary>
	Public Const DebtorAccountPrintingFormat = "DEBTOR_ACCOUNT_PRINTINGFORMAT"
	Public Const DebtorAccountPrintingFormat_InvoiceOnly = "DEBTOR_ACCOUNT_PRINTINGFORMAT_INVOICEONLY"
	Public Const DebtorAccountStatus = "DEBTOR_ACCOUNT_STATUS"
    Public Const DebtorCustomFields = "DEBTOR_CUSTOM_FIELDS"
	Public Const DebtorDetailATBPrintFormat = "DEBTOR_DETAIL_ATB_PRINTFORMAT"
	Public Const DebtorDocumentFormat = "DEBTOR_DOCUMENT_FORMAT"
    Public Const DebtorDueAgeings = "DEBTOR_DUE_AGEINGS"
    Public Const DebtorDueDetailATBPrintFormat = "DEBTOR_DUE_DETAIL_ATB_PRINTFORMAT"
    Public Const DebtorJournalReason = "DEBTOR_JOURNAL_REASON"
    Public Const DebtorPricing = "DEBTOR_PRICING"
	Public Const DebtorPricingMethod = "DEBTOR_PRICING_METHOD"
	Public Const DebtorTransactionRecordType = "DEBTOR_TXN_RECORD_TYPE"
    ''' <summary>
    ''' Directory is shortened to DIR and FILE is inserted, giving DEFAULT_FILE_DIR.
    ''' DefaultDisplayInTree likewise shortens Default to DEF.
    ''' </summary>
    Public Const DefaultDirectory = "DEFAULT_FILE_DIR"
    Public Const DefaultDisplayInTree = "DEF_DISPLAY_IN_TREE"
    Public Const DefaultFileType = "DEFAULT_FILE_TYPE"
	Public Const DefaultMFGRates = "DEFAULT_MFG_RATES"
    Public Const DeliveryCondition = "DELIVERY_CONDITION"
    Public Const DeliveryMethod = "DELIVERY_METHOD"
    Public Const DeliveryPerformanceReport = "DELIVERYPERFORMANCEREPORT"
	''' <summary>
	''' Delivery is shortened to DELIV, so DELIV_ZONE does not share the DELIVERY_ prefix of the
	''' members around it.
	''' </summary>
	Public Const DeliveryZone = "DELIV_ZONE"
    Public Const Denomination = "DENOMINATION"
	Public Const DGAllergens = "DG_ALLERGENS"
	Public Const DGClass = "DG_CLASS"
	Public Const DGCombustible = "DG_COMBUSTIBLE"
	Public Const DGEquivalentFreightTypes = "DG_EQUIVALENT_FREIGHT_TYPES"
	Public Const DGHASNO = "DG_HASNO"
	Public Const DGPackGroup = "DG_PACKGROUP"
	Public Const DGPoisonsSchedule = "DG_POISONS_SCHEDULE"
	Public Const DGProtection = "DG_PROTECTION"
	Public Const DGSubClass = "DG_SUBCLASS"
    ''' <summary>
    ''' DirectDebit becomes DD, giving DD_EFT_PARAMETERS, while the next member writes
    ''' DIRECTDEBITREGISTER_STATUS. The two direct-debit keys therefore share no text prefix.
    ''' </summary>
    Public Const DirectDebit_EFT_Parameters = "DD_EFT_PARAMETERS"
    Public Const DirectDebitRegisterStatus = "DIRECTDEBITREGISTER_STATUS"
	Public Const DirectoryType = "DIRECTORY_TYPE"
	Public Const DocumentationStatus = "DOCUMENTATION_STATUS"
    Public Const DocumentationType = "DOCUMENTATION_TYPE"
    Public Const DocumentCompanyInfoFieldMatch = "DOCUMENT_COMPANY_INFO_FIELD_MATCH"
    Public Const DocumentDebtorFieldMatch = "DOCUMENT_DEBTOR_FIELD_MATCH"
    Public Const DocumentFile = "DOCUMENT_FILE"
    Public Const DocumentReferenceType = "DOCUMENT_REF_TYPE"
	Public Const DocumentSectionsSetting As String = "DOCUMENT_SECTIONS_SETTING"
    Public Const DocumentStorageCategory = "DOCUMENT_STORAGE_CATEGORY"
	''' <summary>
	''' The document keys use three forms for the same words: DOCUMENT_STORAGE_CATEGORY in full,
	''' DOC_STORAGE_REF_TYPE here, and DOCUMENT_REF_TYPE for DocumentReferenceType above.
	''' </summary>
	Public Const DocumentStorageReferenceType = "DOC_STORAGE_REF_TYPE"
	Public Const DocumentTemplateLocation = "DOCUMENT_TEMPLATE_LOCATION"
    Public Const DownTimeReason = "DOWNTIME_REASON"
    Public Const DriverCategory = "DRIVER_CATEGORY"
    Public Const DriverContract = "DRIVER_CONTRACT"
	Public Const DriverEmployeeGroup = "DRIVER_EMPLOYEE_GROUP"
	Public Const DriverPaymentType = "DRIVER_PAYMENT_TYPE"
    Public Const DriverStatus = "DRIVER_STATUS"
	Public Const DriverTallyPrintingFormat = "DRIVER_TALLY_PRINTING_FORMAT"
	Public Const DueDateCalcMethods = "DUE_DATE_CALC_METHODS"
    Public Const MELNEREX_FormOverride = "MELNEREX_FORM_OVERRIDE"
	Public Const EDICountryMapping = "EDI_COUNTRY_MAPPING"
    Public Const EDI_DebtorCode_Mapping = "EDI_DEBTORCODE_MAPPING"
	Public Const EDIFACTDefaults = "EDIFACT_DEFAULTS"
	Public Const EditorType = "EDITOR_TYPE"
    ''' <summary>
    ''' The value adds a _TYPE suffix the member name lacks, so Email yields EMAIL_TYPE. Telephone
    ''' does the same with TELEPHONE_TYPE, and EmailingType is a separate key, EMAILING_TYPE.
    ''' </summary>
    Public Const Email = "EMAIL_TYPE"
    Public Const EmailAttachFileType = "EMAIL_ATTACH_FILE_TYPE"
    ''' <summary>
    ''' The two debtor variants append _CREDITNOTES and _STATEMENT to EMAIL_FIELD_MATCH_DEBTOR. The
    ''' plain debtor key is a prefix of both, so a starts-with test cannot tell the three apart.
    ''' </summary>
    Public Const EmailFieldMatchDebtor = "EMAIL_FIELD_MATCH_DEBTOR"
    Public Const EmailFieldMatchDebtor_CreditNotes = "EMAIL_FIELD_MATCH_DEBTOR_CREDITNOTES"
    Public Const EmailFieldMatchDebtor_Statement = "EMAIL_FIELD_MATCH_DEBTOR_STATEMENT"
    Public Const EmailFieldMatchDepot = "EMAIL_FIELD_MATCH_DEPOT"
    Public Const EmailFieldMatchPalletLoad = "EMAIL_FIELD_MATCH_PALLETLOAD"
    Public Const EmailFieldMatchWebuser = "EMAIL_FIELD_MATCH_WEBUSER"
    Public Const EmailingType = "EMAILING_TYPE"
	''' <summary>
	''' The email log keys form two parallel pairs, a run type and a status, one pair for the log
	''' and one for its detail. Their values join LOG and DETAIL to the preceding word, as in
	''' EMAILLOGDETAIL_STATUS.
	''' </summary>
	Public Const EmailLogDetailRunType = "EMAILLOGDETAIL_RUN_TYPE"
	Public Const EmailLogDetailStatus = "EMAILLOGDETAIL_STATUS"
	Public Const EmailLogRunType = "EMAILLOG_RUN_TYPE"
	Public Const EmailLogStatus = "EMAILLOG_STATUS"
	Public Const EmailSetup = "EMAIL_SETUP"
	Public Const EmailTemplate = "EMAIL_TEMPLATE"
    Public Const EmployeeType = "EMPLOYEE_TYPE"
    Public Const EngineMake = "ENGINE_MAKE"
    ''' <summary>
    ''' The member says DateNames but the value says DATES. This key and the next differ only in
    ''' direction, ISSUE_TO_TASK against TASK_TO_ISSUE, so swapping the two members swaps which key
    ''' is used.
    ''' </summary>
    Public Const EquivSupportDateNamesIssueToTask = "EQUIV_SUPPORT_DATES_ISSUE_TO_TASK"
    Public Const EquivSupportDatesTaskToIssue = "EQUIV_SUPPORT_DATES_TASK_TO_ISSUE"
	Public Const ExcessWeightLimit = "EXCESS_WEIGHT_LIMIT"
	Public Const ExciseDuty = "EXCISE_DUTY"
	Public Const ExciseProdPrintFormat = "EXCISE_PROD_PRINT_FORMAT"
	''' <summary>
	''' EVENTTYPE runs its words together, while EVENTTYPE_GROUP adds an underscore only before
	''' GROUP.
	''' </summary>
	Public Const Export_File_Info = "EXPORT_FILE_INFO"
	Public Const Export_Mailing_Type = "EXPORT_MAILING_TYPE"
	Public Const EventType = "EVENTTYPE"
	Public Const EventTypeGroup = "EVENTTYPE_GROUP"

	''' <summary>
	''' Several blocks hold members whose names start with another letter, so a member may not be
	''' found by scanning only the block for its initial.
	''' </summary>
	Public Const FatigueReason = "FATIGUE_REASON"
	Public Const FatigueScheme = "FATIGUE_SCHEME"
	Public Const FCMRegisterStatus = "FCM_REGISTER_STATUS"
    Public Const FieldNames = "FIELD_NAMES"
    Public Const FieldType = "FIELD_TYPE"
    Public Const FieldValidation = "FIELD_VALIDATION"
    Public Const FieldValidationEvent = "FIELD_VALIDATION_EVENT"
    Public Const FieldValidationType = "FIELD_VALIDATION_TYPE"
	Public Const FleetGroup = "FLEET_GROUP"
	Public Const VALLATROCostReportPrintFormat = "VALLATRO_COST_REPORT_PRINT_FORMAT"
	Public Const VALLATROStockReqPrintFormat = "VALLATRO_STOCK_REQ_PRINT_FORMAT"
    Public Const Font = "FONT"
    Public Const FontStyle = "FONT_STYLE"
    Public Const ForecastingMethod = "FORECASTING_METHOD"
    Public Const FormModifier = "FORM_MODIFIER"
    Public Const FormModifierContext = "FORM_MODIFIER_CONTEXT"
    Public Const FormulaCost = "FORMULA_COST"
    Public Const FormulaPrintFormat = "FORMULA_PRINT_FORMAT"
    Public Const Franchise = "FRANCHISE"
	''' <summary>
	''' These two members share the FREIGHT_DIMENSION_ stem. OversizeDimensionType further down is a
	''' separate key, OVERSIZE_DIMENSION_TYPE.
	''' </summary>
	Public Const FreightDimensionAllowedVariance = "FREIGHT_DIMENSION_ALLOWED_VARIANCE"
	Public Const FreightDimensionType = "FREIGHT_DIMENSION_TYPE"
	Public Const FreightType = "FREIGHT_TYPE"
    Public Const FrequencyType = "FREQUENCY_TYPE"
    ''' <summary>
    ''' The value writes ACCOUNTCARD as one word, and FuelTransType keeps TRANS short. The fuel keys
    ''' are therefore not a uniform expansion of their names.
    ''' </summary>
    Public Const FuelAccountCard = "FUEL_ACCOUNTCARD"
	Public Const FuelLocation = "FUEL_LOCATION"
	Public Const FuelPaymentType = "FUEL_PAYMENT_TYPE"
	Public Const FuelPriceRange = "FUEL_PRICE_RANGE"
	Public Const FuelTransactionStatus = "FUEL_TRANSACTION_STATUS"
	Public Const FuelTransType = "FUEL_TRANS_TYPE"
	Public Const FuelType = "FUEL_TYPE"

	''' <summary>
	''' The value drops Inv, giving GENERIC_LINE_MESSAGE.
	''' </summary>
	Public Const GenericInvLineMessage = "GENERIC_LINE_MESSAGE"
	Public Const GenericMultiDocument = "GENERIC_MULTI_DOCUMENT"
	Public Const GivexIntegration = "GIVEX_INTEGRATION"
    ''' <summary>
    ''' The GL members mix two naming styles, GL_Location with an underscore and GLAccountType
    ''' without one, but every GL value in this block begins with GL_. The member spelling does not
    ''' show the value form.
    ''' </summary>
    Public Const GL_CostCentreGroup = "GL_COST_CENTRE_GROUP"
    Public Const GL_Location = "GL_LOCATION"
    Public Const GL_LocationGroup = "GL_LOCATION_GROUP"
    Public Const GL_Period_Status = "GL_PERIOD_STATUS"
    Public Const GLAccountType = "GL_ACCOUNT_TYPE"
	Public Const GLBalAccPrintingFormat = "GL_BAL_ACC_PRINTINGFORMAT"
	Public Const GLCashFlowPrintingFormat = "GL_CASH_FLOW_PRINTINGFORMAT"
	''' <summary>
	''' The member name is singular and the value plural, GL_FORMATS. GLTrialBalanceFormat likewise
	''' shortens to GL_TRIALBAL_PRINTINGFORMAT.
	''' </summary>
	Public Const GLFormat = "GL_FORMATS"
	Public Const GLMappingType = "GL_MAPPING_TYPE"
    Public Const GLMatrix_Name = "GL_MATRIX_NAME"
	Public Const GLPLAccPrintingFormat = "GL_PL_ACC_PRINTINGFORMAT"
	Public Const GLPrintingFormatReportType = "GL_PRINTING_FORMAT_REPORT_TYPE"
	Public Const GLReportingAccounts = "GL_REPORTING_ACCOUNTS"
	Public Const GLTrialBalanceFormat = "GL_TRIALBAL_PRINTINGFORMAT"
    Public Const GM_Supplier = "GM_SUPPLIER"
    Public Const GPS_Consignment_Status = "GPS_CONSIGNMENT_STATUS"
    Public Const GradeLocation = "GRADE_LOCATION"
	Public Const GradesForReporting = "GRADES_FOR_REPORTING"
	Public Const GridConfigVariables = "GRIDCONFIG_VARIABLES"
	Public Const GS1Prefix = "GS1_PREFIX"
	Public Const GstPaymentMethod = "GST_PAYMENT_METHOD"

    Public Const LANTAVIA_Module = "LANTAVIA_MODULE"
    ''' <summary>
    ''' These three values keep mixed case, unlike the upper-case values around them. The file-type
    ''' member maps to a value ending in _Type, not _FileType. .NET string equality is ordinal and
    ''' case-sensitive by default, so an upper-cased spelling of the same text is not equal unless
    ''' the comparison ignores case.
    ''' </summary>
    Public Const LANTAVIADataMap_FileType = "LANTAVIADataMap_Type"
    Public Const LANTAVIADataMap_Schema = "LANTAVIADataMap_Schema"
    Public Const LANTAVIADataMap_Select = "LANTAVIADataMap_Select"
    Public Const LANTAVIAField = "LANTAVIA_FIELD"
	Public Const LANTAVIAFormsReportDestination = "LANTAVIA_FORMS_REPORT_DESTINATION"
	Public Const LANTAVIAFormsReportFormat = "LANTAVIA_FORMS_REPORT_FORMAT"
	Public Const LANTAVIAFormsReportItem = "LANTAVIA_FORMS_REPORT_ITEM"
	Public Const LANTAVIAFormsType = "LANTAVIA_FORMS_TYPE"
	Public Const LANTAVIAMobilityColour = "LANTAVIA_MOBILITY_COLOUR"
	Public Const LANTAVIASystemColour = "LANTAVIA_SYSTEM_COLOUR"
	Public Const ImageDocumentType = "IMAGE_DOCUMENT_TYPE"
    Public Const ImageFormat = "IMAGE_FORMAT"
    Public Const ImageName = "IMAGE_NAME"
    Public Const ImageSizes = "IMAGE_SIZES"
	Public Const ImageStoreReferenceType = "IMAGE_STORE_REFERENCE_TYPE"
	''' <summary>
	''' IMPORT_DIRECTORIES and IMPORT_DIRECTORY_TYPE are distinct keys. The import-map members share
	''' IMPORT_MAP_, but ImportMappingType writes IMPORTMAPPINGTYPE, so it does not start with that
	''' stem.
	''' </summary>
	Public Const ImportDirectories = "IMPORT_DIRECTORIES"
	Public Const ImportDirectoryType = "IMPORT_DIRECTORY_TYPE"
	Public Const ImportMapColumnMapping = "IMPORT_MAP_COLUMNMAPPING"
	Public Const ImportMapCommodity = "IMPORT_MAP_COMMODITY"
	Public Const ImportMapDriver = "IMPORT_MAP_DRIVER"
	Public Const ImportMappingType = "IMPORTMAPPINGTYPE"
	Public Const ImportTemplateNames = "IMPORT_TEMPLATE_NAMES"
	Public Const IncidentalType = "INCIDENTAL_TYPE"
	Public Const IncoTerms = "INCOTERMS"
	Public Const InsurancePolicyType = "INSURANCE_POLICY_TYPE"
    Public Const Interface_Config = "INTERFACE_CONFIG"
    Public Const InternalPricingCode = "INTERNAL_PRICING_CODE"
    Public Const Interval = "INTERVAL"
	Public Const Inventory_Ageing_Date_Names = "INVENTORY_AGEING_DATE_NAMES"
	Public Const Inventory_Transaction_Date_Names = "INVENTORY_TRANSACTION_DATE_NAMES"
	''' <summary>
	''' Both reason values shorten Invoice to INV, as INV_CANCEL_REASON and INV_REPLACEMENT_REASON,
	''' while the other invoice members keep INVOICE_ in full.
	''' </summary>
	Public Const InvoiceCancelReason = "INV_CANCEL_REASON"
	Public Const InvoiceDistPrintingFormat = "INVOICE_DIST_PRINTINGFORMAT"
	Public Const InvoiceExtraCharges = "INVOICE_EXTRA_CHARGES"
    Public Const InvoiceFinanceStatus = "INVOICE_FINANCE_STATUS"
    Public Const InvoiceMessage = "INVOICE_MESSAGE"
    Public Const InvoiceMethod = "INVOICE_METHOD"
	''' <summary>
	''' The detail variant appends _DETAIL to INVOICE_PRINTING_FORMAT, so the base value is a prefix
	''' of the detail value.
	''' </summary>
	Public Const InvoicePrintingFormat = "INVOICE_PRINTING_FORMAT"
	Public Const InvoicePrintingFormat_Detail = "INVOICE_PRINTING_FORMAT_DETAIL"
    Public Const InvoiceRecordType = "INVOICE_RECORD_TYPE"
	Public Const InvoiceReplacementReason = "INV_REPLACEMENT_REASON"
    Public Const InvoiceRunType = "INVOICE_RUN_TYPE"
	Public Const InvoiceStatus = "INVOICE_STATUS"
    Public Const InvoiceType = "INVOICE_TYPE"
    Public Const IssuePrint = "ISSUE_PRINT"
	Public Const IssuesStatus = "ISSUES_STATUS"
	Public Const IssuesTaskType = "ISSUES_TASK_TYPE"
	Public Const IssuesType = "ISSUES_TYPE"
    Public Const ITV2LANTAVIA = "ITV2LANTAVIA"
    ''' <summary>
    ''' The value keeps mixed case, ITVSalesAccounts, so the case-sensitive comparison noted for the
    ''' mixed-case values above applies here too. The member just before it has an all-caps value
    ''' identical to its name.
    ''' </summary>
    Public Const ITVSalesAccounts = "ITVSalesAccounts"

    Public Const JobReferenceMapping = "JOB_REFERENCE_MAPPING"
	Public Const JournalDistPrintingFormat = "JOURNAL_DIST_PRINTINGFORMAT"
	Public Const JournalExport = "JOURNAL_EXPORT"
	Public Const JournalReviewProcessStatus = "JOURNAL_REVIEW_PROCESS_STATUS"
	Public Const JournalStatus = "JOURNAL_STATUS"
    Public Const JournalType = "JOURNAL_TYPE"

    Public Const Lab_Test As String = "LAB_TEST"
    Public Const LabelBarcodeFormat = "LABEL_BARCODE_FORMAT"
    Public Const LabelPrinting = "LABEL_PRINTING"
	Public Const LabourType = "LABOUR_TYPE"
	Public Const Language = "LANGUAGE"
    Public Const LicenseType = "LICENSE_TYPE"
    Public Const ListOfColumnsForAddColumnsToSubtotal = "LIST_OF_COLUMNS_FOR_ADD_COLUMNS_TO_SUBTOTAL"
	Public Const LocalManifestPlannerCalculationType = "LOCAL_MANIFEST_PLANNER_CALCULATION_TYPE"

	Public Const MainPricingCodes = "MAIN_PRICING_CODES"
	''' <summary>
	''' The Manifest_ prefix exists only in these member names: Manifest_LoadType yields LOAD_TYPE
	''' and Manifest_RouteCode yields ROUTE, while Manifest_Status keeps MANIFEST_STATUS. LOAD_TYPE
	''' is also a different key from RUNSHEET_LOAD_TYPE further down.
	''' </summary>
	Public Const Manifest_LoadType = "LOAD_TYPE"
	Public Const Manifest_Planner = "MANIFEST_PLANNER"
	Public Const Manifest_RouteCode = "ROUTE"
	Public Const Manifest_Status = "MANIFEST_STATUS"
	Public Const Manifest_Sms_Status = "MANIFEST_SMS_STATUS"
	Public Const ManifestDateFields = "MANIFEST_DATE_NAMES"
	Public Const ManifestExportFormat = "MANIFEST_EXPORT_FORMAT"
    Public Const ManifestPlanPrintFormat = "MANIFEST_PLAN_PRINTFORMAT"
    Public Const ManifestPrintFormat = "MANIFEST_PRINT_FORMAT"
    Public Const ManifestScanConNoteSearchField = "MANIFEST_SCAN_CONNOTE_SEARCH_FIELD"
    ''' <summary>
    ''' Manual is shortened to MAN in both values, and the second value writes REPORTFORMAT as one
    ''' word.
    ''' </summary>
    Public Const ManualInvoiceCopies = "MAN_INVOICE_COPIES"
    Public Const ManualInvoiceReportFormat = "MAN_INVOICE_REPORTFORMAT"
    Public Const MasterBatchStatus = "MASTER_BATCH_STATUS"
    Public Const MaterialColour = "MATERIAL_COLOUR"
    Public Const Matrix_Table = "MATRIX_TABLE"
    ''' <summary>
    ''' MeterReadingType and the later ReadingType are separate keys. This one is
    ''' METER_READING_TYPE, while ReadingType maps to ODOMETER_READ_TYPE.
    ''' </summary>
    Public Const MeterReadingType = "METER_READING_TYPE"
	Public Const MeterPosition = "METER_POSITION"
    ''' <summary>
    ''' These two members share the MFG_COST_UPDATE_ stem, which is separate from
    ''' COST_UPDATE_METHOD, the value of CostUpdateMethod.
    ''' </summary>
    Public Const MFGCostUpdateColumns As String = "MFG_COST_UPDATE_COLUMNS"
    Public Const MFGCostUpdateGroups = "MFG_COST_UPDATE_GROUPS"
	Public Const MFGJobPrintingFormat = "MFG_JOB_PRINTINGFORMAT"
	Public Const MFGJobStatus = "MFG_JOB_STATUS"
	Public Const MFGJobVarReason = "MFG_JOB_VAR_REASON"
    Public Const MFGPickJobPrintingFormat = "MFG_PICK_JOB_PRINTINGFORMAT"
    Public Const MFGPickJobStatus = "MFG_PICK_JOB_STATUS"
	Public Const MinimumTimes = "MINIMUM_TIMES"
	Public Const MobileDeviceTypes = "MOBILE_DEVICE_TYPES"
	Public Const MobileFormats = "MOBILE_FORMATS"
	Public Const MobilityConsignmentSortWeighting = "MOBILITY_CONSIGNMENT_SORT_WEIGHTING"
    Public Const MobilitySettings = "MOBILITY_SETTINGS"

    Public Const NonComplianceReason = "NON_COMPLIANCE_REASON"
    Public Const NotificationDataType = "NOTIFICATION_DATATYPE"
    Public Const NotificationDeliveryType = "NOTIFICATION_DELIVERYTYPE"
	Public Const NumberPowerValues = "NUMBER_POWER_VALUES"
	Public Const NumberTranslation = "NUMBER_TRANSLATION"

	Public Const OffsiteType = "OFFSITE_TYPE"
	Public Const OilmanImport = "OILMAN_IMPORT"
	Public Const OrderLinesType = "ORDER_LINES_TYPE"
	Public Const OverheadByPeriod = "OVERHEAD_BY_PERIOD"
	Public Const OversizeDimensionType = "OVERSIZE_DIMENSION_TYPE"
    Public Const OwnerType = "OWNER_TYPE"

    Public Const PackageAuditAction = "PACKAGE_AUDIT_ACTION"
	Public Const PackageAuditSource = "PACKAGE_AUDIT_SOURCE"
	Public Const PackageLabelPrintingFormat = "PACKAGE_LABEL_PRINTING_FORMAT"
	Public Const PackageNumberStatus = "PACKAGE_NUMBER_STATUS"
    Public Const PackageNumPrefix = "PACKAGE_NUM_PREFIX"
    Public Const PackagePrinter = "PACKAGE_PRINTER"
	Public Const PackageSheetPrintingFormat = "PACKAGE_SHEET_PRINTING_FORMAT"
	Public Const PackageType = "PACKAGE_TYPE"
	''' <summary>
	''' The member name contains an underscore, and the value writes PAPERKIND as one word, giving
	''' PAGE_PAPERKIND.
	''' </summary>
	Public Const Page_PaperKind = "PAGE_PAPERKIND"
	Public Const PalletCompany = "PALLET_COMPANY"
	Public Const PalletLoadEmail = "PALLET_LOAD_EMAIL"
	Public Const PalletLoadPrintFormat = "PALLET_LOAD_PRINT_FORMAT"
	Public Const PalletLoadStatus = "PALLET_LOAD_STATUS"
	Public Const PalletSpaceDimensions = "PALLET_SPACE_DIMENSIONS"
	Public Const PalletTrackReferenceType = "PALLET_TRACK_REFERENCE_TYPE"
    Public Const PalletTransferWarningType = "PALLET_TRANSFER_WARNING_TYPE"
	Public Const PalletType = "PALLET_TYPE"
	Public Const PasswordPolicy = "PASSWORD_POLICY"
    Public Const PaymentDetail = "PAYMENT_DETAIL"
    Public Const PaymentHoldLimits = "PAYMENT_HOLD_LIMITS"
    Public Const PaymentHoldReason = "PAYMENT_HOLD_REASON"
    Public Const PaymentStatus = "PAYMENT_STATUS"
    Public Const PaymentType = "PAYMENT_TYPE"
    Public Const PayrollBAS = "PAYROLL_BAS"
	''' <summary>
	''' The PDA values share the PDA_ prefix. Two POD-named members below also resolve to PDA_
	''' values: PODNotDeliveredReason gives PDA_NOT_DELIVERED_REASON and PODSignatureConditions
	''' gives PDA_POD_SIGNATURE_CONDITIONS.
	''' </summary>
	Public Const PDACommodityOption = "PDA_COMMODITY_OPTION"
	Public Const PDANotPickedUpReason = "PDA_NOT_PICKEDUP_REASON"
	Public Const PDARejectPickUpReason = "PDA_REJECT_PICKUP_REASON"
	Public Const PickMethod = "PICK_METHOD"
	''' <summary>
	''' The value carries none of the member's Pickup or Tomorrow words, only CUT_OFF_TIME, so a
	''' search for PICKUP in the values will not find it.
	''' </summary>
	Public Const PickupTomorrowCutOffTime = "CUT_OFF_TIME"
    ''' <summary>
    ''' POD_ONLINE and POD_OWNER have all-upper-case member names. PodReason at the end of the P
    ''' block is another POD key, POD_REASON, distinct from the PDA_ reason values.
    ''' </summary>
    Public Const POD_Image_Location = "POD_IMAGE_LOCATION"
	Public Const POD_ONLINE = "POD_ONLINE"
	Public Const POD_OWNER = "POD_OWNER"
	Public Const PODNotDeliveredReason = "PDA_NOT_DELIVERED_REASON"
	Public Const PODSignatureConditions = "PDA_POD_SIGNATURE_CONDITIONS"
	Public Const PopupWarning = "POPUP_WARNING"
	''' <summary>
	''' Most POS values start with POS_, but a starts-with test on POS without the underscore also
	''' matches POSITIVE_RELEASE_SHEET_PRINT_FORMAT and POSTCODE_TYPE, which sit among them.
	''' </summary>
	Public Const POSAccountReceiptFormat = "POS_ACCOUNT_RECEIPT_FORMAT"
	Public Const POSAttributeReference = "POS_ATTRIBUTE_REFERENCE"
    Public Const POSConfig = "POS_CONFIG"
    Public Const POSControlDefaults = "POS_CONTROL_DEFAULTS"
	Public Const POSInvoicePrintFormat = "POS_INVOICE_PRINT_FORMAT"
	Public Const PositiveReleaseSheetPrintFormat As String = "POSITIVE_RELEASE_SHEET_PRINT_FORMAT"
    Public Const POSLaybys = "POS_LAYBYS"
	Public Const POSPayoutCategory = "POS_PAYOUT_CATEGORY"
	Public Const PostcodeType = "POSTCODE_TYPE"
	Public Const PreDeliveryConfirmResult = "PREDELIVERY_CONFIRM_RESULT"
	''' <summary>
	''' The pricing values do not follow the member words: PriceCalcMethod gives
	''' PRICING_CALC_METHOD, PriceCalcPrice gives PRICE_CALC_TYPE, and PricingCodeType writes
	''' PRICINGCODE_TYPE.
	''' </summary>
	Public Const PriceCalcMethod = "PRICING_CALC_METHOD"
    Public Const PriceCalcPrice = "PRICE_CALC_TYPE"
    Public Const PricingCode = "PRICING_CODE"
    Public Const PricingCodeType = "PRICINGCODE_TYPE"
    Public Const PricingInUse = "PRICING_IN_USE"
    Public Const PricingItem = "PRICING_ITEM"
    Public Const PricingModules = "PRICING_MODULES"
    Public Const PricingTable = "PRICING_TABLE"
    Public Const PricingTableTypeEnum = "PRICING_TABLE_TYPE_ENUM"
	Public Const Printer = "PRINTER"
	Public Const PrinterArea = "PRINTER_AREA"
    Public Const PrintingDateFormats = "PRINTING_DATE_FORMATS"
    Public Const PrintingFormats = "PRINTING_FORMATS"
    Public Const PrintRequestDocumentType = "PRINT_REQUEST_DOCUMENT_TYPE"
	Public Const ProcedureLineType = "PROCEDURE_LINE_TYPE"
    ''' <summary>
    ''' Product becomes PROD here. The by-customer, by-dealer and volume report formats below write
    ''' their words as one before _PRINTFORMAT, as in PRODUCTBYCUSTOMER_PRINTFORMAT.
    ''' </summary>
    Public Const Product_Traceability = "PROD_TRACEABILITY"
	Public Const ProductBarCodePrinter = "PRODUCT_BARCODE_PRINTER"
	Public Const ProductByCustomerPrintFormat = "PRODUCTBYCUSTOMER_PRINTFORMAT"
	Public Const ProductByDealerPrintFormat = "PRODUCTBYDEALER_PRINTFORMAT"
    Public Const ProductColour = "PRODUCT_COLOUR"
    Public Const ProductCostReason = "PRODUCT_COST_REASON"
    Public Const ProductCostType = "PRODUCT_COST_TYPE"
    Public Const ProductFinanceGroup = "PRODUCT_FINANCE_GROUP"
    Public Const ProductGrade = "PRODUCT_GRADE"
    Public Const ProductGroup = "PRODUCT_GROUP"
	Public Const ProductGroupFormula = "PRODUCT_GROUP_FORMULA"
	Public Const ProductionPrintFormat = "PRODUCTION_PRINT_FORMAT"
	Public Const ProductionRunReportPrintFormat = "PRODUCTION_RUN_REPORT_PRINT_FORMAT"
	Public Const ProductLine = "PRODUCT_LINE"
	Public Const ProductReportingGroup = "PRODUCT_REPORTING_GROUP"
	Public Const ProductSalesGroup = "PRODUCT_SALES_GROUP"
	Public Const ProductScanType = "PRODUCT_SCAN_TYPE"
	Public Const ProductSize = "PRODUCT_SIZE"
	Public Const ProductStyleFormat = "PRODUCT_STYLE_FORMAT"
	Public Const ProductType = "PRODUCT_TYPE"
	Public Const ProductVolumeReportPrintFormat = "PRODUCTVOLUMEREPORT_PRINTFORMAT"
    ''' <summary>
    ''' The profit and loss values use several stems. The comparisons and the store print format use
    ''' P_L_, the _Store_New member uses STORE_PL_PRINT_FORMAT, and the two multi-group formats
    ''' start with PRINT_FORMAT_ and carry no P_L text at all, so no single prefix finds them all.
    ''' </summary>
    Public Const ProfitLossComparison_Company = "P_L_COMPARISON_COMPANY"
	Public Const ProfitLossComparison_Store = "P_L_COMPARISON_STORE"
	Public Const ProfitLossPrintFormat_MultiCostCentreGroup = "PRINT_FORMAT_MULTI_COST_CENTRE_GROUP"
	Public Const ProfitLossPrintFormat_MultiLocationGroup = "PRINT_FORMAT_MULTI_LOCATION_GROUP"
    Public Const ProfitLossPrintFormat_Store = "P_L_PRINT_FORMAT_STORE"
	Public Const ProfitLossPrintFormat_Store_New = "STORE_PL_PRINT_FORMAT"
	Public Const ProfitLossPrintType = "PROFIT_LOSS_PRINT_TYPE"
	Public Const ProgramUpdateDates = "PROGRAM_UPDATE_DATES"
	Public Const PromotionType = "PROMOTION_TYPE"
	Public Const PromptPaymentPrintFormat = "PROMPT_PAYMENT_PRINT_FORMAT"
	Public Const PromptPaymentStatus = "PROMPT_PAYMENT_STATUS"
	Public Const PurchaseCategory = "PURCHASE_CATEGORY"
	Public Const PurchaseCharge = "PURCHASE_CHARGE"
	Public Const PurchaseCostUpdateStatus = "PURCHASE_COST_UPDATE_STATUS"
	Public Const PurchaseCreditDateNames = "PURCHASE_CREDIT_DATE_NAMES"
	Public Const PurchaseCreditExtraCharge = "PURCHASE_CREDIT_EXTRA_CHARGE"
	Public Const PurchaseCreditFinStatus = "PURCHASE_CREDIT_FIN_STATUS"
	Public Const PurchaseCreditInvoiceCopies = "PURCHASE_CREDIT_INVOICE_COPIES"
	Public Const PurchaseCreditInvoicePrintFormat = "PURCHASE_CREDIT_INVOICE_PRINT_FORMAT"
	Public Const PurchaseCreditPickSlipPrintFormat = "PURCHASE_CREDIT_PICKSLIP_PRINT_FORMAT"
	Public Const PurchaseCreditReason = "PURCHASE_CREDIT_REASON"
	Public Const PurchaseCreditRequestPrintFormat = "PURCHASE_CREDIT_REQUEST_PRINT_FORMAT"
	Public Const PurchaseCreditStatus = "PURCHASE_CREDIT_STATUS"
	Public Const PurchaseForecastBySupplierPrintFormat = "PURCHASE_FORECAST_BY_SUPPLIER_PRINT_FORMAT"
	''' <summary>
	''' The two message members differ only in the trailing digit of both name and value.
	''' </summary>
	Public Const PurchaseMessage1 = "PURCHASE_MESSAGE_1"
	Public Const PurchaseMessage2 = "PURCHASE_MESSAGE_2"
	
	''' <summary>
	''' Every purchase order value in this block spells PURCHASE_ORDER_ in full.
	''' PurchOrdLabTestPrintFormat further down shortens to PURCH_ORD_ and does not share that
	''' prefix.
	''' </summary>
	Public Const PurchaseOrderAuthLevel = "PURCHASE_ORDER_AUTH_LEVEL"
	Public Const PurchaseOrderDateNames = "PURCHASE_ORDER_DATE_NAMES"
	Public Const PurchaseOrderFinStatus = "PURCHASE_ORDER_FIN_STATUS"
    Public Const PurchaseOrderLinesDateNames = "PURCHASE_ORDER_LINES_DATE_NAMES"
	Public Const PurchaseOrderLineStatus = "PURCHASE_ORDER_LINE_STATUS"
    Public Const PurchaseOrderPrintFormat = "PURCHASE_ORDER_PRINT_FORMAT"
	''' <summary>
	''' The value ends in PRINT_FORMAT although the member name ends in Print.
	''' </summary>
	Public Const PurchaseOrderReceiptPrint = "PURCHASE_ORDER_RECEIPT_PRINT_FORMAT"
	Public Const PurchaseOrderStatus = "PURCHASE_ORDER_STATUS"
	Public Const PurchaseOrderType = "PURCHASE_ORDER_TYPE"
	
	''' <summary>
	''' The request members share PURCHASE_REQUEST_. PurchaseReceiptPrinter, placed among them, is a
	''' separate key, PURCHASE_RECEIPT_PRINTER.
	''' </summary>
	Public Const PurchaseRequestLineStatus = "PURCHASE_REQUEST_LINE_STATUS"
	Public Const PurchaseRequestPrintFormat = "PURCHASE_REQUEST_PRINT_FORMAT"
	Public Const PurchaseRequestStatus = "PURCHASE_REQUEST_STATUS"
	Public Const PurchaseRequestType = "PURCHASE_REQUEST_TYPE"
    Public Const PurchaseReceiptPrinter = "PURCHASE_RECEIPT_PRINTER"
    Public Const PurchOrdLabTestPrintFormat = "PURCH_ORD_LAB_TEST_PRINT_FORMAT"
	''' <summary>
	''' The member names spell the stem as PutAway and Putaway, but both values use PUT_AWAY_.
	''' </summary>
	Public Const PutAwayPrintFormat = "PUT_AWAY_PRINT_FORMAT"
	Public Const PutawayStatus = "PUT_AWAY_STATUS"
	Public Const PodReason = "POD_REASON"

	''' <summary>
	''' The QA values mostly separate words with underscores, but QA_ANSWERTYPE and QA_REFERENCETYPE
	''' write their last two words as one.
	''' </summary>
	Public Const QA_AnswerType = "QA_ANSWERTYPE"
	Public Const QA_NutritionalInfoPrintFormat = "QA_NUTRITIONAL_INFO_PRINT_FORMAT"
	Public Const QA_PropertyCategoryGroup = "QA_PROPERTY_CATEGORY_GROUP"
	Public Const QA_PropertyValuesPrintFormat = "QA_PROPERTY_VALUES_PRINT_FORMAT"
	Public Const QA_ReferenceType = "QA_REFERENCETYPE"

	''' <summary>
	''' Like APIKeys, the value is only a fixed name ending in _API_TOKEN; no token text is stored
	''' here.
	''' </summary>
	Public Const RadaroAPIToken As String = "RADARO_API_TOKEN"
	''' <summary>
	''' The member name has no Odometer word although the value does, and the value shortens Reading
	''' to READ.
	''' </summary>
	Public Const ReadingType = "ODOMETER_READ_TYPE"
	Public Const ReconciliationExtraStatus = "RECONCILIATION_EXTRA_STATUS"
	Public Const ReconciliationExtraType = "RECONCILIATION_EXTRA_TYPE"
	Public Const RecordLockType = "RECORD_LOCK_TYPE"
	Public Const ReferenceTable = "REFERENCE_TABLE"
	Public Const ReferenceType = "REFERENCE_TYPE"
	Public Const RemittanceAdvice = "REMITTANCE_ADVICE"
	Public Const RemittanceExportFormat = "REMITTANCE_EXPORT_FORMAT"
	Public Const RepairsItemStatus = "REPAIRS_ITEM_STATUS"
	Public Const RepairsJobPriority = "REPAIRS_JOB_PRIORITY"
	Public Const RepairsJobStatus = "REPAIRS_JOB_STATUS"
	Public Const RepairsJobType = "REPAIRS_JOB_TYPE"
	Public Const RepairsMiscType = "REPAIRS_MISC_TYPE"
	Public Const RepairsServiceCodes = "REPAIRS_SERVICE_CODES"
	Public Const RepairsTaskType = "REPAIRS_TASK_TYPE"
	Public Const ReplenishmentMethod = "REPLENISHMENT_METHOD"
	Public Const RePrintAuthorityDocument = "REPRINT_AUTHORITY_DOCUMENT"
	Public Const RePrintReason = "REPRINT_REASON"
    Public Const RequiredFields = "REQUIRED_FIELDS"
    Public Const RestrictionRule = "RESTRICTION_RULE"
    Public Const RevenueClassification = "REVENUE_CLASSIFICATION"
    Public Const RevenueType = "REVENUE_TYPE"
	''' <summary>
	''' After the RMS_ prefix, each value writes the member's remaining words as one, so
	''' RMS_ActionCode yields RMS_ACTIONCODE rather than RMS_ACTION_CODE.
	''' </summary>
	Public Const RMS_ActionCode = "RMS_ACTIONCODE"
	Public Const RMS_ActiveStatus = "RMS_ACTIVESTATUS"
	Public Const RMS_CarriageType = "RMS_CARRIAGETYPE"
	Public Const RMS_Category = "RMS_CATEGORY"
	Public Const RMS_ContentType = "RMS_CONTENTTYPE"
	Public Const RMS_CurrentStatus = "RMS_CURRENTSTATUS"
	Public Const RMS_Disposal = "RMS_DISPOSAL"
	Public Const RMS_Project = "RMS_PROJECT"
	Public Const RMS_RecordType = "RMS_RECORDTYPE"
	Public Const RMS_ResStatus = "RMS_RESSTATUS"
	Public Const RMS_TabCode = "RMS_TABCODE"
    Public Const RoundingDirection = "ROUNDING_DIRECTION"
    Public Const RouteCodeLineType = "ROUTE_CODE_LINE_TYPE"
	Public Const RoutingOperationType = "ROUTING_OPERATION_TYPE"
	Public Const RoutingTime = "ROUTING_TIME"
	Public Const RunSheetDateFields = "RUNSHEET_DATE_NAMES"
	Public Const RunsheetIdleReason = "RUNSHEET_IDLE_REASON"
    Public Const RunsheetLoadType = "RUNSHEET_LOAD_TYPE"
	Public Const RunsheetReturnReason = "RUNSHEET_RETURN_REASON"
	Public Const RunsheetShift = "RUNSHEET_SHIFT"
	''' <summary>
	''' The value shortens Runsheet to RS, giving RS_STANDARD_KM_TYPE, while the other runsheet keys
	''' spell RUNSHEET_ in full.
	''' </summary>
	Public Const RunsheetStandardKMType = "RS_STANDARD_KM_TYPE"
	Public Const RunsheetStatus = "RUNSHEET_STATUS"

	Public Const SalesArea = "SALES_AREA"
	Public Const SalesBulkPickSlip = "SALES_BULK_PICK_SLIP"
	Public Const SalesByAreaPrintFormat = "SALES_BY_AREA_PRINT_FORMAT"
	Public Const SalesByProductPrintFormat = "SALES_BY_PRODUCT_PRINT_FORMAT"
	Public Const SalesByProudctYearPrintingFormat = "SALES_BY_PRODUCT_YEAR_PRINTING_FORMAT"
	Public Const SalesBySalesmanLYTYPrintFormat = "SALES_BY_SALESMAN_LYTY_PRINT_FORMAT"
	Public Const SalesBySalesmanPrintFormat = "SALES_BY_SALESMAN_PRINT_FORMAT"
	Public Const SalesCreditReason = "SALES_CREDIT_REASON"
    Public Const SalesCreditScope = "SALES_CREDIT_SCOPE"
    Public Const SalesCreditStatus = "SALES_CREDIT_STATUS"
	Public Const SalesDistMethod = "SALES_DIST_METHOD"
    Public Const SalesExpecPrintFormat = "SALES_EXPEC_PRINT_FORMAT"
	Public Const SalesExtraCharges = "SALES_EXTRA_CHARGES"
	Public Const SalesForecastByCustomerPrintFormat = "SALES_FORECAST_CUSTOMER_PRINT_FORMAT"
	Public Const SalesGroup = "SALES_GROUP"
	Public Const SalesMan = "SALESMAN"
    Public Const SalesOrderDelDcktPrinter = "SALES_ORD_DEL_PRINTER"
    ''' <summary>
    ''' The despatch and invoice copy values use SO_, and SalesOrderInvoiceDateDefault writes
    ''' SO_INVOICEDATE_DEFAULT. Other sales order keys use SALES_ORD_ or SALES_ORDER_, so three
    ''' stems appear for the same kind of member.
    ''' </summary>
    Public Const SalesOrderDespatchCopies = "SO_DESPATCH_COPIES"
	Public Const SalesOrderFinStatus = "SALES_ORDER_FINANCIAL_STATUS"
	Public Const SalesOrderInvoiceCopies = "SO_INVOICE_COPIES"
    Public Const SalesOrderInvoiceDateDefault = "SO_INVOICEDATE_DEFAULT"
    Public Const SalesOrderInvoicePrint = "SALES_ORD_INVOICE_PRINT"
	Public Const SalesOrderInvoicePrinter = "SALES_ORD_INVOICE_PRINTER"
	Public Const SalesOrderPickingSlipPrinter = "SALES_ORDER_PICK_PRINTER"
	''' <summary>
	''' The value drops ORDER, giving SALES_PICK_SLIP, which sits beside SALES_BULK_PICK_SLIP and
	''' CUSTOMER_PICK_SLIP as a separate key.
	''' </summary>
	Public Const SalesOrderPickSlip = "SALES_PICK_SLIP"
	''' <summary>
	''' Visual Basic identifiers ignore case, so any added member spelled SalesOrderPrintFormat
	''' would clash with SalesorderPrintFormat. The value here is SALES_ORD_PRINT_FORMAT; the next
	''' member's is SALES_ORDER_PRINTING_FORMAT, a different key, and the pro forma one uses the
	''' SALES_ORD_ stem.
	''' </summary>
	Public Const SalesorderPrintFormat = "SALES_ORD_PRINT_FORMAT"
	Public Const SalesOrderPrintingFormat = "SALES_ORDER_PRINTING_FORMAT"
	Public Const SalesorderProFormaPrintFormat = "SALES_ORD_PRO_FORMA_PRINT_FORMAT"
	Public Const SalesOrderStatus = "SALES_ORDER_PHYSICAL_STATUS"
	Public Const SalesOrderType = "SALES_ORDER_TYPE"
	Public Const SalesPriceField = "SALES_PRICE_FIELD"
	Public Const SalesQuotePrintFormat = "SALES_QUOTE_PRINT_FORMAT"
	Public Const SalesReceiptPrinter = "SALES_RECEIPT_PRINTER"
    Public Const SavedSalesOrderMessage = "SAVED_SALES_ORDER_MESSAGE"
    Public Const ScheduledTaskGroup = "SCHEDULED_TASK_GROUP"
    Public Const SearchCategory = "SEARCH_CATEGORY"
    Public Const SearchType = "SEARCH_TYPE"
    Public Const SecurityLevel = "SECURITY_LEVEL"
    Public Const SenderReceiverGroup = "SENDER_RECEIVER_GROUP"
    ''' <summary>
    ''' The value adds an MF_ prefix and writes SENDTOCARRIER as one word, so a search for
    ''' SEND_TO_CARRIER will not find it.
    ''' </summary>
    Public Const SendToCarrier_Detail = "MF_SENDTOCARRIER_DETAIL"
    Public Const ServiceChargeStatus = "SERVICE_CHARGE_STATUS"
    Public Const ServiceCode = "SERVICE_CODE"
    ''' <summary>
    ''' These three values put the qualifier first, as in CLOSING_BALANCE_SERVICE_CODE, so they do
    ''' not start with SERVICE_CODE. SERVICE_CODE itself is a prefix of SERVICE_CODE_TYPE, so a
    ''' starts-with test on it matches both.
    ''' </summary>
    Public Const ServiceCodeClosingBalance = "CLOSING_BALANCE_SERVICE_CODE"
    Public Const ServiceCodeNormalHire = "NORMAL_HIRE_SERVICE_CODE"
    Public Const ServiceCodeOpeningBalance = "OPENING_BALANCE_SERVICE_CODE"
    Public Const ServiceCodeType = "SERVICE_CODE_TYPE"
    Public Const ServiceCreditReason = "SERVICE_CREDIT_REASON"
    Public Const ServiceCreditScope = "SERVICE_CREDIT_SCOPE"
    Public Const ServiceCreditStatus = "SERVICE_CREDIT_STATUS"
    Public Const ServiceJobPrintingFormat = "SERVICE_JOB_PRINTINGFORMAT"
	Public Const ServingSizeUOM = "SERVING_SIZE_UOM"
	Public Const SignatureComponentInUse = "SIGNATURE_COMPONENT_IN_USE"
	Public Const SignatureComponentModules = "SIGNATURE_COMPONENT_MODULES"
    Public Const SMSSetup = "SMS_SETUP"
    Public Const SSCCPrefix = "SSCC_PREFIX"
    Public Const State = "STATE"
    Public Const StockAdjustReason = "STOCK_ADJUST_REASON"
	Public Const StockDistributionDocType = "STOCK_DISTRIBUTION_DOC_TYPE"
	Public Const StockForecastPrintFormat = "STOCK_FORECAST_PRINT_FORMAT"
	
	Public Const StockMovementManifest = "STOCK_MOVEMENT_MANIFEST"
	Public Const StockMovementPrintFormat = "STOCK_MOVEMENT_PRINT_FORMAT"
	Public Const StockMovementStatus = "STOCK_MOVEMENT_STATUS"
	Public Const StockMovementTransferCopies = "STOCK_MOVEMENT_TRANSFER_COPIES"
    Public Const StockOrderDateNames = "STOCK_ORDER_DATE_NAMES"
	Public Const StockOrderEmailServiceCodes = "STOCK_ORDER_EMAIL_SERVICE_CODES "
	Public Const StockOrderExceptionType = "STOCK_ORDER_EXCEPTION_TYPE"
	Public Const StockOrderFinStatus = "STOCK_ORDER_FIN_STATUS"
    Public Const StockOrderPrintFormat = "STOCK_ORDER_PRINT_FORMAT"
    Public Const StockOrderStatus = "STOCK_ORDER_STATUS"
	''' <summary>
	''' The value writes STOCKREGRADE as one word, so it does not start with STOCK_ like its
	''' neighbours. The stocktake values start with STOCKTAKE_ and also miss a STOCK_ test.
	''' </summary>
	Public Const StockRegradeReason = "STOCKREGRADE_REASON"
	Public Const StockReplenishStatus = "STOCK_REPLENISH_STATUS"
    Public Const StockReturnDateNames = "STOCK_RETURN_DATE_NAMES"
	Public Const StockStatusPrintFormat = "STOCK_STATUS_PRINT_FORMAT"
	Public Const StocktakeCountArea = "STOCKTAKE_COUNT_AREA"
	Public Const StocktakeCountSheet = "STOCKTAKE_COUNT_SHEET"
	Public Const StocktakeCountStatus = "STOCKTAKE_COUNT_STATUS"
	Public Const StocktakeCycleCountCategory = "STOCKTAKE_CYCLE_COUNT_CATEGORY"
	Public Const StocktakeStatus = "STOCKTAKE_STATUS"
	Public Const StockTransactionType = "STOCK_TRANSACTION_TYPE"
    Public Const StorageCalcType = "STORAGE_CALC_TYPE"
    ''' <summary>
    ''' The member name is singular but the value is plural, SUBCONTRACTOR_CHARGE_ACCOUNTS. The cost
    ''' calculation member shortens its value to SUBCON_COST_CALC_METHOD.
    ''' </summary>
    Public Const SubcontractorChargeAccount = "SUBCONTRACTOR_CHARGE_ACCOUNTS"
    Public Const SubcontractorCostCalculationMethod = "SUBCON_COST_CALC_METHOD"
	Public Const SubcontractorExportFormat = "SUBCONTRACTOR_EXPORT_FORMAT"
	Public Const SubcontractorMerchantLocation = "SUBCONTRACTOR_MERCHANT_LOCATION"
	Public Const SubcontractorPaymentGLDistribution = "SUBCONTRACTOR_PAYMENT_GL_DISTRIBUTION"
    Public Const SubcontractorPaymentStatus = "SUBCONTRACTOR_PAYMENT_STATUS"
    Public Const SubcontractorServiceCode = "SUBCONTRACTOR_SERVICE_CODE"
    Public Const SubcontractorWorkingType = "SUBCONTRACTOR_WORKING_TYPE"
    Public Const SummaryType = "SUMMARY_TYPE"
    Public Const SupplierDealsPrintFormat = "SUPPLIER_DEALS_PRINT_FORMAT"
	Public Const SupportCategory = "SUPPORT_CATEGORY"
	Public Const SupportClass = "SUPPORT_CLASS"
	Public Const SupportCode = "SUPPORT_CODE"
	''' <summary>
	''' The value is plural, SUPPORT_DATE_NAMES, though the member name says DateName.
	''' SupportTaskDateName likewise yields SUPPORT_TASK_DATE_NAMES.
	''' </summary>
	Public Const SupportDateName = "SUPPORT_DATE_NAMES"
	Public Const SupportFinStatus = "SUPPORT_FIN_STATUS"
    Public Const SupportImageLocation = "SUPPORT_IMAGE_LOCATION"
    Public Const SupportLocation = "SUPPORT_LOCATION"
    Public Const SupportPreferredCharge = "SUPPORT_PREF_CHARGE"
	Public Const SupportPriority = "SUPPORT_PRIORITY"
	Public Const SupportProgressionStatus = "SUPPORT_PROGRESSION_STATUS"
	Public Const SupportStatus = "SUPPORT_STATUS"
	Public Const SupportTaskCode = "SUPPORT_TASK_CODE"
	Public Const SupportTaskDateName = "SUPPORT_TASK_DATE_NAMES"
	Public Const SupportTaskLinks = "SUPPORT_TASK_LINKS"
	''' <summary>
	''' The value drops the SUPPORT prefix, TASK_PROGRESSION_STATUS. It is a different key from
	''' SUPPORT_PROGRESSION_STATUS and SUPPORT_TASK_STATUS.
	''' </summary>
	Public Const SupportTaskProgressStatus = "TASK_PROGRESSION_STATUS"
	Public Const SupportTaskStatus = "SUPPORT_TASK_STATUS"
	Public Const SupportTaskType = "SUPPORT_TASK_TYPE"
    Public Const SuppProdApprovalStatus = "SUPP_PROD_APPROVAL_STATUS"
    ''' <summary>
    ''' The sync config values write SYNCCONFIG as one word, while SyncDirection keeps
    ''' SYNC_DIRECTION.
    ''' </summary>
    Public Const SyncConfigProcessHost = "SYNCCONFIG_PROCESS_HOST"
    Public Const SyncConfigRunModes = "SYNCCONFIG_RUN_MODES"
    Public Const SyncDirection = "SYNC_DIRECTION"
    Public Const SyncReferenceType = "SYNC_REFERENCETYPE"
    Public Const SystemNotesStatus = "SYSTEM_NOTES_STATUS"
    Public Const SystemNotesType = "SYSTEM_NOTES_TYPE"
    ''' <summary>
    ''' The value shortens System to SYS. It differs from TMSSystemPreferences, which spells
    ''' TMS_SYSTEM_PREFERENCES in full.
    ''' </summary>
    Public Const SystemPreferences = "SYS_PREFERENCES"
    Public Const SystemPrinter = "SYSTEM_PRINTER"
    Public Const SystemType = "SYSTEM_TYPE"

    ''' <summary>
    ''' Most task values write their leading words as one, as in TASKACTION_STATUS,
    ''' TASKSCHEDULECONFIG and TASKWEEKENDTYPE, while TaskColumnMapping gives TASK_COLUMNMAPPING.
    ''' Underscores in member names such as TaskSchedule_Config do not carry into the values.
    ''' </summary>
    Public Const TaskActionStatus = "TASKACTION_STATUS"
    Public Const TaskActionType = "TASKACTION_TYPE"
    Public Const TaskColumnMapping = "TASK_COLUMNMAPPING"
    Public Const TaskPrevFollMonth = "TASKPREVFOLLMONTH"
    Public Const TaskProcess_Status = "TASKPROCESS_STATUS"
    Public Const TaskProcess_Type = "TASKPROCESS_TYPE"
    Public Const TaskReferenceType = "TASKREFERENCETYPE"
    Public Const TaskSchedule = "TASKSCHEDULE"
    Public Const TaskSchedule_Config = "TASKSCHEDULECONFIG"
    Public Const TaskSchedule_Type = "TASKSCHEDULETYPE"
    Public Const TaskWeekend_Type = "TASKWEEKENDTYPE"
	''' <summary>
	''' Two styles sit side by side here: TaxCategory gives TAXCATEGORY, while TaxType gives
	''' TAX_TYPE.
	''' </summary>
	Public Const Tax = "TAX"
	Public Const TaxCategory = "TAXCATEGORY"
	Public Const TaxType = "TAX_TYPE"
	Public Const Telephone = "TELEPHONE_TYPE"
	Public Const TemperatureZone = "TEMPERATURE_ZONE"
	Public Const TemplateGroup = "TEMPLATE_GROUP"
	Public Const TenderType = "TENDER_TYPE"
	Public Const TermsAndConditions = "TERMS_AND_CONDITIONS"
	Public Const TextAlignment = "TEXT_ALIGNMENT"
	Public Const TextToPDFPrintFormat = "TEXT_TO_PDF_PRINT_FORMAT"
    Public Const ThirdPartyCarrier = "THIRD_PARTY_CARRIER"
    Public Const ThirdPartyDriver = "THIRD_PARTY_DRIVER"
    Public Const TimeCardDetail = "TIME_CARD_DETAIL"
	Public Const TimesheetReference = "TIMESHEET_REFERENCE"
	Public Const TimesheetTask = "TIMESHEET_TASK"
	Public Const TMSExtraCharges = "TMS_EXTRA_CHARGES"
	Public Const TMSPricingPrintAndSQLFormat = "TMS_PRICING_PRINT_SQL"
	Public Const TMSSystemPreferences = "TMS_SYSTEM_PREFERENCES"
	''' <summary>
	''' The member name is upper case like its value. Visual Basic identifiers ignore case, so
	''' Top_Rows written elsewhere refers to this same member.
	''' </summary>
	Public Const TOP_ROWS = "TOP_ROWS"
	Public Const TraceableWhen = "TRACEABLE_WHEN"
	Public Const TrackingLocation = "TRACKING_LOCATION"
	Public Const TrackingStatus = "TRACKING_STATUS"
	Public Const TradingTerms = "TRADING_TERMS"
	Public Const Translations = "TRANSLATIONS"
	Public Const TransportBookingService = "TRANSPORT_BOOKING_SERVICE"
    Public Const TransportMode = "TRANSPORT_MODE"
    Public Const TransportPackageStatus = "TRANSPORT_PACKAGE_STATUS"
    Public Const TransportPackageType = "TRANSPORT_PACKAGE_TYPE"
    Public Const TriggerReferenceType = "TRIGGER_REFERENCE_TYPE"
	Public Const TripPlanActivityType = "TRIP_PLAN_ACTIVITY_TYPE"
	Public Const TripPlanActivity = "TRIP_PLAN_ACTIVITY"
	Public Const TripPlanBreakType = "TRIP_PLAN_BREAK_TYPE"
	Public Const TripPlanMessage = "TRIP_PLAN_MESSAGE"
	Public Const TripPlanPrintFormat = "TRIP_PLAN_PRINT_FORMAT"
	Public Const TripPlanStatus = "TRIP_PLAN_STATUS"
	Public Const TrueFalse = "TRUEFALSE"
	Public Const TyreManufacturer = "TYRE_MANUFACTURER"
	Public Const TyreMiscNotes = "TYRE_MISC_NOTES"
	Public Const TyrePosDesc = "TYRE_POS_DESC"
	Public Const TyreRepairStatus = "TYREREPAIR_STATUS"
	Public Const TyreRepairType = "TYREREPAIR_TYPE"
	Public Const TyreRetireReason = "TYRE_RETIRE_REASON"

	Public Const UISettingsConfigurationPreset = "UI_SETTINGS_CONFIGURATION_PRESET"
	Public Const UITheme = "UI_THEME"
    Public Const UnavailableReason = "UNAVAILABLE_REASON"
	Public Const UniqueFieldWarnings = "UNIQUE_FIELD_WARNINGS"
	  Public Const UniqueNumberPlaceHolder = "UNIQUE_NUMBER_PLACE_HOLDER"
    Public Const UnitOfMeasure = "UNIT_OF_MEASURE"
    Public Const UOMType = "UOM_TYPE"
    Public Const URL = "URL"
    Public Const UserDefinedFields = "USER_DEFINED_FIELDS"
    Public Const UserUpdateLogReferenceType = "USER_UPDATE_LOG_REF_TYPE"
    Public Const UserUpdateLogType = "USER_UPDATE_LOG_TYPE"

    Public Const VehicleMake = "VEHICLE_MAKE"
    Public Const VehicleModel = "VEHICLE_MODEL"
	Public Const VehicleStatus = "VEHICLE_STATUS"
	Public Const VehicleTypeCategory = "VEHICLE_TYPE_CATEGORY"
	Public Const VoucherType = "VOUCHERTYPE"

	Public Const WebAPIAccess = "WEB_API_ACCESS"
	Public Const WebConsignmentField = "WEB_CONSIGNMENT_FIELD"
	Public Const WebConsignmentNote = "WEB_CONSIGNMENT_NOTE"
	Public Const WhereUsedPrintingFormat = "WHERE_USED_PRINTING_FORMAT"
	''' <summary>
	''' Withholding_Tax is shortened to WTAX, and the withholding members below all begin with
	''' WTAX_, some writing their later words as one, such as WTAX_PNDPRINTFORMAT. The bare WTAX
	''' value is a prefix of all of them.
	''' </summary>
	Public Const Withholding_Tax = "WTAX"
	Public Const WithholdingTaxCopyNames = "WTAX_COPYNAMES"
	Public Const WithholdingTaxFormat = "WTAX_FORMAT"
	Public Const WithholdingTaxPayerType = "WTAX_PAYERTYPE"
	Public Const WithholdingTaxPNDPrintFormat = "WTAX_PNDPRINTFORMAT"
	Public Const WithholdingTaxPNDType = "WTAX_PNDTYPE"
	Public Const WithholdingTaxPrintFormat = "WTAX_PRINTFORMAT"
	Public Const WithholdingTaxType = "WTAX_TYPE"
	''' <summary>
	''' The WMS values join words inconsistently: WMS_BIN_LOCATION_TYPE uses underscores, while
	''' WMS_EXTRACHARGES and WMS_STORAGECALC_METHOD do not. StorageCalcType further up is a separate
	''' key, STORAGE_CALC_TYPE.
	''' </summary>
	Public Const WMS_BinLocationType = "WMS_BIN_LOCATION_TYPE"
	Public Const WMS_DocumentType = "WMS_DOCUMENT_TYPE"
	Public Const WMS_ExtraCharges = "WMS_EXTRACHARGES"
    Public Const WMS_InvoicePrintFormat = "WMS_INVOICE_PRINT_FORMAT"
    Public Const WMS_StorageCalcMethod = "WMS_STORAGECALC_METHOD"

    Public Const WorkDiaryStatus = "WORK_DIARY_STATUS"
    ''' <summary>
    ''' The value writes YESNO as one word, in the same form as TRUEFALSE. Members after this point
    ''' sit under their own section comments, outside the alphabetical blocks.
    ''' </summary>
    Public Const YesNo = "YESNO"

    'Reporting
    Public Const XtraPrintFontInfo = "XTRA_GRID_FONT_OPTION"

    'Help Menu
    Public Const WebHelpUrl = "WEB_HELP_URL"

End Class
