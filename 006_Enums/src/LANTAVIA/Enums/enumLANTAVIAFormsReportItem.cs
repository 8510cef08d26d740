namespace LANTAVIA.Enums
{
     //-- LAGACY ----------------------------------------------------------------------------------------------
    public enum enumLANTAVIAFormsReportItem
    {
        /// <summary>
        /// Values are grouped in ranges by area: 1000s for transport, 4000 for purchasing, 7000s
        /// for inventory and sales, 8000s for warehouse, 9000s for finance, and 15000s for VAT.
        /// </summary>
        Unknown = 0,

        MELNEREX_Report = 1, // Used in Task Scheduler

        Asset = 100,

        Consignment_Label = 1000,
        Consignment = 1001,
        Manifest_Line_Haul = 1002,
        Manifest_Local = 1003,
        Manifest_PickSlip = 1004,
        WebBatchSummary = 1005,
        WebConsignment = 1006,
        PreDeliveryConfirmation = 1007,
        TMS_POD = 1008,
        Manual_Consignment_Label = 1009,
        ConsignPreDelivery = 1010,
        PickupNotification = 1011,
        ManifestConsignmentNonScannedAlert = 1012,
        Consignment_AuditLog = 1013,
        Consignment_Label_Returns = 1014,
        Consignment_InTransit_Alert = 1015,
        WebConsignmentCopy = 1016,
        Manifest_FatigueManagement = 1017,
        PreDeliveryConf_HTML = 1018,
        ConsignmentJobSheet = 1019,
        Manifest_LoadPlan_Local = 1020,
        Manifest_LoadPlan_LineHaul = 1021,
        TMS_POP = 1022,
        Consignment_Quote = 1023,
        Manifest_SPA = 1024,

        TMS_Invoice_Detailed = 1100,
        TMS_Invoice_Consolidated = 1101,
        TMS_CreditNote = 1102,
        TMS_InvoiceSummary = 1103,
        ManualTripPlanReport = 1104,
        TransportPackageLabel = 1105,
        ContainerWeightDeclaration = 1106,
        DriverManifest = 1107,
        FleetWeightDeclaration = 1108,

        PurchaseOrderPrint = 4000,

        PackageLabel = 7000,
        PackageLabelLines = 7001,
        SalesOrder = 7002,
        SalesOrderDespatchDocket = 7003,
        SalesOrderPickingSlip = 7004,
        SalesOrderInvoice = 7005,
        POSSalesOrderInvoice = 7006,
        POSLaybyInvoice = 7007,
        POSTillVariance = 7008,
        SalesOrderQuote = 7009,
        POSSalesSummary = 7010,
        POSDepartmentSummary = 7011,
        POSStaffSummary = 7012,
        POSDailySummary = 7013,
        POSEODCash = 7014,
        POSSalesHourly = 7015,
        POSSalesTotalActually = 7016,
        ProductBarcodeLabel = 7017,
        ProductStockLabel = 7018,
        IMS_DeliveryRunReport = 7019,
        ProductBarcodeLabel_Small = 7020,
        SalesForecast = 7021,
        SalesOrderBulkSlip = 7022,
        ProductBinLabel = 7023,

        WMS_Invoice = 8000,
        WMS_PickingSlip = 8001,
        WMS_DespatchDocket = 8002,
        WMS_CreditNote = 8003,
        WMS_StockMovement_KitPick = 8004,
        WMS_Consignment_AllocatorsDocket = 8005,
        WMS_InvoiceSummary = 8006,
        WMS_BulkPickSlip = 8007,
        WMS_BulkPickDespatchDocket = 8008,
        WMS_BulkPickDangerousGoods = 8009,
        WMS_StockOrderReceiptLabel = 8010,
        WMS_StockOrderReceiptDocket = 8011,
        WMS_PalletDespatchDocument = 8012,
        WMS_CustomerOrderDespatchLabel = 8013,
        WMS_CustomerOrderDGDeclaration = 8014,
        WMS_BinLocationLabel = 8015,
        WMS_StockLabel = 8016,
        WMS_StockOrderEmail = 8017,
        WMS_CustomerOrderPickLabel = 8018,

        // From VALLATRO in 2015
        Fin_BankReconciliation = 9000,
        Fin_DebtorManualInvoice = 9100,
        ThirdPartyInvoice = 9101,
        InvoiceStateSummary = 9102,
        Fin_DebtorManualCreditNote = 9103,
        Fin_DebtorManualQuote = 9104,
        /// <summary>Debtor Invoice based on Sales Order</summary>
        Fin_DebtorSalesOrderInvoice = 9105,
        /// <summary>Debtor Credit Note based on Sales Order</summary>
        Fin_DebtorSalesOrderCreditNote = 9106,
        Fin_DebtorStatement = 9107,
        Fin_ConsignChildCustSummary = 9108,
        Fin_GeneralJournal = 9109,
        Fin_GeneralJournalDistribution = 9110,
        Fin_CreditorPayment_Remittance = 9111,
        Fin_CreditorPayment_Voucher = 9112,
        Fin_Payout = 9113,

        // Finance - VAT
        InputVATReport = 15000,
        OutputVATReport = 15001,
        InventoryVATReport = 15002,
        // Names the callers use for the members above.
        ManifestLoadPlanLineHaul = Manifest_LoadPlan_LineHaul, Driver_Manifest = DriverManifest,
        ConsignmentLabel = Consignment_Label, TMSInvoiceSummary = TMS_InvoiceSummary,
        WMSInvoice = WMS_Invoice, TMSCreditNote = TMS_CreditNote, WMSCreditNote = WMS_CreditNote
    }
    //---END LAGACY ---------------------------------------------------------------------------------------
}
