/*
 * Describes a tyre type: manufacturer, ply, new and renewed tread depths, cost, pressure, retread
 * and rotation figures, proposed kilometres, size and pattern strings, and an active flag.
 */
using System;
using System.ComponentModel.DataAnnotations;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_TMS_TyreType
    {
        #region property declarations

        public long ID { get; set; }
        public long ManufacturerID { get; set; }
        public int Ply { get; set; }
        /// <summary>
        /// Tread depths are ints with no unit given here.
        /// </summary>
        public int TreadDepthNew { get; set; }
        public int TreadDepthRenew { get; set; }
        public double Cost { get; set; }
        public int RecPressure { get; set; }
        public int RecNumRetreads { get; set; }
        public int RotationInterval { get; set; }
        public int ProposedCaseKMs { get; set; }
        public int ProposedNewKMs { get; set; }
        public int ProposedRetreadKMs { get; set; }
        public DateTime LastUpdated { get; set; }
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        /// <summary>
        /// Size, width, rim, load and pattern are free strings, so nothing checks their format.
        /// </summary>
        public string TyreSize { get; set; } = "";
        public string Width { get; set; } = "";
        public string RimSize { get; set; } = "";
        public string Specifications { get; set; } = "";
        public string MaxLoad { get; set; } = "";
        public string TreadPattern { get; set; } = "";
        /// <summary>
        /// Defaults to Yes, unlike YesNoType members elsewhere that start at the enum's zero value.
        /// </summary>
        public LANTAVIA.Enums.YesNoType Active { get; set; } = YesNoType.Yes;

        public string _ManufacturerCode { get; set; } = "";
        public string _ManufacturerDescription { get; set; } = "";

        #endregion
    }
}
