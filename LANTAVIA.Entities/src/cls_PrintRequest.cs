/*
 * One request to print a document, identified by DocumentType and DocumentID, to a printer or
 * printer area, with a number of copies and a range of items.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [PrintRequest] table.
    /// </summary>
    public class cls_PrintRequest
    {
        public long ID { get; set; }
        public EnumPrintRequestDocumentType DocumentType { get; set; }
        public long DocumentID { get; set; }
        public long PrinterAreaID { get; set; }
        public long UserID { get; set; }
        public DateTime RequestDate { get; set; }
        public long PrinterID { get; set; }
        public int Copies { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUpdatedBy { get; set; }
        public long DocumentLineID { get; set; }
        /// <summary>
        /// FromItemNo and ToItemNo both default to 0, and this class does not check that From is at
        /// most To.
        /// </summary>
        public int FromItemNo { get; set; }
        public int ToItemNo { get; set; }
    }
}
