/*
 * Holds one FCM invoice header with date, currency and decimal totals; _InvoiceID is the only
 * field name it shares with cls_FCM_Detail.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_FCM_Header
    {
        public DateTime InvoiceDate { get; set; }
        public decimal TotalNetAmount { get; set; }
        public decimal TotalTaxAmount { get; set; }
        public decimal TotalGrossAmount { get; set; }

        public long _InvoiceID { get; set; }
        public string InvoiceNo { get; set; } = "";
        public string Currency { get; set; } = "";

    }
}
