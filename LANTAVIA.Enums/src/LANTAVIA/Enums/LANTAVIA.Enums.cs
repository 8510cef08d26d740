using System;

namespace LANTAVIA.Enums
{
    /// <summary>
    /// Members are grouped by prefix in name only. The numbers follow the order of addition, so FTP
    /// actions sit at 1 to 3 and 15 to 18, and again at 21 to 22.
    /// </summary>
    public enum EnumActionType
    {
        None = 0,
        FTP_Upload = 1,
        FTP_Download = 2,
        FTP_File_Delete = 3,
        Email_GetEmail = 4,
        Email_SendEmail = 5,
        File_Zip = 6,
        File_Unzip = 7,
        File_Copy = 8,
        File_Move = 9,
        File_Delete = 10,
        Folder_Create = 11,
        Folder_Delete = 12,
        WebServices_Post = 13,
        WebServices_Get = 14,
        FTP_Folder_Delete = 15,
        FTP_File_Move = 16,
        FTP_Folder_Move = 17,
        FTP_Folder_Create = 18,
        File_Execute = 19,
        Email_ExtractAttachment = 20,
        FTP_Download_And_Remove = 21,
        FTP_Upload_And_Save = 22,
    }

    /// <summary>
    /// No member is 0, so default(EnumAuditLog_Action) is not a valid action. Members are numbered
    /// in the order they were added, not by kind. Add new ones at the end with a new number.
    /// </summary>
    public enum EnumAuditLog_Action
    {
        Entry = 1, //Entry/New Record
        Edit = 2, //Edit Record
        View = 3, //View REcord
        Delete = 4, //Delete Record
        Print = 5,
        Export = 6,
        OpenForm = 7, //Open a Form
        CloseForm = 8, //Close a Form

        Cancel = 9,
        Void = 10,
        Reinstate = 11,
        Create_Journal = 12,
        Preview_Journal = 13,
        Cancel_Journal = 14,
        Approve = 15,
        Open = 16,
        Closed = 17,
        Change_Status = 18,
        Cancel_Posted_Journal = 19,
        Allocated_To_Scanners = 20,
        Pick_Job_Completed = 21,
        Despatched = 22,
        Delivered = 23,
        ReverseDespatched = 24,
        RePrint = 25,
        UnAllocatedToScanners = 26,
        ReversePick = 27,
        AddedToBulkPick = 28,
        RemovedFromBulkPick = 29,
        Pick_Job_Generated = 30,
        LabelVerification = 31,
        FullDatabaseRefresh = 32,
        ClearUpdateQueue = 33,
        ReverseReceipt = 34,
        EditReceived = 35,
        Received = 36,
        Email = 37,

        PODSignOnGlass = 38,
        PODManual = 39,
        // Names the callers use for the members above.
        Update = Edit, MODIFY = Edit, Add = Entry, Insert = Entry,
        // Names the callers use for the members above.
        Reverse_Despatch_To_Office = ReverseDespatched, AA_EXPORTED = Export,
        // Members the callers use that the list above did not hold.
        Verified = 40, Reverse_In_Transit = 41, Receipt_Stock = 42, CancelOrder = 43,
        seCustomerOrder_RemovedFromBulkSlip = 44, seCustomerOrder_AddedToBulkSlip = 45,
        Update_StockOrder_Receipting = 46, Update_StockOrder_Finance = 47, Update_StockOrder = 48,
        eReleasedForPicking = 49, eHeldForPicking = 50
    }

    public enum EnumCRMEmailType
    {
        Reminder = 1,
    }

    public enum EnumConsignmentEmailType
    {
        ForDepot = 1,
        ForWebUser = 2,
        ForWebUser_Quote = 3,
        ForWebUser_ConnoteChanged = 4,
        ForDebtor = 5,
        ForActualsDifferent = 6,  // Email sent to Office Administrator alerting them that an actual freight charge is different from the quote freight charge
        // Names the callers use for the members above.
        QUOTE = ForWebUser_Quote,
        // Members the callers use that the list above did not hold.
        ADHOC_SENDER = 7, QUOTE_REMINDER = 8, NON_PICKUP = 9, PICKUP_SENDER = 10, POD = 11,
        Manifest = 12, Depot_Manifest = 13, Surcharge_Manifest = 14, Transfer_Manifest = 15,
        SenderInstructions = 16, Receipt = 17, eAcknowledgement = 18
    }

    public enum EnumConsignmentExtraChargesTable
    {
        ConsignmentExtraCharges = 1,
        ConsignmentTemplateExtraCharges = 2,
        // Names the callers use for the members above.
        normal = ConsignmentExtraCharges, ConsignExtraCharge = ConsignmentExtraCharges,
        template = ConsignmentTemplateExtraCharges, Consignment = ConsignmentExtraCharges,
        TMS_ConsignmentExtraCharges = ConsignmentExtraCharges
    }

    public enum EnumConsignmentLineTable
    {
        ConsignmentLine = 1,
        ConsignmentTemplateLine = 2,
        // Names the callers use for the members above.
        Consign = ConsignmentLine, Template = ConsignmentTemplateLine, Consignment = ConsignmentLine,
        TMS_ConsignmentLine = ConsignmentLine,
        // Members the callers use that the list above did not hold.
        TMS_CNItemLine = 3, InActual = 4
    }

    public enum EnumCostDiplayMethod
    {
        LastLandedCost = 1,
        LastPurchaseCost = 2,
        // Names the callers use for the members above.
        CostDisplayMethod_LastPurchase = LastPurchaseCost
    }

    public enum EnumDomesticInternational
    {
        Domestic = 1,
        International = 2,
    }

    /// <summary>
    /// Values come in blocks: 1 to 65 cover documents and consignment alerts, 100 to 104 customer
    /// order notifications, 200 to 203 stock order notifications, 300 to 301 manifests, and 9020
    /// creditor payment hold. Put new members in the matching block without reusing a number.
    /// </summary>
    public enum EnumEmailAndExportType
    {
        Unknown = 0,
        Invoice = 1,
        CreditNotes = 2,
        DebtorStatement = 3,
        Consignment_ForDepot = 4,
        Consignment_ForWebUser = 5,
        ServiceInvoice = 6,
        PurchaseOrder = 7,
        PurchaseForecast = 8,
        PurchaseCredit = 9,
        Remittance = 10,
        Consignment_ForWebUser_ConnoteChanged = 11,
        PalletLoad = 12,
        CRM_Notes = 13,
        CreditorInvoice = 14,
        SubcontractorPayment = 15,
        CustomerOrder = 16,
        SupportNote_NewEntry = 17,
        SupportNote_Overdue = 18,
        SupportNote_Closed = 19,
        CustomerOrderCancelled = 20,
        ServiceCreditNote = 21,
        DataWizardReport = 22,
        DataWizardForm = 23,
        PreDeliveryConfirmation = 24,
        CustomerOrderImportExceptions = 25,
        SalesOrderQuote = 26,
        ProFormaInvoice_SalesQuote = 27,
        ProFormaInvoice_SalesOrder = 28,
        Consignment_POD = 29,
        RejectedCustomerOrder = 30,
        PickupNotification = 31,
        StockOrder = 32,
        Consignment_ForDebtor = 33,
        ConsignPreDelivery = 34,
        ManifestNonScannedConsignmentAlert = 35,
        Consignment_AuditLog = 36,
        Consignment_InTransit_Alert = 37,
        Document_Template = 38,
        Consignment_Pickup_InTransit_Alert = 39,
        ConsignInvoiceCustSummary = 40,
        Consignment_Created_Alert = 41,
        Consignment_PickupsDeliveriesStarted_Alert = 42,
        Consignment_NextJob_Alert = 43,
        Manifest_With_Consignments = 44,
        StockOrderQA = 45,
        PurchaseOrderReceiptFulfilledSalesOrders = 46,
        Consignment_ForActualsDifferent = 47,
        Notification_ConsignmentCreated = 48, // New - Created, ready for pickup
        Notification_AddedToLocalManifestForPickup = 49, // New = Added to Loc Man for Pickup
        Notification_InTransitToPickup = 50, // New - In Transit For Pickup
        Notification_PickupAcknowledgedOnPDA = 51, // Pickup Acknowledged by PDA
        Notification_DriverArrivedAtPickupLocation = 52, // Driver Arrived at Pickup Location
        Notification_PickupCompleted = 53, // Pickup Completed
        Notification_UnableToPickup = 54, // Unable to Pickup
        Notification_AddedToLineHaulManifest = 55, // New - Added to Line Haul
        Notification_ScannedOntoLinehaulManifest = 56, // Scanned onto Linehaul Manifest
        Notification_ScannedIntoDepot = 57, // Scanned into Depot
        Notification_AddedToLocalManifestForDelivery = 58, // Added to Local Manifest for Delivery
        Notification_ScannedOntoLocalManifest = 59, // Scanned onto Local Manifest
        Notification_InTransitForDelivery = 60, // In Transit for Delivery
        Notification_DriverArrivedAtDeliveryLocation = 61, // Driver Arrived at Delivery Location
        Notification_DeliveryCompleted = 62, // Delivery Completed
        Notification_UnableToDeliver = 63, // Unable to Deliver
        Consignment_Quote_Created_Alert = 64, // Consignment Quote Created Alert
        Consignment_Quote_To_Customer = 65, // Consignment Quote is Emailed

