/*
 * Plain data holder for one extra charge of a customer order, with no logic. ChargeQuantity,
 * ChargeRate, ChargeTotal, Tax and TaxRate are double, and none of them is computed from the
 * others here. ChargeTotal therefore holds whatever was stored, even if it differs from quantity
 * times rate.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Extra charge on a customer order (CustomerOrderExtraCharges table).
    /// </summary>
    public class cls_CustomerOrderExtraCharges
    {
        public long ID { get; set; }
        public YesNoType AutoPopulated { get; set; }
        public long AutoPopulatedByContext { get; set; }
        public long AutoPopulatedLinkID { get; set; }
        public long ChargeID { get; set; }
        public long ChargePriority { get; set; }
        public double ChargeQuantity { get; set; }
        public double ChargeRate { get; set; }
        public long ChargeTaxID { get; set; }
        public double ChargeTotal { get; set; }
        public long ChargeUOMID { get; set; }
        public string Comment { get; set; } = "";
        public long CustomerOrderID { get; set; }
        public string Description { get; set; } = "";
        public YesNoType ManualOverride { get; set; }
        public long ProductGroupID { get; set; }
        public double Tax { get; set; }
        public double TaxRate { get; set; }
        public string _ChargeCode { get; set; } = "";
        public string _ChargeDesc { get; set; } = "";
        public int _PricingCodeEnumValue { get; set; }
        public long _PricingCodeID { get; set; }
        /// <summary>
        /// _ServiceCodeTypeEnum is a double, although it sits beside an int enum value and a long
        /// ID, so it is handled as a floating-point number.
        /// </summary>
        public double _ServiceCodeTypeEnum { get; set; }
        public long _ServiceCodeTypeID { get; set; }
    }
}
