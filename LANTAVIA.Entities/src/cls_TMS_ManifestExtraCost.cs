/*
 * Holds one extra charge on a manifest: charge and unit IDs, quantity, rate, total, override flag
 * and description, plus codes and pricing fields.
 */
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using LANTAVIA.Enums;
using LANTAVIA.Entities;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ManifestExtraCost
    {
        public long ID { get; set; }
        public long ManifestID { get; set; }
        public long ChargeID { get; set; }
        public long UOMID { get; set; }
        public double Quantity { get; set; }
        public double Rate { get; set; }
        /// <summary>
        /// Stored, not derived: a quantity of 2 at rate 50 gives Total 100 only if the caller sets
        /// it.
        /// </summary>
        public double Total { get; set; }
        public YesNoType Override { get; set; }

        public string Description { get; set; } = "";

        public string _ChargeCode { get; set; } = "";
        public string _UOMCode { get; set; } = "";
        public long _PricingCodeID { get; set; }
        public YesNoType _ApplyFuelLevy { get; set; }
    }
}