        Notification_CustomerOrderCreated = 100,
        Notification_CustomerOrderAllocatedForPicking = 101,
        Notification_CustomerOrderPicked = 102,
        Notification_CustomerOrderDespatched = 103,
        Notification_CustomerOrderCompleted = 104,

        Notification_StockOrderCreated = 200,
        Notification_StockOrderPickedUp = 201,
        Notification_StockOrderReceipted = 202,
        Notification_StockPutaway = 203,

        ManifestSPA = 300,
        ManifestToDriver = 301,

        CreditorPaymentHold = 9020,
        // Names the callers use for the members above.
        PALLET_LOAD = PalletLoad, Stock_Order_QA = StockOrderQA,
        Pickup_Notification = PickupNotification, ConsignmentPOD = Consignment_POD,
        Subcontractor_Payment = SubcontractorPayment,
        Consignment_PickupInTransitAlert = Consignment_Pickup_InTransit_Alert,
        // Names the callers use for the members above.
        eConsignmentAuditLog_NonUse = Consignment_AuditLog, POD = Consignment_POD,
        FMS_DebtorInvoice = Invoice, FMS_DebtorStatement = DebtorStatement,
        Consignment_InvoiceCustSummary = ConsignInvoiceCustSummary,
        FMS_CreditorInvoice = CreditorInvoice, FMS_CreditorPayment = Remittance,
        FMS_DebtorServiceInvoice = ServiceInvoice, FMS_Creditor_PurchaseOrder = PurchaseOrder,
        PurchaseForeignOrder = PurchaseOrder, WMS_PalletLoad = PalletLoad, CRMNote = CRM_Notes,
        PICKUP_SENDER = PickupNotification, Statement_Debtor = DebtorStatement,
        CreditNotes_Debtor = CreditNotes, Consignment_Depot = Consignment_ForDepot,
        SalesOrderProformaInvoiceAddUpdate = ProFormaInvoice_SalesOrder, CreditNote = CreditNotes,
        RejectOrderAdminHead = RejectedCustomerOrder, eExport_CTC = Consignment_Created_Alert,
        eExport_NextJob = Consignment_NextJob_Alert,
        MANIFESTCONSIGNMENTNONSCANNEDALERT = ManifestNonScannedConsignmentAlert,
        Consignment_In_Transit = Consignment_InTransit_Alert,
        ManifestConsignmentDocket = Manifest_With_Consignments, CustomerOrders = CustomerOrder,
        // Members the callers use that the list above did not hold.
        Generic = 302, Charge = 303, PickupAdded = 304, Pickup = 305, InTransit = 306,
        InProcess = 307, Delivery = 308, DeliveryRun = 309, DeliveryAdded = 310,
        LinehaulDepart = 311, LinehaulArrive = 312, LinehaulAdded = 313, StockOrderAdded = 314,
        StockOrderClosed = 315, CustomerOrderAdded = 316, CustomerOrderClosed = 317,
        CreateStockOrder = 318, ChangeCurrentWarehouse = 319, Putaway = 320,
        WarehouseLocationChange = 321, CreateConsignment = 322, CreateCustomerOrder = 323,
        TaskCompleted = 324, NoPickupQty = 325, NoPickupZero = 326, NoPickupOvers = 327,
        Consignment_Manifest = 328, Consignment_Depot_Manifest = 329,
        Consignment_MainDepot_Manifest = 330, Consignment_SenderInstructions = 331,
        Consignment_Receipt = 332, ConsignmentInTransitAlert_DeliveryDriver = 333,
        InvoicePackingListDocument = 334, InvoiceDocument = 335, HouseAirWayBill = 336,
        eMailStatus_PostInvoice = 337, DMS_FinanceDocument = 338, Debtor = 339,
        ConsignmentList = 340, Consignment = 341, eMailStatus_PreInvoiceCharge = 342,
        AutoEmail_ABMNotification = 343, AutoEmail_DailyJobCompletedNightly = 344,
        eMailStatus_PreDOCUMENT = 345, eMailStatus_PreNotifyPOD = 346, JobJobTypeErrors = 347,
        AutoEmail_MissedDocumentCharges = 348, REPORT_SQL = 349, eMailStatus_PickingList = 350,
        eMailStatus_PalletList = 351, PalletList = 352, Mod = 353, ModelCheckSheet = 354,
        eMailStatus_PostModCheck = 355, CostCode = 356, JobMKD = 357, eMailStatus_PostPODCheck = 358,
        eMailStatus_PostClearanceUpdate = 359, eMailStatus_PostUserDefined = 360,
        EmailSMSReports = 361, Camera = 362, CameraImage = 363, Location = 364, User = 365,
        eMailStatus_PostAutoATD = 366, eMailStatus_PostAutoValidations = 367,
        AutoEmail_EventFirst = 368, AutoEmail_EventLast = 369, AutoSMS_EventFirst = 370,
        AutoSMS_EventLast = 371, Manifest = 372, Transport = 373, tblDebtor = 374,
        Notification_AccountIsSetup = 375, Notification_AccountIsSetup_Admin = 376,
        Notification_AccountIsSetup_Ad_Hoc = 377, Notification_AccountIsUpdated = 378,
        Notification_AccountIsUpdated_Admin = 379, Notification_AccountIsUpdated_Ad_Hoc = 380,
        Notification_MedicalReview_Manager = 381, Notification_MedicalReview_Manager_Admin = 382,
        Notification_MedicalReview_NoManager = 383, Notification_MedicalReview_NoManager_Admin = 384,
        Notification_MedicalReview_Completed = 385, Notification_MedicalReview_Completed_Admin = 386,
        Notification_MedicalReview_Completed_ND = 387,
        Notification_MedicalReview_NeedsScheduled = 388,
        Notification_MedicalReview_NeedsScheduled_Admin = 389,
        Notification_MedicalReview_NeedsScheduled_ND = 390,
        Notification_MedicalReview_Ombudsman = 391, Notification_MedicalReview_Ombudsman_Admin = 392,
        Notification_MedicalReview_Ombudsman_ND = 393,
        Notification_MedicalReview_Completed_DM_BEI = 394,
        Notification_MedicalReview_Completed_DM_NBEI = 395,
        Notification_Template_Completed_Manager = 396,
        Notification_Template_Completed_NoManager = 397, Notification_Template_Pending_Manager = 398,
        Notification_Template_Pending_NoManager = 399, DespatchOrder_SenderNotification = 400,
        Quotation = 401, NON_PICKUP = 402, MedicationAlerts_Depot = 403, Pallet_Depot = 404,
        LabelScanForm_WebUser = 405, WebComments_WebUser = 406,
        DriverPickUpDeliveryConsignments_PalletLoad = 407, CreditorCreditNote = 408, Sales = 409,
        Support_Issue = 410, Support_Quote = 411, Support_Credit_Logged = 412,
        ManifestDocket_WithoutCN = 413,
        // Names the callers use for the members above.
        Quote = SalesOrderQuote, RunType_3003_CNPreDeliveryEmailConfirmation = ConsignPreDelivery,
        CreditorPayments = Remittance,
        Email = 414, Print_LabelReport = 415
    }

