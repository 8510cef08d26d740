/*
 * Describes one extra charge on a consignment: charge, priority, quantity, fixed amount, rate, tax
 * and total, with override, GL account, auto-population details and an optional consignment
 * container link. Underscore-prefixed members hold pricing working values such as the calculated
 * quantity, a fail message and a price message builder.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ConsignmentExtraCharges
    {
        public long ID { get; set; }
        public long ConsignmentID { get; set; }
        public long ChargeID { get; set; }
        public int Priority { get; set; }
        public string Description { get; set; } = "";
        public double Quantity { get; set; }
        public double FixedAmount { get; set; }
        public double Rate { get; set; }
        public long TaxID { get; set; }
        public double TaxAmount { get; set; }
        public double Total { get; set; }
        public string Comment { get; set; } = "";
        public YesNoType Override { get; set; }
        public long GLAccountID { get; set; }
        public YesNoType AutoPopulated { get; set; }
        public int AutoPopulatedByContext { get; set; }
        public long AutoPopulatedLinkID { get; set; }
        public long ConsignmentContainerID { get; set; }

        public YesNoType _ApplyFuelLevy { get; set; }
        public YesNoType _PricedOK { get; set; }
        public YesNoType _UseCostCentreFlag { get; set; }

        public string _ChargeCode { get; set; } = "";
        public bool _ChargeRequired { get; set; }
        public decimal _CalcQuantity { get; set; }
        public string _PricingFailMsg { get; set; } = string.Empty;
        public double _MinimumValueAmountApplied { get; set; }
        public System.Text.StringBuilder _PriceMessage { get; set; } = new System.Text.StringBuilder();

        /// <summary>
        /// MemberwiseClone is shallow, so the clone and the original share one _PriceMessage
        /// StringBuilder and text appended through either shows in both. This returns the concrete
        /// type and the class does not implement ICloneable, unlike the other Clone methods here.
        /// </summary>
        public cls_TMS_ConsignmentExtraCharges Clone()
        {
            return (cls_TMS_ConsignmentExtraCharges)this.MemberwiseClone();
        }
    }
}
