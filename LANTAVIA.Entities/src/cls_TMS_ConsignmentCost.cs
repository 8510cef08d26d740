/*
 * Holds a consignment's cost components as doubles, with override flags for onforward and
 * preforward costs plus quote and onforwarder links. CalculateTotalCost sums the components into
 * TotalCost, and Clone gives a memberwise copy.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ConsignmentCost : ICloneable
    {
        public long ID { get; set; }
        public long ConsignmentID { get; set; }
        public double OnforwardCost { get; set; }
        public YesNoType OverrideOnforwardCost { get; set; }
        public double PreForwardCost { get; set; }
        public YesNoType OverridePreforwardCost { get; set; }
        public double ShippingCost { get; set; }
        public double SubContractorCost { get; set; }
        public double LinehaulCost { get; set; }
        public double LocalCost { get; set; }
        public double ExtraCost { get; set; }
        public double TotalCost { get; set; }
        public long QuoteID { get; set; }
        public long Forwarding_OnforwarderID { get; set; }
        public string Forwarding_OnforwardingReference { get; set; } = "";

        /// <summary>
        /// Adds the seven components in decimal, writes the sum back to TotalCost as a double and
        /// returns the decimal, overwriting any TotalCost set before; e.g. 10.1 and 20.2 with the
        /// rest zero give 30.3. A NaN or a component beyond the decimal range makes its cast throw
        /// OverflowException.
        /// </summary>
        public decimal CalculateTotalCost()
        {
            var sum = default(decimal);
            sum += (decimal)this.OnforwardCost;
            sum += (decimal)this.PreForwardCost;
            sum += (decimal)this.ShippingCost;
            sum += (decimal)this.LinehaulCost;
            sum += (decimal)this.LocalCost;
            sum += (decimal)this.ExtraCost;
            sum += (decimal)this.SubContractorCost;

            this.TotalCost = (double)sum;

            return sum;
        }

        public object Clone()
        {
            // MemberwiseClone copies every member; the only reference member is an immutable
            // string, so the copy and the original share nothing that can change.
            return this.MemberwiseClone();
        }
    }
}