    /// <summary>
    /// Many names here match EnumEmailAndExportType and EnumEmailLogRunType but carry different
    /// numbers. For example, PalletLoad is 13 here, 12 there and 8 in the run type. Map by name,
    /// never by casting the number.
    /// </summary>
    public enum EnumEmailLogDetailRunType
    {
        None = 0,
        Consignment = 1,
        Manual_CreditNotes = 2,
        Manual_Invoice = 3,
        SalesOrder = 4,
        PurchaseOrder = 5,
        Statement = 6,
        WMS_Invoice = 7,
        ConsignmentNote = 8,
        Invoice = 9,
        PurchaseForecast = 10,
        PurchaseCredit = 11,
        RemittanceAdvice = 12,
        PalletLoad = 13,
        CRM_Notes = 14,
        CreditorInvoice = 15,
        SubcontractorPayment = 16,
        CustomerOrder = 17,
        SupportNote = 18,
        CustomerOrderCancelled = 19,
        DataWizardReport = 20,
        DataWizardForm = 21,
        PreDeliveryConfirmation = 22,
        CustomerOrderImportExceptions = 23,
        SalesOrder_Quote = 24,
        ProFormaInvoice_SalesQuote = 25,
        ProFormaInvoice_SalesOrder = 26,
        Consignment_POD = 27,
        PickupNotification = 28,
        RejectedCustomerOrder = 29,
        StockOrder = 30,
        ConsignPreDelivery = 31,
        ManifestConsignmentNonScannedAlert = 32,
        Consignment_AuditLog = 33,
        Consignment_InTransit_Alert = 34,
        Document_Template = 35,
        Consignment_Pickup_InTransit_Alert = 36,
        ConsignInvoiceCustSummary = 37,
        ManifestWithConsignments = 38,
        StockOrderQA = 39,
        PurchaseOrderReceiptFulfilledSalesOrders = 40,
        Notifications = 41,
        ManifestSPA = 42,
        ManifestToDriver = 43,
        ConsignmentQuoteCreated = 44,
        ConsignmentQuoteToCustomer = 45,
        // Names the callers use for the members above.
        ConsignmentPOD = Consignment_POD, SalesOrderQuote = SalesOrder_Quote,
        ConsignmentAuditLog = Consignment_AuditLog, DocumentTemplate = Document_Template,
        // Names the callers use for the members above.
        DebtorStatement = Statement, Remittance = RemittanceAdvice,
        CustomerOrderRejected = RejectedCustomerOrder,
        ConsignmentTransitAlert = Consignment_InTransit_Alert, Quote = SalesOrder_Quote,
        // Names the callers use for the members above.
        ConsignPickupInTransitAlert = Consignment_Pickup_InTransit_Alert,
        Notification = Notifications, ConsignmentInvCustSummary = ConsignInvoiceCustSummary,
        // Members the callers use that the list above did not hold.
        DatawizardDocument = 46, ConsignmentQuote = 47, ManifestWithoutConsignments = 48
    }

    /// <summary>
    /// The numbers do not follow the send lifecycle. Created is 7 and Pending is 4, so no code
    /// should compare statuses with &lt; or &gt;.
    /// </summary>
    public enum EnumEmailLogDetailStatus
    {
        Send_Successful = 1,
        Resend_Successful = 2,
        Resend_Fail = 3,
        Pending = 4,
        Send_Fail = 5,
        Manual_Complete = 6,
        Created = 7,
        Web_Pending = 8,
        Cancel = 9,
        CreateEmailFailed = 10,
        // Names the callers use for the members above: every sender marks its new lines to be
        // sent under one of these, and the mail server sends them.
        PendingSend = Pending, Ready = Pending, New_ = Pending, readytosend = Pending,
        Readytobesent = Pending, NEW_val = Pending, Waiting = Pending, eATD = Pending,
        ImportedSuccessfully = Pending, Awaiting = Pending,
        // Members the callers use that the list above did not hold.
        Outstanding = 17, Completed = 21,
        Aborted = 22, Rejected = 23,
        BAD_ADDRESS = 24, Unread = 25
    }

    /// <summary>
    /// Numbers differ from EnumEmailLogDetailRunType for the same names, such as Notifications at
    /// 39 here and 41 there.
    /// </summary>
    public enum EnumEmailLogRunType
    {
        Invoice = 1,
        Statement = 2,
        PurchaseOrder = 3,
        Consignment = 4,
        PurchaseForecast = 5,
        PurchaseCredit = 6,
        Remittance = 7,
        PalletLoad = 8,
        CRM_Notes = 9,
        CreditorInvoice = 10,
        SubcontractorPayment = 11,
        CustomerOrder = 12,
        SupportNote = 13,
        CustomerOrderCancelled = 14,
        DataWizard_Report = 15,
        DataWizard_Form = 16,
        PreDeliveryConfirmation = 17,
        CustomerOrderImportExceptions = 18,
        SalesOrder_Quote = 19,
        ProFormaInvoice_SalesQuote = 20,
        ProFormaInvoice_SalesOrder = 21,
        Consignment_POD = 22,
        PickupNotification = 23,
        RejectedCustomerOrder = 24,
        StockOrder = 25,
        ConsignPreDelivery = 26,
        ManifestConsignmentNonScannedAlert = 27,
        Consignment_AuditLog = 28,
        Consignment_InTransit_Alert = 29,
        Document_Template = 30,
        Consignment_Pickup_InTransit_Alert = 31,
        ConsignInvoiceCustSummary = 32,
        CONSIGNMENT_CREATED_ALERT = 33,
        CONSIGNMENT_PICKUPSDELIVERIESSTARTED_ALERT = 34,
        CONSIGNMENT_NEXTJOB_ALERT = 35,
        ManifestWithConsignments = 36,
        StockOrderQA = 37,
        PurchaseOrderReceiptFulfilledSalesOrders = 38,
        Notifications = 39,
        ManifestSPA = 40,
        Manifest = 41,
        ConsignmentQuote = 42,
        // Names the callers use for the members above.
        DataWizardReport = DataWizard_Report, DataWizardForm = DataWizard_Form,
        DocumentTemplate = Document_Template,
        // Names the callers use for the members above.
        DebtorStatement = Statement, ConsignTransitAlert = Consignment_InTransit_Alert,
        ConsignPickupInTransitAlert = Consignment_Pickup_InTransit_Alert,
        ConsignmentPreDelivery = ConsignPreDelivery, CustomerOrders = CustomerOrder,
        ConsignmentInvoiceSummary = ConsignInvoiceCustSummary,
        // Names the callers use for the members above.
        Notification = Notifications, Consignment_NonScanAlert = ManifestConsignmentNonScannedAlert,
        // Members the callers use that the list above did not hold.
        API = 43, ManifestWithoutConsignments = 44, DataWizardDocument = 45
    }

    public enum EnumEmailLogStatus
    {
        Pending = 1,
        InProgress = 2,
        Complete = 3,
        Fail = 4,
        Incomplete = 5, //Incomplete - when all Email addresses are wrong
        // Names the callers use for the members above.
        Outstanding = Pending
    }

    public enum EnumIntervalType
    {
        Day = 1,
        Week = 2,
        Month = 3,
        Year = 4,
        // Names the callers use for the members above.
        Days = Day, Weeks = Week, Months = Month, Years = Year
    }

    /// <summary>
    /// ErrorOccured is 0, so an unset value reads as an error, not as Yes.
    /// </summary>
    public enum EnumIsOkToClosePeriod
    {
        ErrorOccured = 0,
        Yes = 1,
        No_ChildHasPeriodOpen = 2,
        No_ThereIsJournalToBeSync = 3,
    }

    /// <summary>
    /// Zero is Unknown and is the default, meaning no SMS has been sent.
    /// </summary>
    public enum EnumManifestSmsStatus
    {
        Unknown = 0,
        ManifestNotifySent = 1,
        ManifestNextJobSent = 2,
        ManifestNextJobFailed = 3
    }

    /// <summary>
    /// The names and values are the same as in eMatchingType. Keep both in step if either one
    /// changes.
    /// </summary>
    public enum EnumMatchingType
    {
        NoBarcode = 0,
        Matched = 1,
        NoConsignment = 2,
    }

    /// <summary>
    /// No ordering rule can be read from these numbers alone. Keep the existing values when
    /// inserting a new method.
    /// </summary>
    public enum EnumPricingMethodPriority
    {
        ListPrice = 0,
        ProductPriceLevel = 1,
        CustomerPrice = 2,
        SpecialPrice = 3,
        VolumePrice = 4,
        CustomerDiscountVolume = 5,
        CustomerProductPricingVolume = 6,
        PricingGroupDiscountVolume = 7,
        PricingGroupPriceVolume = 8,
        CostPlusPriceVolume = 9,
        CustomerDiscountAreaVolume = 10,
        CustomerProductPricingAreaVolume = 11,
        PricingGroupDiscountAreaVolume = 12,
        PricingGroupPriceAreaVolume = 13,
        GroupSpecialPrice = 14,
        GroupPercentageDiscount = 15,
        PromotionPrice = 16,
        SalesOrderLinePrice = 17,
        ManualDiscount = 18,
    }

