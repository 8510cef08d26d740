/*
 * Holds a purchase request header: request type, principal, warehouse, receiver details, required
 * date, status, an emergency flag with its reason, and entry, approval and update audit fields.
 * Its lines and receiver address are attached to it.
 */
using LANTAVIA;
using LANTAVIA.Enums;
using LANTAVIA.Interfaces;
using System;

namespace LANTAVIA.Entities
{
    public class cls_PurchaseRequest
    {
        public long ID { get; set; }
        public string RequestNo { get; set; } = "";
        public long RequestTypeID { get; set; }
        public long PrincipalID { get; set; }
        public long WarehouseID { get; set; }
        public string Reference { get; set; } = "";
        public int ReceiverManFlag { get; set; }
        public long ReceiverAddressID { get; set; }
        public string ReceiverName { get; set; } = "";
        public string ReceiverContact { get; set; } = "";
        public string ReceiverTelephone { get; set; } = "";
        public DateTime RequiredDate { get; set; }
        public int PrintedFlag { get; set; } = 0;
        public long StatusID { get; set; }
        public DateTime RequestDate { get; set; }
        public string RequestNotes { get; set; } = "";
        public YesNoType EmergencyFlag { get; set; } = YesNoType.No;
        public long EmergencyReasonID { get; set; }
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public long ApprovedByID { get; set; }
        public DateTime ApprovedDate { get; set; }
        public long LastUpdatedByID { get; set; }
        public DateTime LastUpdated { get; set; }
        /// <summary>
        /// Starts as the shared empty array from Array.Empty, so a new request has zero lines.
        /// Arrays have a fixed length, so adding a line means assigning a new array.
        /// </summary>
        public cls_PurchaseRequestLine[] PurchaseRequestLines { get; set; } = Array.Empty<cls_PurchaseRequestLine>();
        /// <summary>
        /// ReceiverAddress starts as a new cls_Address, so a new request holds an address object
        /// rather than null.
        /// </summary>
        public cls_Address ReceiverAddress { get; set; } = new cls_Address();
        public bool _IsSundry { get; set; } = false;
    }
}
