/*
 * Holds a service charge document for a customer, with number, date, warehouse, notes, totals and
 * its charge lines, plus status and invoice links.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for service charge.
    /// </summary>
    public class cls_WMS_ServiceCharge
    {
        public long ID { get; set; }
        /// <summary>
        /// Starts as a new cls_Debtor and is separate from DebtorID, so the two can disagree unless
        /// a caller sets both.
        /// </summary>
        public cls_Debtor Customer { get; set; } = new cls_Debtor();
        public double ChargeTotal { get; set; }
        public double Tax { get; set; }
        /// <summary>
        /// SubTotal is decimal while ChargeTotal and Tax are double, so C# needs an explicit
        /// conversion to combine them.
        /// </summary>
        public decimal SubTotal { get; set; }
        public string Notes { get; set; } = "";
        public string ServiceChargeNo { get; set; } = "";
        public string CustomerReference { get; set; } = "";
        public long WarehouseID { get; set; }
        public DateTime ChargeDate { get; set; }
        public int Generated { get; set; }
        /// <summary>
        /// An array starting as Array.Empty, unlike the List properties elsewhere, so adding a line
        /// means replacing the array.
        /// </summary>
        public cls_WMS_ServiceChargeLine[] ServiceChargeLines { get; set; } = Array.Empty<cls_WMS_ServiceChargeLine>();
        public long StatusID { get; set; }
        public long InvoiceID { get; set; }
        public long PrincipalID { get; set; }
        public long DebtorID { get; set; }
    }
}
