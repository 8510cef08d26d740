/*
 * Holds one leg of a manual trip plan, linked by ManualTripPlanID, with its locations, distance,
 * travel and activity times, and start, arrive and end stamps. _LineTime has no setter and is
 * computed on each read as TravelTime plus ActivityTime, so 1.5 and 0.25 give 1.75.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_ManualTripPlanLine : ICloneable
{
    public long ID { get; set; }
        
    public long ManualTripPlanID { get; set; }
        
    public long ActivityID { get; set; }
        
    public string LocationStart { get; set; } = "";
        
    public string LocationEnd { get; set; } = "";
        
    public decimal Km { get; set; }
        
    public decimal TravelTime { get; set; }
        
    public decimal ActivityTime { get; set; }
        
    public DateTime StartTime { get; set; }
        
    public DateTime ArriveTime { get; set; }
        
    public DateTime EndTime { get; set; }
        
    public string Notes { get; set; } = "";
        
    public long ConsignmentID { get; set; }
        
    public long Position { get; set; }
        
    public long TotalItems { get; set; }
        
    public string DebtorName { get; set; } = "";
        
    public string CommodityCode { get; set; } = "";

    //Extended Fields
    public decimal _LineTime => TravelTime + ActivityTime;

    public string _ActivityDescription { get; set; } = "";

    public string _ConsignmentNumber { get; set; } = "";

    public DateTime _TimedJobTime { get; set; }

    /// <summary>
    /// Every member is a value type or a string, so this shallow copy is fully independent of its
    /// source.
    /// </summary>
    public object Clone()
    {
        return this.MemberwiseClone();
    }
}
