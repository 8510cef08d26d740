/*
 * Holds one prepared sub-line, linked to its line through PreInvoiceLineID, with seven numeric and
 * five text free fields.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Sub-line of an invoice line being prepared; copied into cls_FMS_InvoiceSublines when the invoice is written.
    /// </summary>
    public class cls_FMS_PreInvoiceSublines
    {
        public long ID { get; set; }
        public long DocumentLineID { get; set; }
        public long LineID { get; set; }
        public double NumField1 { get; set; }
        public double NumField2 { get; set; }
        public double NumField3 { get; set; }
        public double NumField4 { get; set; }
        public double NumField5 { get; set; }
        public double NumField6 { get; set; }
        public double NumField7 { get; set; }
        /// <summary>
        /// cls_FMS_InvoiceSublines links through InvoiceLineID instead and has no field for this
        /// one, so that link has to be set separately when the sub-line is copied.
        /// </summary>
        public long PreInvoiceLineID { get; set; }
        public string TextField1 { get; set; } = "";
        public string TextField2 { get; set; } = "";
        public string TextField3 { get; set; } = "";
        public string TextField4 { get; set; } = "";
        public string TextField5 { get; set; } = "";
    }
}
