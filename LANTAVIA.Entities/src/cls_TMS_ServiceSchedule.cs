/*
 * A fleet item's recurring service schedule, with the first service point, day and kilometre
 * intervals, alert margins, the last and next service points, and its processes and lines.
 */
using LANTAVIA.Enums;
using System.Collections;

namespace LANTAVIA.Entities;

public class cls_TMS_ServiceSchedule
{
    public long ID { get; set; }
    public long TypeID { get; set; }
    public YesNoType Active { get; set; } = YesNoType.Yes;
    public long FleetID { get; set; }
    public DateTime FirstDate { get; set; }
    public int FirstIndOdometer { get; set; }
    public int FirstActKms { get; set; }
    public int IntervalDays { get; set; }
    public int IntervalKms { get; set; }
    public int AlertDays { get; set; }
    public int AlertKms { get; set; }
    public DateTime LastServiceDate { get; set; }
    public int LastServiceIndOdometer { get; set; }
    public int LastServiceActOdometer { get; set; }
    /// <summary>
    /// The next service values are stored, and nothing in this class computes them from the last
    /// values plus the intervals.
    /// </summary>
    public DateTime NextServiceDate { get; set; }
    public int NextServiceIndOdometer { get; set; }
    public int NextServiceActOdometer { get; set; }
    public string Notes { get; set; } = "";
    public DateTime LastUpdated { get; set; }
    public YesNoType ServiceDateFlag { get; set; }
    public YesNoType OdometerFlag { get; set; }
    /// <summary>
    /// Starts null, unlike cls_TMS_ServiceTemplate.Processes, which starts as an empty SortedList.
    /// </summary>
    public SortedList Processes { get; set; } = null;
    public cls_TMS_ServiceScheduleLine[] ServiceScheduleLines { get; set; }
}
