/*
 * Describes one scale: code, model, serial, weight range, test interval, last and next test dates,
 * an optional image, active state and audit dates.
 */
using LANTAVIA.Enums;
using System.Drawing;

namespace LANTAVIA.Entities
{
    public class cls_QA_Scale
    {
        public long ID { get; set; }
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        public string Model { get; set; } = "";
        public string Serial { get; set; } = "";
        /// <summary>
        /// WeightRangeMin and WeightRangeMax are doubles, so the range can have fractional bounds.
        /// </summary>
        public double WeightRangeMin { get; set; }
        public double WeightRangeMax { get; set; }
        public int Interval { get; set; }
        public long IntervalID { get; set; }
        public DateTime LastTestDate { get; set; }
        public DateTime NextTestDue { get; set; }
        public Image? ScaleImage { get; set; }
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public DateTime DateCreated { get; set; }
        public DateTime LastUpdated { get; set; }

        // Helper fields:
        public bool _ImageHasChanged { get; set; }
        public Image? _ScaleImage { get; set; }
    }
}
