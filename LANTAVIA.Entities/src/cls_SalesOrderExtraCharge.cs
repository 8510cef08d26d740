/*
 * Holds one extra charge on a sales order: its code and description, tax, total and discount
 * amounts as doubles, and the IDs of the charge and its tax.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for sales order extra charge.
    /// </summary>
    public class cls_SalesOrderExtraCharge
    {
        public string _ChargeCode { get; set; } = "";
        public string _ChargeDesc { get; set; } = "";
        public double Tax { get; set; }
        public double ChargeTotal { get; set; }
        public double DiscAmount { get; set; }
        public long ChargeID { get; set; }
        public long ChargeTaxID { get; set; }
    }
}
