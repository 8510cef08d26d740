/*
 * Holds one invoice line with its sub-lines, linked to its header through InvoiceHeaderID, with
 * free Text, Num, Date and Flag fields like those on the header.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Invoice line (FMS_InvoiceLines table) with its sub-lines.
    /// </summary>
    public class cls_FMS_InvoiceLines
    {
        public long ID { get; set; }
        /// <summary>
        /// Amount and Qty are both double, and nothing here works out Amount from Qty or checks one
        /// against the other.
        /// </summary>
        public double Amount { get; set; }
        public DateTime DateField1 { get; set; }
        public DateTime DateField2 { get; set; }
        public YesNoType FlagField1 { get; set; }
        public YesNoType FlagField2 { get; set; }
        public YesNoType FlagField3 { get; set; }
        public long InvoiceHeaderID { get; set; }
        /// <summary>
        /// Starts as an empty array rather than null, and each sub-line refers back through its
        /// InvoiceLineID.
        /// </summary>
        public cls_FMS_InvoiceSublines[] InvoiceSublines { get; set; } = Array.Empty<cls_FMS_InvoiceSublines>();
        public long LineID { get; set; }
        public string Notes { get; set; } = "";
        /// <summary>
        /// A whole number, unlike the other NumFields: TMS invoices keep the consignment ID here and
        /// clsTMSInvoicePrint_Detail passes it straight to clsConsignment.GetConsignment(Long, ...).
        /// </summary>
        public long NumField1 { get; set; }
        /// <summary>
        /// The remaining NumFields stay double, so only NumField1 differs in type from
        /// cls_FMS_PreInvoiceLines; a double copied into it needs an explicit cast, which drops any
        /// fraction.
        /// </summary>
        public double NumField10 { get; set; }
        public double NumField2 { get; set; }
        public double NumField3 { get; set; }
        public double NumField4 { get; set; }
        public double NumField5 { get; set; }
        public double NumField6 { get; set; }
        public double NumField7 { get; set; }
        public double NumField8 { get; set; }
        public double NumField9 { get; set; }
        public double Qty { get; set; }
        public string TextField1 { get; set; } = "";
        public string TextField10 { get; set; } = "";
        public string TextField11 { get; set; } = "";
        public string TextField12 { get; set; } = "";
        public string TextField13 { get; set; } = "";
        public string TextField14 { get; set; } = "";
        public string TextField15 { get; set; } = "";
        public string TextField2 { get; set; } = "";
        public string TextField3 { get; set; } = "";
        public string TextField4 { get; set; } = "";
        public string TextField5 { get; set; } = "";
        public string TextField6 { get; set; } = "";
        public string TextField7 { get; set; } = "";
        public string TextField8 { get; set; } = "";
        public string TextField9 { get; set; } = "";
    }
}
