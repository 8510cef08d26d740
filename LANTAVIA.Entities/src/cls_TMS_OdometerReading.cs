/*
 * One dated odometer reading for a fleet item with indicated and actual kilometres, a type, a
 * YesNoType Confirmed flag, and a ReferenceID plus a companion string.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_TMS_OdometerReading
{
    public long ID { get; set; }
    public long FleetID { get; set; }
    public DateTime ReadDate { get; set; }
    public int IndicatedOdomKms { get; set; }
    public int ActualOdomKms { get; set; }
    public long TypeID { get; set; }
    public DateTime DateEntered { get; set; }
    public YesNoType Confirmed { get; set; }
    public long ReferenceID { get; set; }
    public string _ReferenceIDSQL { get; set; } = "";
}
