/*
 * Holds one entry of a pre-delivery confirmation: the referenced record by table and type ID,
 * notes and a second note string, a result ID and enum, a document type enum, a confirmed delivery
 * date, an attempt number, creation stamps, and a consignment number and ID.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TMS_PreDeliveryConfirmationLine] table.
    /// </summary>
    public class cls_TMS_PreDeliveryConfirmationLine
    {
        public long ID { get; set; }
        public long PreDeliveryConfirmationID { get; set; }
        public long ReferenceTableID { get; set; }
        public long ReferenceTableTypeID { get; set; }
        public string Notes { get; set; } = "";
        public string _OriginalNotes { get; set; } = "";
        public bool _RemoveFromManifest { get; set; }
        public enumResult _eResult { get; set; }
        public long ConfirmResultID { get; set; }
        public enumDocumentType _eDocumentType { get; set; }
        public DateTime ConfirmedDeliveryDate { get; set; }
        public string _ConsignmentNumber { get; set; } = "";
        public long _ConsignmentID { get; set; }
        public int AttemptNumber { get; set; }
        public DateTime DateCreated { get; set; }
        public long CreatedByID { get; set; }
    }
}
