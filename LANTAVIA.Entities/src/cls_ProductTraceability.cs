/*
 * Bundles the batch or serial, use-by date and manufacture date flags for a product, along with
 * when it is traceable, and offers a copy method.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_ProductTraceability
    {
        public Boolean BatchSerialRequired { get; set; }
        public Boolean BatchSerialEnterable { get; set; }
        public Boolean IsSerialised { get; set; }

        public Boolean UseByDateRequired { get; set; }
        public Boolean UseByDateEnterable { get; set; }
        public Boolean ManufactureDateRequired { get; set; }
        public Boolean ManufactureDateEnterable { get; set; }

        public bool IsTraceable { get; set; }

        public bool IsSpecialTraceable { get; set; }

        public eTraceableWhen TraceableDuring { get; set; }

        public Boolean IsSerialisedDuring { get; set; }

        /// <summary>
        /// MemberwiseClone copies every field in one step. Afterwards the copy's bool flags can
        /// change without affecting this instance. The cast is needed because MemberwiseClone
        /// returns object.
        /// </summary>
        public cls_ProductTraceability Clone()
        {
            return (cls_ProductTraceability)this.MemberwiseClone();
        }
    }
}
