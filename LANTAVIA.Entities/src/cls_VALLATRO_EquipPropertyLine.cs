/*
 * Holds one value row of an equipment property set, ordered by LineNo, with both a numeric and a
 * text slot for a MasterPropertyID.
 */
namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_EquipPropertyLine
    {
        //Fields of Equipment Property Line. Ref: LANTAVIA_VALLATRO_EquipPropertyLine
        public long ID { get; set; } = 0;
        public long EquipPropertyID { get; set; } = 0;
        public long MasterPropertyID { get; set; } = 0;
        public int LineNo { get; set; } = 0;
        public double ValueNumber { get; set; } = 0;
        public string ValueText { get; set; } = "";
    }
}
