/*
 * Data record linking an invoice document file, by folder name and filename, to a consignment with
 * a reference; all strings start empty.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_ConsignmentInvoiceDocument
    {
        public Int64 ID { get; set; }
        public Int64 ConsignmentID { get; set; }
        public String Reference { get; set; } = "";
        public String Filename { get; set; } = "";
        public String FolderName { get; set; } = "";
    }
}
