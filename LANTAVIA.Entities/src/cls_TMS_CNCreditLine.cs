/*
 * Data row for one line of a consignment credit, linked by CNCreditID, with a debit-line flag,
 * charge type, depot, quantity, rate, line total, tax, notes and a GL account id.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_TMS_CNCreditLine
    {
        public Int64 ID { get; set; }
        public Int64 CNCreditID { get; set; }
        public YesNoType DebitLine { get; set; }
        public Int64 ConsignmentID { get; set; }
        public Int64 ChargeTypeID { get; set; }
        public Int64 DepotID { get; set; }
        /// <summary>
        /// Quantity, rate, total and tax are double, unlike the decimal totals on the credit
        /// header.
        /// </summary>
        public double ChargeQuantity { get; set; }
        public double ChargeRate { get; set; }
        public double LineTotal { get; set; }
        public double Tax { get; set; }
        public String Notes { get; set; } = "";
        public Int64 _GLAccountID { get; set; }
    }
}
