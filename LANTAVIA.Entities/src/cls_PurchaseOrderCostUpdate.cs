/*
 * Holds a cost update header with its number, creator, status and audit fields, together with its
 * extra charges and its per-line extra charge entries. Both lists start empty, so a new update can
 * be filled with Add without first assigning a list.
 */
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    public class cls_PurchaseOrderCostUpdate
    {
        public long ID { get; set; }
        public string UpdateNo { get; set; } = "";
        public long CreatedByID { get; set; }
        public DateTime DateEntered { get; set; }
        public long LastUserID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long StatusID { get; set; }
        public List<cls_PurchaseOrderCostUpdateExtraCharges> ExtraCharges { get; set; } = new List<cls_PurchaseOrderCostUpdateExtraCharges>();
        public List<cls_PurchaseOrderCostUpdateLineExtraCharge> LineExtraCharges { get; set; } = new List<cls_PurchaseOrderCostUpdateLineExtraCharge>();

    }
}
