/*
 * Holds a principal's warehouse settings, tied to a customer both by CustomerID and by a full
 * cls_Debtor object.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for principal.
    /// </summary>
    public class cls_WMS_Principal
    {
        public long ID { get; set; }
        /// <summary>
        /// Customer and CustomerID are separate properties, so setting one does not update the
        /// other.
        /// </summary>
        public cls_Debtor Customer { get; set; } = new cls_Debtor();
        public long CustomerID { get; set; }
        public YesNoType AllowPickSlipWithoutStock { get; set; }
        public long DespatchLabelMELNEREXFormID { get; set; }
        public int CycleCountLength { get; set; }
        /// <summary>
        /// Starts empty, not null.
        /// </summary>
        public List<cls_WMS_PrincipalProdFieldDefault> ProductDefaultValues { get; set; } = new List<cls_WMS_PrincipalProdFieldDefault>();
    }
}
