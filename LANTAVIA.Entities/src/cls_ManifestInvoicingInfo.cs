/*
 * Holds the manifest fields used for subcontractor invoicing.
 */
using System;
using System.ComponentModel.DataAnnotations;
using LANTAVIA.Entities;

namespace LANTAVIA.Entities
{
    public class cls_ManifestInvoicingInfo
    {
        public long ID { get; set; }
        public string ManifestNumber { get; set; } = "";
        public DateTime DateEntered { get; set; }
        public long FromDepotID { get; set; }
        public long SubcontractorID { get; set; }
        public string SubcontractorRegNo { get; set; } = "";
        public double SubcontractorCost { get; set; }
        public string SubcontractorInvoiceRef { get; set; } = "";

        /// <summary>
        /// Decimal, while SubcontractorCost is double, so arithmetic combining them needs an
        /// explicit cast, e.g. (decimal)SubcontractorCost * SubcontractorAdminFeePercentage.
        /// </summary>
        public decimal SubcontractorAdminFeePercentage { get; set; } = 0;

    }
}
