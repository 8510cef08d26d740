/*
 * Holds one line of a service charge, with a charge type, quantity and unit, rate, tax, line total
 * and notes.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for service charge line.
    /// </summary>
    public class cls_WMS_ServiceChargeLine
    {
        public long ID { get; set; }
        public string Notes { get; set; } = "";
        public string _UOMCode { get; set; } = "";
        public string _ChargeTypeDesc { get; set; } = "";
        public long ProductGroupID { get; set; }
        public double LineTotal { get; set; }
        public double Tax { get; set; }
        public long UOMID { get; set; }
        public double ChargeQuantity { get; set; }
        /// <summary>
        /// ChargeRate is decimal while ChargeQuantity, LineTotal and Tax are double, so rate times
        /// quantity needs a cast, for example (double)ChargeRate * ChargeQuantity.
        /// </summary>
        public decimal ChargeRate { get; set; }
        public long ChargeTypeID { get; set; }
        public long TaxID { get; set; }
    }
}