    /// <summary>
    /// Print Request Document Type
    /// </summary>
    public enum EnumPrintRequestDocumentType
    {
        None = 0,
        SalesOrderDespatch = 1, //Print Despatch Label
        PalletLoad = 2, //Pallet Load Report
        Consignment = 3, //Connote 440x440
        PalletLabel = 4, //Print Pallet Label
        SalesPickingSlip = 5, //Print Sales Picking Slip
        CustomerOrder = 6, // cReport.CUSTOMERORDER (Print Customer Order)
        ConsignmentLabel = 7, // cReport.CONSIGNMENT_LABEL (Consignment(A6-100x150)
        CustomerOrderDespatch = 8, // cReport.CUSTOMER_ORDER_DESPATCH (PDF Docket Combination Despatch-DeliveredToAdd.)
        CustOrdBulkPickConsignLabels = 9,    // cReport.CUSTOMERORDER_BULKPICK_CONSIGN_LABELS (Bulk Pick Consignment Labels (PDF format))
        CustOrdDocumentStorageThirdPartyInvoice = 10,   // cReport.CUSTOMERORDER_DOCUMENTSTORAGE_THIRDPARTY_INVOICE
        Manifest = 11,    // cReport.MANIFEST 
        CustOrderBulkPickSlip = 12, // cReport.CUSTOMER_ORDER_BULKPICK_SLIP
        CustomerOrderDespatchLabel = 13, // Customer Order Transport Docket Label
        CustomerOrderEPGDocuments = 14, // EPG Document
        StockOrderReceiptLabels = 15, // Stock order labels at receipting
        CustomerOrderDGDeclaration = 16, // Customer Order Dangerous Goods Declaration
        TransportPackageLabel = 17, // Transport Package Label
        CustomerOrderPickLabels = 18, // Customer Order Pick Labels
        PalletLabelByPackageNumber = 19, // Print Pallet Label that is generated by Packages
        // Names the callers use for the members above.
        ThirdPartyInvoice = CustOrdDocumentStorageThirdPartyInvoice,
        PackageLabel = TransportPackageLabel, StockOrderReceiptLabel = StockOrderReceiptLabels,
        DocumentStorage_ThirdPartyInvoice = CustOrdDocumentStorageThirdPartyInvoice,
        CustomerOrderLabels = CustomerOrderPickLabels,
        // Members the callers use that the list above did not hold.
        CustomerOrder_ConsignmentLabel = 20, SalesOrder = 21, PackageSerial = 22,
        ConsignmentItem = 23, ReturnsNote = 24, DespatchDocket = 25, BulkCustomerLabel = 26,
        GoodsIn = 27, JobSheet = 28, BuildJobSheet = 29, JobSheetInvoice = 30, Package = 31,
        StockOrderReceipts = 32,
        // Names the callers use for the members above.
        CustomerOrderLabel = CustomerOrderPickLabels, EnterpriseEPG = CustomerOrderEPGDocuments,
        CustomerOrderDeclarationDG = CustomerOrderDGDeclaration
    }

    /// <summary>
    /// MonthToDate is 0, so an unset value means month to date.
    /// </summary>
    public enum EnumProductSalesToDateType
    {
        MonthToDate = 0,
        YearToDate = 1,
        // Names the callers use for the members above.
        PTD = MonthToDate, YTD = YearToDate
    }

    public enum EnumReturnValue
    {
        DefaultValue = 1,
        Hide = 2,
        Mandatory = 3,
        // Names the callers use for the stored default value.
        ID = DefaultValue, Value = DefaultValue, intValue = DefaultValue, eValue = DefaultValue,
        eAlwaysReturnDefault = DefaultValue, RETURN_STRING = DefaultValue,
        StringValue = DefaultValue, NumField1 = DefaultValue, Preference = DefaultValue,
        VALUE_OBJECT = DefaultValue, Key = DefaultValue, DBDefault = DefaultValue,
        Code = DefaultValue, _Value = DefaultValue, FIRST_ITEM = DefaultValue,
        ReturnDefault = DefaultValue, Integer = DefaultValue, tString = DefaultValue,
        ReturnValue = DefaultValue, modTable = DefaultValue, modTableRecord = DefaultValue,
        // clsImport.PricingHeaderAndProducts tests DatasetIsEmpty results against these three, so they carry TrueFalseErrorType's numbers (_Error, _False, _True).
        Error = -1, Success = 0, NoRecordsFound = DefaultValue,
        // Names the callers use for the members above.
        eRet_ID = DefaultValue, RV_ID = DefaultValue
    }

    /// <summary>
    /// Zero means the field is left out of the query, and it is also the default value.
    /// </summary>
    public enum EnumSearchSettings
    {
        OmitFromSearch = 0, //Do Not Include in Query
        SearchOnlyWhenNonZero = 1, //Only if Non-Zero
        SearchAlsoForZero = 2, //Also for Zero
        SearchAlways = 3, //Always
        SearchMultipleValuesAlways = 4, //Always Handle mulitple values
        // Members the callers use that the list above did not hold.
        SearchSetting_CriteriaNotSet = 5, CannotExist = 6, DISABLED = 7, MustExist = 8,
        AllowNonSpecific = 9, SearchByIDOne = 10, IgnoreSearch = 11,
        SearchSetting_SearchForNotTypedOrDefault = 12, SearchSetting_SearchForAllTypes = 13,
        TransmittedFromDocument = 14, MUST_FIND = 15
    }

    /// <summary>
    /// Cancelled is 0, so an unset selection reads as cancelled, not as ALL.
    /// </summary>
    public enum EnumSelectionType
    {
        Cancelled = 0,
        ALL = 1,
        Matched = 2,
        Unmatched = 3
    }

    public enum EnumSupportNoteEmailType
    {
        NewEntry = 1,
        Overdue = 2,
        Closed = 3,
        // Members the callers use that the list above did not hold.
        Issue = 4, Quote = 5, CreditLogged = 6, Reminder = 7
    }

    public enum EnumTransferType
    {
        Local_PC = 0,
        FTP = 1,
        WindowsNetwork = 2,
        Email = 3,
        WebServices = 4,
    }

    /// <summary>
    /// The supervisor levels start at 10, leaving 1 to 9 unused. Normal is 0 and is the default.
    /// </summary>
    public enum EnumUserAuthenticationLevel
    {
        Normal = 0,
        QualityAssuranceSupervisor = 10,
        QualityAssuranceGeneral = 11,
        POSManager = 12
    }

    public enum EnumVolumePricingType
    {
        Volume = 1,
        AreaVolume = 2
    }

    public enum ErrorType
    {
        Error = 1,
        Warning = 2,
        // A duplicate value refused by a unique index.
        UniqueIndex = 3
    }

    /// <summary>
    /// Field Type
    /// </summary>
    public enum FieldType
    {
        Text = 1,
        Numeric = 2,
        Flag = 3,
        BackColour = 4,
        Password = 5,
        Code = 6,
        Description = 7,
        DateField = 8,
        ImageReference = 9,
    }

    /// <summary>
    /// Generic Search Type
    /// </summary>
    public enum GenericSearchType_Types
    {
        ID = 1,
        Code = 2,
    }

    /// <summary>
    /// Generic Search Option
    /// </summary>
    public struct GenericSearch_OptionType
    {
        /// <summary>
        /// Where to Search options
        /// </summary>
        public GenericWhereToSearch_Types WhereToSearch;

        /// <summary>
        /// SearchKey
        /// </summary>
        public System.String SearchKey;

        /// <summary>
        /// Search Type
        /// </summary>
        public GenericSearchType_Types SearchType;

        /// <summary>
        /// Sort By Type
        /// </summary>
        public GenericSortType_Types SortBy;

        /// <summary>
        /// Exclude this ID from the Search Results.
        /// If Zero, then exclude nothing.
        /// </summary>
        public System.Int64 ExceptID;
    }

    /// <summary>
    /// Generic Sort Type
    /// </summary>
    public enum GenericSortType_Types
    {
        ID = 1,
        Code = 2,
    }

    public enum GenericWhereToSearch_Types
    {
        All_ML_Languages = 1,
        All_ML_Languages_And_SystemDefaultLanguage = 2,
        System_Default_Language_Only = 3,
        Selected_ML_Language_Only = 4,
        Selected_ML_Language_And_System_Default_Language = 5,
    }

    /// <summary>
    /// Left is 0, so an unset alignment is Left.
    /// </summary>
    public enum HorizontalAlignment
    {
        Left = 0,
        Right = 1,
        Center = 2,
        // Names the callers use for the members above.
        Near = Left
    }

    /// <summary>
    /// Zero is NORMAL and is the default.
    /// </summary>
    public enum LANTAVIALicensingMode
    {
        NORMAL = 0,
        TOUCHSCREEN = 1,
        POS = 2,
        // Names the callers use for the members above.
        Search = NORMAL, Advanced = TOUCHSCREEN
    }

    /// <summary>
    /// Records Found
    /// </summary>
    public enum RecordsFound
    {
        FOUND_ONE = 1,
        FOUND_MANY = 2,
        FOUND_NONE = 3,
        // Names the callers use for the members above.
        ONE_RECORD = FOUND_ONE, Found = FOUND_ONE, True = FOUND_ONE
    }

