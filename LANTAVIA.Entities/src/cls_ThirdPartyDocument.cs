/*
 * Holds a document received from a third party: header dates, numbers and notes, bill-to and
 * destination parties each with an address ID and an embedded address object, its lines, and
 * discount, subtotal, tax and total amounts.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [ThirdPartyDocument] table.
    /// </summary>
    public class cls_ThirdPartyDocument
    {
        public long ID { get; set; }
        public string BillToAccount { get; set; } = "";
        public YesNoType CreatePDF { get; set; }
        public string Currency { get; set; } = "";
        public DateTime DateCreated { get; set; }
        public decimal DiscountPercent { get; set; }
        public decimal DiscountTotal { get; set; }
        public long DocumentStorageCatID { get; set; }
        public string DueDateText { get; set; } = "";
        public string HeaderNote { get; set; } = "";
        public string FooterNote { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public long LinkedToDocReference { get; set; }
        public long OurDebtorID { get; set; }
        public long OurDocReferenceID { get; set; }
        /// <summary>
        /// An int, unlike the long OurDocReferenceID beside it.
        /// </summary>
        public int OurDocReferenceType { get; set; }
        public decimal SubTotal { get; set; }
        public DateTime InvoiceDate { get; set; }
        public string InvoiceNumber { get; set; } = "";
        public string OrderNumber { get; set; } = "";
        public string Warehouse { get; set; } = "";
        public long BillToAddressID { get; set; }
        public string BillToName { get; set; } = "";
        /// <summary>
        /// Starts as a new, empty cls_Address, so it is not null unless replaced; BillToAddressID
        /// is a separate field and is not kept in step with it here.
        /// </summary>
        public cls_Address BillToAddress { get; set; } = new cls_Address();
        public string BillToContactName { get; set; } = "";
        public string BillToTelephoneNo { get; set; } = "";
        public long DestinationAddressID { get; set; }
        public string DestinationName { get; set; } = "";
        /// <summary>
        /// Same pattern as BillToAddress: an empty object by default, independent of
        /// DestinationAddressID.
        /// </summary>
        public cls_Address DestinationAddress { get; set; } = new cls_Address();
        public List<cls_ThirdPartyDocumentLine> ThirdPartyDocumentLines { get; set; } = new List<cls_ThirdPartyDocumentLine>();
        public string Carrier { get; set; } = "";
        public string SalesRep { get; set; } = "";
        public string PaymentTerms { get; set; } = "";
        public decimal TaxTotal { get; set; }
        /// <summary>
        /// Nothing here computes TotalAmount from SubTotal, TaxTotal or the lines; each total is
        /// stored as set.
        /// </summary>
        public decimal TotalAmount { get; set; }
        public YesNoType Active { get; set; }
    }
}
