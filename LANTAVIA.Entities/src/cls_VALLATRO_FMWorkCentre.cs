/*
 * Holds one row linking a formula to a work centre, with minimum, maximum and default quantities,
 * active and default flags, and the related cls_MFG_WorkCentre object. Clone implements
 * ICloneable, so it returns object and callers must cast the result.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    //Fields of Formula Work Centre Line. Ref: LANTAVIA_VALLATRO_FMWorkCentre.
    public class cls_VALLATRO_FMWorkCentre : ICloneable
    {
        //Fields of Formula Work Centre Line. Ref: LANTAVIA_VALLATRO_FMWorkCentre
        public long ID { get; set; } = 0;
        public long FormulaID { get; set; } = 0;
        public long WorkCentreID { get; set; } = 0;
        public double MinQuantity { get; set; } = 0;
        public double MaxQuantity { get; set; } = 0;
        public double DefaultQuantity { get; set; } = 0;
        public DateTime Lastupdated { get; set; } = DateTime.MinValue;
        public long LastUserID { get; set; } = 0;
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public YesNoType IsDefault { get; set; } = YesNoType.No;
        public long CapacityUOMID { get; set; } = 0;

        //Properties   
        public cls_MFG_WorkCentre _WorkCentre { get; set; } = new cls_MFG_WorkCentre();
        public string _FormulaCode { get; set; } = "";

        public object Clone()
        {
            cls_VALLATRO_FMWorkCentre NewClass = (cls_VALLATRO_FMWorkCentre)MemberwiseClone();
            // MemberwiseClone shared the _WorkCentre reference, so this line replaces it with the
            // object that _WorkCentre.Clone returns. If _WorkCentre has been set to null, this
            // line throws NullReferenceException.
            NewClass._WorkCentre = _WorkCentre.Clone();
            return NewClass;
        }
    }
}