    /// <summary>
    /// Values 1 to 23 run without gaps. Driver is the only member not in upper case, so any
    /// name-based lookup must match its casing.
    /// </summary>
    public enum ReferenceType
    {
        CONSIGNMENT = 1,
        PICKUPDELIVERYAREA = 2,
        DEPOT = 3,
        SENDERRECEIVER = 4,
        BRANCH = 5,
        DEBTOR = 6,
        CREDITOR = 7,
        WAREHOUSE = 8,
        PROSPECT = 9,
        WEBUSER = 10,
        EMPLOYEE = 11,
        USER = 12,
        MANIFEST = 13,
        CUSTOMERORDER = 14,
        STOCKORDER =15,
        STOCKRETURN = 16,
        PURCHASEORDER = 17,
        LOYALTYCUSTOMER=18,
        SALESORDER = 19,
        Driver = 20,
        CN_RETURNREQUEST = 21,
        CONSIGNMENT_QUOTE = 22,
        PUT_AWAY = 23,
        // Names the callers use for the members above.
        eCreditor = CREDITOR, eCustomerOrder = CUSTOMERORDER, rtSenderReceiver = SENDERRECEIVER,
        eDepot = DEPOT, enumWarehouse = WAREHOUSE, eWebUser = WEBUSER, Putaway = PUT_AWAY,
        // Names the callers use for the members above.
        Customer = DEBTOR, Client = DEBTOR, emlref_Debtor = DEBTOR, WebUsers = WEBUSER,
        DepotID = DEPOT, SupplierSenderReceiver = SENDERRECEIVER,
        // Names the callers use for the members above.
        Consignment_Receiver = CONSIGNMENT, DebtorProfile = DEBTOR,
        // Members the callers use that the list above did not hold.
        None = 0, SiteDetails = 24, _3FStockOrderQA = 25
    }

    /// <summary>
    /// Return Type
    /// </summary>
    public enum ReturnTypes
    {
        Code = 1,
        Description = 2,
        NumField1 = 4,
        NumField2 = 5,
        ID = 6,
        NumField3 = 7,
        NumField4 = 8,
        NumField5 = 9,
        FlagField1 = 10,
        FlagField2 = 11,
        FlagField3 = 12,
        FlagField4 = 13,
        FlagField5 = 14,
        TextField1 = 15,
        TextField2 = 16,
        TextField3 = 17,
        TextField4 = 18,
        TextField5 = 19,
        NumField6 = 20,
        NumField7 = 21,
        NumField8 = 22,
        NumField9 = 23,
        NumField10 = 24,
        DateField1 = 25,
        DateField2 = 26,
        DateField3 = 27,
        DateField4 = 28,
        DateField5 = 29,
        TextField6 = 30,
        TextField7 = 31,
        TextField8 = 32,
        TextField9 = 33,
        TextField10 = 34,
        FlagField6 = 35,
        FlagField7 = 36,
        FlagField8 = 37,
        FlagField9 = 38,
        FlagField10 = 39,

        //Added Additional Num Field for Icon Number
        NumField11 = 40,
        NumField12 = 41,
        NumField13 = 42,
        NumField14 = 43,
        NumField15 = 44,
        // Columns of [Param] the callers read that the list above did not hold.
        TextField15 = 48, TextField21 = 49, NumField16 = 50, NumField36 = 51, NumField37 = 52,
        // Results clsPickFaceReplenishment reports (not column names).
        Error = 45, Partial = 46, Complete = 47
    }

    /// <summary>
    /// Route Type
    /// </summary>
    public enum RouteTypeEnum
    {
        Depot = 1,
        Area = 2,
        WayPoint = 3,
    }

    /// <summary>
    /// Sort By Types
    /// </summary>
    public enum SearchParamDesc_SortByTypes
    {
        Param = 1,
        Name = 2,
    }

    /// <summary>
    /// Search Param Desc Type
    /// </summary>
    public enum SearchParamDesc_Types
    {
        ID = 1,
        Param = 2,
    }

    /// <summary>
    /// Values 1 to 19 match ReturnTypes for the same names, including the gap at 3. Changing one
    /// enum alone breaks that match.
    /// </summary>
    public enum SearchParam_SortByTypes
    {
        Code = 1,
        Description = 2,
        NumField1 = 4,
        NumField2 = 5,
        ID = 6,
        NumField3 = 7,
        NumField4 = 8,
        NumField5 = 9,
        FlagField1 = 10,
        FlagField2 = 11,
        FlagField3 = 12,
        FlagField4 = 13,
        FlagField5 = 14,
        TextField1 = 15,
        TextField2 = 16,
        TextField3 = 17,
        TextField4 = 18,
        TextField5 = 19,
        // Names the callers use for the members above.
        Parm_Description = Description, DateField1 = Description,
        AbsoluteMatchDescription = Description, FlagText = Description, SBT_NAME = ID,
        SP_SORTBYTYPE_DESCRIPTION = Description, Association = Code, None = ID,
        ParamDesc_Field = Description, Sequence = ID, SPST_Default = ID, ParamValue = Code,
        ParameterValueID_ASC = ID, eSortInteger = ID, SortByNumber = ID, Sort_Numeric = ID,
        Text = Description, Value = ID, eSearchByType = ID, SortByIDNum = ID, eOrderBy = ID,
        SortOrder = ID, ParamCode = Code, SortName = Description, Category = Code, SortBy_Value = ID,
        ReferenceNo = ID, Sort_Order = ID, LocationID = Code, eSubModule = ID, SortCode = Code,
        Sort_ByID = ID, Parm_Numfield_1 = NumField1, Parm_Code = Code, MasterCode = Code,
        prmDescription = ID, Code1 = ID, AbsoluteMatchCode = Code, OrderCodeNParamValue = Code,
        IntCode = NumField1, ByText = Code, ByTypeOther = ID, ByID = ID,
        ParaCode = Description, ListOrder = ID, eCODE = Code, FixedValue = ID,
        Sort_ByTextField1 = TextField1, Parm_ID = ID, structorder = ID, ParamNum_Field = ID,
        ParamID_Field = Code, eSearchByCode = Description, eSearchByID = Code, ChlHandlerPolicy = ID,
        SortByCode = ID, DisplayOrder = ID, ValueField = Code, SortByDescription = ID,
        SPST_ENUMVAR = ID, SPT_DESCBYNAME = Description, sb_Default = ID, eSortText = Description,
        ParentID = ID, Default = TextField1, Value_ = NumField1,
        SPST_None = Description, Both = NumField1, TranslatedValue = Description, sortNone = ID,
        TRANSTYPE = ID, SortByID = NumField1, enumNone = ID
    }

    /// <summary>
    /// Type
    /// </summary>
    public enum SearchParam_Types
    {
        ID = 1,
        Code_EqualTo = 2,
        Code_SearchLIKE = 3,
        Description = 4,
        NumField1 = 5,
        NumField2 = 6,
        NumField3 = 7,
        NumField4 = 8,
        NumField5 = 9,
        FlagField1 = 10,
        FlagField2 = 11,
        FlagField3 = 12,
        FlagField4 = 13,
        FlagField5 = 14,
        Numfield6 = 15,
        Numfield7 = 16,
        Numfield8 = 17,
        Numfield9 = 18,
        Numfield10 = 19,
        // Names the callers use for the members above.
        Exact = Code_EqualTo, Parameter_Code = NumField1, Text = Code_EqualTo,
        FlagText = Code_EqualTo, SPT_RECORD = NumField1, Parm_Code = ID,
        Parm_Description = Code_EqualTo, SimpleSearch = Code_EqualTo,
        AbsoluteMatchCode = Code_EqualTo, ePARAM_NAME = Code_EqualTo, Value = NumField1,
        SearchParam_Types_Code = Code_EqualTo, ParamDesc_Field = Code_EqualTo,
        SP_COMPARISONTYPE_EQUAL = Code_EqualTo, SPT_IntField1 = NumField1, Integer_Type = NumField1,
        Financials = NumField1, TaxSimpleType = NumField1, Ext_Equal = NumField1,
        ExactText = Code_EqualTo, eEquals = NumField1, AbsoluteMatchID = ID,
        ParamCodeParamDesc = NumField1, Name = Code_EqualTo, Code = Code_EqualTo, XML = NumField1,
        eSearchBy_Type = NumField1, type_Num1Field = NumField1, ExactMatch = Code_EqualTo,
        Prompt = NumField1, eSubModule = NumField1, Numeric = NumField1,
        RecordLock = NumField1, Exclusively = Code_EqualTo,
        ByParamValue = NumField1, eSearchBy_ID = ID, Contains = Code_EqualTo,
        SP_COMPARISONTYPE_ID = ID, SPT_PARAMVAR = NumField1, ID_CODE_FIELDS = ID, Code_1 = NumField1,
        ParamText = Code_EqualTo, Details = Code_EqualTo, enumID = Code_EqualTo,
        STRING = Code_EqualTo, Search_By_Code = ID, Digit = ID, SearchCriteria = NumField1,
        ComboList = ID, AllTypes = NumField1,
        ByTypeOther_CompanyCarrierFarmVesselAgentID_Text = NumField1, Failsafe = Description,
        eParaCode = ID, SearchParam_List = NumField1, eExact = ID, FmsInvoiceType = NumField1,
        Parm_Numfield_1 = NumField1, structID = ID, ParamNum_Field = NumField1,
        CodeEqual = Code_EqualTo, NameEqual = Description, eSearchBy_Code = Code_EqualTo,
        pConst_ = Code_EqualTo, CustomCode = NumField1, ByValue = NumField1,
        GroupNumber = NumField1, prmDescription = Description, prmSearchField2 = Code_EqualTo,
        SPT_STRING = Code_EqualTo, st_Action = NumField1, Parameter = NumField1, AnyID = NumField1,
        Combo = Code_EqualTo, SPT_PartName = Code_EqualTo, Translation = Code_EqualTo,
        RecordLockTypes = NumField1, Param_Special = NumField1, Key = NumField1,
        ParamType = NumField1, eTextField1 = Code_EqualTo, Access = NumField1,
        enumParamId = NumField1
    }

