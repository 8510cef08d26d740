/*
 * Data row for one line of a consignment credit, linked by ConsignmentCreditID, with charge type,
 * product group, quantity, rate, unit of measure, tax id, line total, tax, charge zone and a
 * debit-line flag.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ConsignmentCreditLine
    {
        public Int64 ID { get; set; }
        public Int64 ChargeTypeID { get; set; }
        public Int64 ProductGroupID { get; set; }
        /// <summary>
        /// Quantity is a whole Int64 here, so fractional quantities cannot be held, while rate and
        /// totals are double.
        /// </summary>
        public Int64 ChargeQuantity { get; set; }
        public double ChargeRate { get; set; }
        public Int64 UOMID { get; set; }
        public String _UOMCode { get; set; } = "";
        public Int64 TaxID { get; set; }
        public double LineTotal { get; set; }
        public double Tax { get; set; }
        public Int64 ConsignmentCreditID { get; set; }
        public Int64 ChargeZoneID { get; set; }
        public String _ChargeTypeDesc { get; set; } = "";
        public YesNoType DebitLine { get; set; }
        public Int64 ConsignmentID { get; set; }
    }
}
