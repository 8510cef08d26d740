/*
 * Holds a purchase credit: the customer and supplier, receiver details and address, dates,
 * printing flags, links to a purchase order and carrier, and its money totals. Object members
 * start as new empty instances and strings start empty, so none of them is null at first.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for purchase credit.
    /// </summary>
    public class cls_PurchaseCredit
    {
        public long ID { get; set; }
        public long StatusID { get; set; }
        /// <summary>
        /// Charged uses its own enum, ePurchaseCreditCharged, rather than a bool or YesNoType.
        /// </summary>
        public ePurchaseCreditCharged Charged { get; set; }
        /// <summary>
        /// Customer and Supplier are both filled by default, even when a credit uses only one side.
        /// </summary>
        public cls_Debtor Customer { get; set; } = new cls_Debtor();
        public cls_Creditor Supplier { get; set; } = new cls_Creditor();
        public string ReceiverName { get; set; } = "";
        /// <summary>
        /// These three printed flags are plain bools, and each starts false.
        /// </summary>
        public bool RequestPrinted { get; set; }
        public string CreditNo { get; set; } = "";
        public DateTime CreditDate { get; set; }
        public string ReceiverContactName { get; set; } = "";
        public DateTime DeliverByDate { get; set; }
        public string Reference { get; set; } = "";
        public long EnteredByID { get; set; }
        public long RequestedByID { get; set; }
        public long ReasonID { get; set; }
        public string Notes { get; set; } = "";
        public long PurchaseOrderID { get; set; }
        public string Instructions { get; set; } = "";
        /// <summary>
        /// SubTotal is decimal while the other totals are double, so adding them together needs an
        /// explicit cast.
        /// </summary>
        public decimal SubTotal { get; set; }
        public double TotalExtraCharges { get; set; }
        public double Tax { get; set; }
        public double TotalAmount { get; set; }
        public long CarrierID { get; set; }
        public bool DespatchDocketPrinted { get; set; }
        public bool PickingSlipPrinted { get; set; }
        public DateTime DespatchDate { get; set; }
        public string ReceiverTelephoneNo { get; set; } = "";
        public string ConsignmentRef { get; set; } = "";
        public cls_Address ReceiverAddress { get; set; } = new cls_Address();
    }
}