    public enum SearchUserGroup_FunctionGroup_Types
    {
        UserGroupID = 1,
        FunctionGroupID = 2,
        // Names the callers use for the members above, by what is listed: searched from a
        // user group, its function groups; searched from a function group, its user groups.
        SearchfromUserGroup = FunctionGroupID, FunctionGroup = UserGroupID
    }

    public enum SearchUserGroup_SortByTypes
    {
        Code = 1,
        Description = 2,
    }

    /// <summary>
    /// User Group
    /// </summary>
    public enum SearchUserGroup_Types
    {
        ID = 1,
        Code_Search_LIKE = 2,
        Code_EqualTo = 3,
        Description = 4,
        // Names the callers use for the members above.
        ByID = ID, ByCode = Code_EqualTo, ByPartOfCode = Code_Search_LIKE,
        ByDescription = Description
    }

    /// <summary>
    /// Sort By Type
    /// </summary>
    public enum SearchUser_OrderByTypes
    {
        ID = 1,
        Username = 2,
        Name = 3,
    }

    /// <summary>
    /// Types
    /// </summary>
    public enum SearchUser_Types
    {
        Username = 1,
        Name = 2,
        Address = 3,
        ID = 4,
        // Names the callers use for the members above.
        UserID = ID, ByID = ID, SearchUserName = Username, Code = Username,
        // Names the callers use for the members above.
        enumUserID = ID
    }

    public enum SearchUser_UserGroup_Types
    {
        UserID = 1,
        UserGroupID = 2,
        // Names the callers use for the members above.
        // The member names the kind of ID in SearchKey: a user ID finds that user's groups, a
        // group ID finds that group's users (BrataTec Mod_User_UserGroup.GetUser_UserGroupDetail).
        enumUserID = UserID, SearchByUserGroup = UserID,
        SearchByUser = UserGroupID, UserGroup = UserGroupID
    }

    /// <summary>
    /// Indicates whether a SyncConfig is valid or it has errors.
    /// </summary>
    public enum SyncConfigStatus
    {
        /// <summary>
        /// Display text comes from DescriptionAttribute, so renaming a member does not change what
        /// is shown, and editing the text does not change the member.
        /// </summary>
        [System.ComponentModel.Description("Valid")]
        Valid = 0,

        [System.ComponentModel.Description("Error")]
        Error = 1,
        // Names the callers use for the members above.
        Invalid = Error
    }

    /// <summary>
    /// SyncConfig Type
    /// </summary>
    public enum SyncConfigType
    {
        [System.ComponentModel.Description("Param")]
        Param = 0,

        [System.ComponentModel.Description("Class")]
        Class = 1,
        // Names the callers use for the members above.
        SyncClass = Class, ParamClass = Param,
        // Members the callers use that the list above did not hold.
        Database = 2
    }

    /// <summary>
    /// SyncConfig Status
    /// </summary>
    public enum SyncStatus
    {
        /// <summary>
        /// This is the default value of the enum, so an unset status lands here.
        /// </summary>
        [System.ComponentModel.Description("Undefined")]
        Undefined = 0, //Used by a generic filtering.

        [System.ComponentModel.Description("Ready to sync")]
        ReadyToSync = 1,

        [System.ComponentModel.Description("Processing GET")]
        ProcessingGet = 2,

        [System.ComponentModel.Description("Processing POST")]
        ProcessingPost = 3,

        [System.ComponentModel.Description("Completed")]
        Completed = 4,

        [System.ComponentModel.Description("Waiting on dependants")]
        WaitingDependants = 5,

        [System.ComponentModel.Description("Partially Completed")]
        PartiallyCompleted = 6,

        [System.ComponentModel.Description("Errors")]
        Error = 9,
    }

    public enum TableType
    {
        ItemsPallets = 1,
        Items = 2,
        Pallets = 3,
        Weight = 4,
        Volume = 5,
    }

    /// <summary>
    /// Telephone is 0, so an unset type is Telephone.
    /// </summary>
    public enum TelephoneType
    {
        Telephone = 0,
        Fax = 1,
        // Names the callers use for the members above.
        Phone = Telephone, Facsimile = Fax
    }

    /// <summary>
    /// The names and values are the same as in TableType.
    /// </summary>
    public enum TotalType
    {
        ItemsPallets = 1,
        Items = 2,
        Pallets = 3,
        Weight = 4,
        Volume = 5
    }

    /// <summary>
    /// _False is 0, so default(TrueFalseErrorType) reads as false, not as an error.
    /// </summary>
    public enum TrueFalseErrorType
    {
        _True = 1,
        _False = 0,
        _Error = -1,
        // Names the callers use for the members above.
        True = _True, False = _False, True_ = _True, False_ = _False, Error_ = _Error,
        Error = _Error, TrueVal = _True, FalseVal = _False, TrueValue = _True, FalseValue = _False,
        ErrorValue = _Error, FalseResult = _False, FalseCondition = _False, ErrorCondition = _Error,
        Is_False = _False, Is_Error = _Error, ErrorFlag = _Error, TF_TRUE = _True, eError = _Error,
        eFalse = _False, ErrorType = _Error, eTrue = _True, TrueCondition = _True, IsFalse = _False,
        IsTrue = _True, False_Value = _False, True_Value = _True, TrueStatus = _True,
        FalseStatus = _False, ErrorStatus = _Error, x_Error = _Error, x_False = _False,
        IsError = _Error, TRUE_VAL = _True, FALSE_VAL = _False, ERROR_VAL = _Error,
        False_Result = _False, True_Result = _True, True_Renamed = _True, False_Renamed = _False,
        ERROR_VALUE = _Error, Error_State = _Error, enumFalse = _False, enumError = _Error,
        enumTrue = _True, TrueType = _True, FalseType = _False, Error_Condition = _Error,
        FALSE_condition = _False, TRUE_condition = _True, Is_True = _True, tfetFalse = _False,
        tfetTrue = _True, ErrorState = _Error, TrueState = _True, FalseState = _False,
        tfetIsTrue = _True, tfetIsFalse = _False, TrueResult = _True, Tfet_False = _False,
        Tfet_True = _True, ErrorHasHappened = _Error, Bad = _Error, No_Error = _False, Good = _True,
        CheckError = _Error, ErrorOccured = _Error, No = _False, Err_Occured = _Error,
        ErrorEncountered = _Error, None = _False, ErrorReturned = _Error, Errors = _Error,
        Fehler = _Error, Ausgabe = _False, Any_Error = _Error, ErrorOccurred = _Error, Null = _Error,
        Err = _Error, ucError = _Error, ucFalse = _False, ucTrue = _True, Invalid = _Error,
        ErrorTypeNotEmpty = _False, ErrorTypeReturn = _Error, Error_Occured = _Error,
        ErrorFound = _Error, FalseError = _Error, TrueAnswer = _True, TF_ERRORED = _Error,
        Found = _True, IsnotEmpty = _False, Fault = _Error, IsEmpty = _True, Unknown = _Error,
        Yes = _True, Cancel = _Error, Dataset_Has_Data = _False, Dataset_Is_Empty = _True,
        Empty = _True, True_Flagged = _True, Not_Flagged = _False, Error_Flagged = _Error,
        NotSet = _Error, True_For_Error = _Error, True_No_Error = _False, NotEmpty = _False,
        Errored = _Error, NoError = _False, ErrorOnMethod = _Error, Success = _False,
        Exception = _Error, TrueFalse = _False, ErrorHasOccurred = _Error, TypeError = _Error,
        Type1 = _True, Type2 = _True, NonFunctionErrorReturn = _Error, ErrorDetected = _Error,
        TrueDataExists = _False, Not_Available_ = _Error, Failed = _Error, IsPopulated = _False,
        Error_Has_Occured = _Error, DatasetEmpty = _True, Dataset_Error = _Error,
        DatasetNotEmpty = _False, Err_Error = _Error, Undefined = _Error, ErrorInProcedure = _Error,
        ErrorX = _Error, Failure = _Error, Error_Occurred = _Error, FUNCTION_ERROR = _Error,
        LogicalError = _Error, Critical = _Error, Successful = _False, Neither = _Error,
        Boolean_False = _False, Boolean_True = _True, ERR_ZERO = _False, Error_Ocurrs = _Error,
        DatasetError = _Error, ErrorTypeEmpty = _True, Init = _Error, Dataset_IsEmpty = _True,
        Dataset_IsNotEmpty = _False, Error_has_Occurred = _Error, SQLError = _Error, vbTrue = _False,
        vbFalse = _True, vbError = _Error, ERR_DB = _Error, TRUE_CASE = _True, FALSE_CASE = _True,
        ErrorisTrue = _Error, Error_Detected = _Error, Ok = _False, Error_Encountered = _Error,
        Unset = _False, FoundData = _False, NoData = _True, Other = _Error,
        TrueFalseErrorTypeError = _Error, Fail = _Error, T = _Error, F = _False, Others = _Error,
        Okay = _False, ErrorInRoutine = _Error, Indeterminate = _Error, Unavailable = _False,
        E = _Error, ErrorPresent = _Error, Not_Set = _Error, Not_Initialised = _Error,
        True_For_Yes = _True, True_For_No = _True, ErrorHasOccured = _Error, Unexpected = _Error,
        TrueFalse_FALSE = _False, TrueFalse_TRUE = _True, tfetErrorOccurred = _Error,
        FunctionFailure = _Error, FalseNone = _False, Errorlvl = _Error, Succeeded = _False,
        NoErrorOrTrue = _True, Not_Empty = _False, Is_Empty = _True, KO = _Error,
        Better_Error = _Error, DatasetIsEmpty = _True, ErrorInQuery = _Error, FalseErr = _Error,
        TrueErr = _False, NotErr = _False, ErrorOccure = _Error, tfetErrorOccured = _Error,
        Error_True = _True, ErrerInExecution = _Error, ErrorExists = _Error, NoValue = _True,
        Is_Not_Empty = _False, IsTrue_1 = _True, IsFalse_0 = _False, IsError_Minus1 = _Error,
        Nothing_Found = _True, Something_Found = _False, DB_ERROR = _Error, ErrorException = _Error
    }

