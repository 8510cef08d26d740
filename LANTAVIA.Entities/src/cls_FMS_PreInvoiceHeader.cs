/*
 * Holds an invoice while it is prepared, with its prepared lines and a list of document IDs in
 * _DocumentID; it has only some of the invoice header's fields and no ID of its own.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Invoice being prepared before it is written to FMS_InvoiceHeader.
    /// </summary>
    public class cls_FMS_PreInvoiceHeader
    {
        public YesNoType ConsolidateInv { get; set; }
        public long CustAddrID { get; set; }
        public string CustCode { get; set; } = "";
        public string CustContact { get; set; } = "";
        public long CustID { get; set; }
        public string CustName { get; set; } = "";
        public DateTime DateField1 { get; set; }
        public DateTime DateField2 { get; set; }
        public cls_FMS_PreInvoiceLines[] InvoiceLines { get; set; } = Array.Empty<cls_FMS_PreInvoiceLines>();
        public long LanguageID { get; set; }
        public string Notes { get; set; } = "";
        public double NumField1 { get; set; }
        public double NumField10 { get; set; }
        public double NumField2 { get; set; }
        public double NumField3 { get; set; }
        public double NumField4 { get; set; }
        public double NumField5 { get; set; }
        public double NumField6 { get; set; }
        public double NumField7 { get; set; }
        public double NumField8 { get; set; }
        public double NumField9 { get; set; }
        /// <summary>
        /// SubTotal is decimal but TotalAmount, TotalExtras and TotalTax are double, whereas
        /// cls_FMS_InvoiceHeader types all four as decimal, so moving them across needs explicit
        /// conversions.
        /// </summary>
        public decimal SubTotal { get; set; }
        /// <summary>
        /// Only TextField1 and TextField5 exist here, so this object holds no value for the
        /// header's other text fields.
        /// </summary>
        public string TextField1 { get; set; } = "";
        public string TextField5 { get; set; } = "";
        public double TotalAmount { get; set; }
        public double TotalExtras { get; set; }
        public double TotalTax { get; set; }
        public long Type_InvCred { get; set; }
        public long[] _DocumentID { get; set; } = Array.Empty<long>();
    }
}