    /// <summary>
    /// _No is 0, so an unset value reads as No.
    /// </summary>
    public enum YesNoType
    {
        _Yes = 1,
        _No = 0,
        // The names callers use; each stands for _Yes or _No, except NotSet, which marks a
        // value not yet read.
        Yes = _Yes, No = _No,
        True = _Yes, False = _No,
        TrueValue = _Yes, FalseValue = _No,
        YesValue = _Yes, NoValue = _No, Value_Yes = _Yes,
        Is_Yes = _Yes, Is_No = _No,
        Y_Yes = _Yes, N_No = _No,
        YNT_YES = _Yes, YNT_NO = _No,
        yntYes = _Yes, yntNo = _No,
        eYes = _Yes, eNo = _No, enNO = _No,
        tYES = _Yes, tNo = _No,
        ppE_Yes = _Yes, ppE_No = _No,
        Be_Yes = _Yes, IdtYes = _Yes, Type_Yes = _Yes, YESNO_YES = _Yes, YN1 = _Yes,
        YesNoVar_Yes = _Yes, Yes_ = _Yes, enmYes = _Yes, enumYes = _Yes, ntYes = _Yes,
        Print = _Yes,
        NotSet = -1, Not_Set = NotSet
    }

    /// <summary>
    /// None is 1, not 0, so default(eAPIAuthorisationType) is not a named member.
    /// </summary>
    public enum eAPIAuthorisationType
    {
        None = 1,
        Basic = 2,
        Token = 3,
        // Names the callers use for the members above.
        API_TOKEN = Token, BASIC_AUTH = Basic
    }

    public enum eAssetProcessMode
    {
        Asset = 1,
        Transfer = 2,
        Depreciation = 3,
        Disposal = 4
    }

    public enum eAssetTransactionType
    {
        Initial = 1,
        Update = 2,
        Disposal = 3,
        Depreciation = 4,
        Transfer = 5,
        ReverseDisposal = 6
    }

    public enum eAssetValueSummaryType
    {
        Category = 1,
        Product = 2,
        Department = 3,
        Location = 4,
        GLLocation = 5,
    }

    public enum eBAS_PeriodStatus
    {
        OPEN = 1,
        CLOSED = 2,
    }

    /// <summary>
    /// Zero is None, which is also the default.
    /// </summary>
    public enum eBankType
    {
        None = 0,
        CBA = 1,
        ANZ = 2,
        WBC = 3,
        NAB = 4,
        StGeorge = 5,
        BendigoBank = 6,
    }

    /// <summary>
    /// Zero is the default and means no option was chosen. The other three cover every mix of
    /// reattempt and futile charge, except no reattempt with no charge.
    /// </summary>
    public enum eCNReattemptOption
    {
        NoOptionSelected = 0,

        Reattempt_NoFutileCharge = 1,
        Reattempt_FutileCharge = 2,
        NoReattempt_FutileCharge = 3,
    }

    public enum eCNReturnDuplicateType
    {
        Collected = 1,
        Futile = 2,
    }

    public enum eCRM_Status
    {
        Open = 0,
        Closed = 1,
    }

    /// <summary>
    /// Zero is Unknown and is the default, not a usable method.
    /// </summary>
    public enum eCombineImageMethod
    {
        Unknown = 0,
        Horizontal = 1,
        Vertical = 2,
        Replace = 3,
    }

    /// <summary>
    /// The values are PickCustOrder 1, PartPickCustOrder 21 and Despatch 3; no member has the value
    /// 2.
    /// </summary>
    public enum eCustomerOrderStockAction
    {
        PickCustOrder = 1,

        /// <summary>
        /// The values are 1, 21 and 3, so they are not in sequence. Their numeric order does not
        /// follow the pick-then-despatch order, and no code should compare them with &lt; or &gt;.
        /// </summary>
        PartPickCustOrder = 21,
        Despatch = 3,
    }

    /// <summary>
    /// Unspecified is -1, so 0 is not a member. An unset value is neither Unspecified nor a module.
    /// </summary>
    public enum eDataWizardModule
    {
        Unspecified = -1,
        Transport = 1, //Formerly Transport Apps
        WarehousingOnly = 2, //Formerly WHMS Apps
        InventoryOnly = 3, //Formerly IMS 
        CombinedWMSIMS = 4, //Formerly Hybrid Apps

        Assets = 5,
        CRM = 6,
        Formulations = 7,
        Manufacturing = 8,
        lantaviaMobile = 9,
        Purchasing = 10,
        RepairsAndMaint = 11,
        Finance = 12,
        // Names the callers use for the members above.
        WareHousing = WarehousingOnly,
        // Members the callers use that the list above did not hold.
        LANTAVIA_Admin = 13, Administration = 14, Accounts = 15, InvoiceToCash = 16, MRP = 17,
        Point_Of_Sale = 18, Other_FO = 19, Bookstore = 20, Service = 21, Distribution = 22,
        Standard = 23
    }

    public enum eDepreciationMethod
    {
        Straight_Line = 1,
        DoubleDeclining = 2,
        Declining = 3,
        SumOfYears = 4,
        Manual = 5,
    }

    public enum eDepreciationType
    {
        Manual = 1,
        Calculate = 2,
        Both = 3,
    }

    public enum eDirectDebitRegisterStatus
    {
        Created = 0,
        Cancelled = 1,
    }

    public enum eDirectoryType
    {
        DocumentTemplate = 1,
        DocumentMaster = 2,
        DriverDocuments = 3,
        EmailTemplate = 4,
        ConsignmentInvoiceDocument = 5,
        ConsignmentScanFile = 6,
        DocumentStorage = 7,
        CNBarcodeScanFile = 8,
        ServiceJobFile = 9,
        IssueDocument = 10,
        TmsXmlFileGenerated = 11,
        CustomerOrderConfirmationFilePath = 12,
        RemoteSupportType = 13,
        AutoTaskImportedFiles = 14,
        ConsignmentPhoto = 15,
        QAPhoto = 16,
        StockOrderPhoto = 17,
        SalesOrderCarrierLabels = 18,
        EventScanningPhoto = 19,
        ConsignmentLabel = 20,
        // Names the callers use for the members above.
        DocumentStorage_CustOrder = DocumentStorage,
        // Members the callers use that the list above did not hold.
        ThirdPartyInvoiceDocument = 21, Invoices = 22, WORK_FOLDER = 23, INVOICE_TEMPLATES = 24,
        Documents = 25, SUPPORT_NOTE_DOCUMENT = 26
    }

    /// <summary>
    /// Zero is None and is the default, so unset storage has no reference kind.
    /// </summary>
    public enum eDocumentStorageReferenceType
    {
        None = 0,
        Product = 1,
        SupplierProduct = 2,
        Formula = 3,
        MFG_BOM = 4,
        MFG_Job = 5,
        MFG_Routing = 6,
        QA_Scale = 7,
        CRM_Notes = 8,
        Equipment = 9,
        Debtor = 10,
        Creditor = 11,
        CreditorInvoice = 12,
        ServiceJob = 13,
        RMS_Record = 14,
        Sales_Order = 15,
        Debtor_Invoice = 16,
        Issues = 17,
        Customer_Order = 18,
        Assets = 19,
        Purchase_Order = 20,
        Prompt_Payment = 21,
        Stock_Order = 22
    }

    /// <summary>
    /// Zero is Undefined and is the default.
    /// </summary>
    public enum eFD_DeliveryCondition
    {
        Undefined = 0,
        Single_Basic = 1,
        Double_Basic = 2,
        Triple_Basic = 3,
        Trailer = 4,
        Single_Local = 5,
        Single_UC = 6,
        Transfer = 7,
        Special = 8,
    }

    /// <summary>
    /// Zero is Undefined and is the default.
    /// </summary>
    public enum eFD_OverallPricingMethod
    {
        Undefined = 0,
        WorldGas = 1,
        Picnic = 2,
        FP = 3,
        PTT = 4,
    }

    public enum eFTPAuthorisationType
    {
        UsernamePassword = 1,
        Keyphrase = 2,
    }

    public enum eFieldValidationEvent
    {
        Save = 1,
    }

    public enum eFieldValidationType
    {
        Required = 1,
        MaxLength = 2,
        MinLength = 3,
    }

    /// <summary>
    /// Bit flags stored in a long, so members can be combined with |. For example, IncludeAmounts |
    /// IncludeInactive is 0x20 | 0x80 = 0xA0. Every new member needs its own unused bit, or it will
    /// be read as a mix of others.
    /// </summary>
    [Flags]
    public enum eGridContents : long
    {
        /// <summary>
        /// Zero means no options are set. HasFlag(Default) is always true, so test for it with ==
        /// instead.
        /// </summary>
        Default = 0x0000000000000000,

        /// <summary>
        /// Bits 0x1 to 0x8 are not assigned to any member, so the lowest flag in use is 0x10.
        /// </summary>
        IncludeAllTableTypeIDs = 0x0000000000000010,
        IncludeAmounts = 0x0000000000000020,
        IncludeCriteria = 0x0000000000000040,
        IncludeInactive = 0x0000000000000080,
        IncludeQtyToDisplay = 0x0000000000000100,
        UseCombinedQtyFrom = 0x0000000000000200,
        ExcludeOrderBySorting = 0x0000000000000400,
        IncludePreviewUpdateFixedValue = 0x0000000000000800,
        IncludeEffectiveDate = 0x0000000000001000,
        HideMinimumValue = 0x0000000000002000,
        IncludeNonSpecific = 0x0000000000004000,
        IncludePreviewUpdatePerUnit = 0x0000000000008000,
        IncludePreviewUpdateMinimum = 0x0000000000010000,
        // Names the callers use for the members above.
        HideMinimum = HideMinimumValue,
        // Members the callers use that the list above did not hold.
        General_Price = 1, Basic_Grid = 2, DisplayCommunications = 4, TableCodes = 8,
        PreviewFIXEDVALUE = 131072, PreviewPerUnit = 262144, PreviewMinimum = 524288,
        HiddenFields = 1048576, NoSort = 2097152, TableNames = 4194304, StandardFieldTotal = 8388608,
        StandardFieldUnitPrice = 16777216, StandardFieldRetailFrom = 33554432,
        StandardFieldRetailTo = 67108864, StandardFieldMultiplier = 134217728,
        StandardFieldMinimumValue = 268435456, egcProductGroup = 1073741824,
        PreviewUnitValue = 4294967296, PreviewMinValue = 8589934592,
        // The pricing listing's grid: header codes and names with the prices, plus the
        // eGridObjectType sections VariableElement, MinMaxValue and IncludeQtyFrom (bits 2^34..2^36)
        // that GetGridColumnInfo builds its columns from; retired rows are the inactive ones.
        egcPricing = General_Price | TableCodes | TableNames | 0x0000001C00000000,
        egcRetiredRows = IncludeInactive
    }

    /// <summary>
    /// Numbered by thousands: 1000s for EDI mappings and 2000s for IMP mappings.
    /// </summary>
    public enum eImportMappingType
    {
        EDI_SenderReceiver = 1001,
        EDI_Debtor = 1002,
        IMP_Debtor = 2001,
    }
    /// <summary>
    /// LeftJoin is 0, so an unset join type is a left join, not None.
    /// </summary>
    public enum eJoinType
    {
        LeftJoin = 0,
        InnerJoin = 1,
        None = 2,
        // Names the callers use for the members above.
        OuterJoin = LeftJoin,
        // Members the callers use that the list above did not hold.
        ViewBase = 3
    }
    /// <summary>
    /// Same members and values as EnumMatchingType.
    /// </summary>
    public enum eMatchingType
    {
        NoBarcode = 0,
        Matched = 1,
        NoConsignment = 2,
    }

    public enum eMenuItemSpacing
    {
        Relaxed = 0,
        Comfortable = 1,
        Balanced = 2,
        Compact = 3,
        UltraCompact = 4
    }

    /// <summary>
    /// These run 1 to 7 in their own order and do not carry the form number, unlike ePNDType. Do
    /// not cast between the two.
    /// </summary>
    public enum ePNDForm
    {
        PNDForm1a = 1,
        PNDForm1aEx = 2,
        PNDForm2 = 3,
        PNDForm3 = 4,
        PNDForm2a = 5,
        PNDForm3a = 6,
        PNDForm53 = 7,
        // Names the callers use for the members above.
        ภงด_1ก = PNDForm1a, ภงด_1ก_Expatration = PNDForm1aEx, ภงด_2 = PNDForm2, ภงด_3 = PNDForm3,
        ภงด_2ก = PNDForm2a, ภงด_3ก = PNDForm3a, ภงด_53 = PNDForm53
    }

    /// <summary>
    /// PND members carry the form number as their value, such as 53 for PND53. Values 1 and 4 to 52
    /// are not members.
    /// </summary>
    public enum ePNDType
    {
        None = 0,

        PND2 = 2,
        PND3 = 3,
        PND53 = 53,
        PND54 = 54,
    }

    public enum ePOSAttributeReference
    {
        POS_Screen = 1,
        POS_Group = 2,
        POS_Product = 3,
        POS_Function = 4,
        POS_ProductGroup = 5,
        POS_Grid = 6,
        POS_Label = 7,
        POS_Image = 8,
        POS_Textbox = 9,
        POS_TreeList = 10,
        // Names the callers use for the members above.
        POSProduct = POS_Product, POSTreeList = POS_TreeList, POSTextbox = POS_Textbox,
        PosFunction = POS_Function,
        // Names the callers use for the members above.
        Label = POS_Label, GRID = POS_Grid, Image = POS_Image
    }

    /// <summary>
    /// Zero is NoChange, which is also the default, so a fresh object reports no pending change.
    /// </summary>
    public enum ePOSObjectState
    {
        NoChange = 0,
        Insert = 1,
        Update = 2,
        Delete = 3,
        // Names the callers use for the members above.
        Added = Insert, Modified = Update, Deleted = Delete, Unchanged = NoChange,
        // Members the callers use that the list above did not hold.
        Parsed = 4
    }

    /// <summary>
    /// The values start at 244 rather than 1. Keep them as they are, since the numbers themselves
    /// carry meaning.
    /// </summary>
    public enum eParamRecordLockType
    {
        Param = 244,
        ParamDesc = 245,
    }

    public enum ePricingCalculationMethod
    {
        WeightBased = 1,
        ItemBased = 2,
        ItemWeightBreak = 3,
        CubicBased = 4,
        DeadWeightOnly = 5,
        // Names the callers use for the members above.
        BY_WEIGHT_BREAK = ItemWeightBreak,
        // Members the callers use that the list above did not hold.
        QtyRate = 6, Cost = 7, SIMPLE_CUBIC = 8, TotalItemWeightBreak = 9, Volume = 10,
        BY_WEIGHT = 11, NONE = 0, SIMPLE_CHARGE = 12
    }

    public enum eProductCostType
    {
        PurchaseOrder = 1,
        MFGCostUpdate = 2,
        StockOrder = 3,
        ManualEntry = 4,
    }

    public enum ePromoProdCalcType
    {
        WH_Product_Cust = 1,
        Product_Cust = 2,
        WH_Product_CustGroup = 3,
        Product_CustGroup = 4,
        WH_Product = 5,
        Product = 6
    }

    public enum ePromoProdGroupCalcType
    {
        WH_ProdGroup_Cust = 1,
        ProdGroup_Cust = 2,
        WH_ProdGroup_CustGroup = 3,
        ProdGroup_CustGroup = 4,
        WH_ProdGroup = 5,
        ProdGroup = 6
    }

    public enum ePromotionPriceType
    {
        SalesOrder = 1,
        PurchaseOrder = 2
    }

    public enum ePromotionType
    {
        SupplyFree = 1,
        Discount = 2,
        SupplyAltProduct = 3
    }

    /// <summary>
    /// Zero is Unknown and is the default, not a direction.
    /// </summary>
    public enum eReciprocalTypes
    {
        Unknown = 0,
        FixedByConsignment = 1,
        OppositeToConsignment = 2,
        AnyDirection = 3,
        // Members the callers use that the list above did not hold.
        FromTable = 4, SearchOnly = 5, AsTyped = 6
    }
}
