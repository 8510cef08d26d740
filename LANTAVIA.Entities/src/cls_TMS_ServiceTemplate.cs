/*
 * A service pattern for a vehicle make and model, with first-service offsets, intervals, alerts,
 * notes, processes and lines.
 */
using LANTAVIA.Enums;
using System.Collections;

namespace LANTAVIA.Entities;

public class cls_TMS_ServiceTemplate
{
    public long ID { get; set; }
    public long TypeID { get; set; }
    public string Name { get; set; } = "";
    public YesNoType Scheduled { get; set; } = YesNoType.Yes;
    public long MakeID { get; set; }
    public long ModelID { get; set; }
    public int FirstDays { get; set; }
    public int FirstActKms { get; set; }
    public int IntervalDays { get; set; }
    public int IntervalKms { get; set; }
    public int AlertDays { get; set; }
    public int AlertKms { get; set; }
    public string Notes { get; set; } = "";
    public DateTime LastUpdated { get; set; }
    public YesNoType Active { get; set; } = YesNoType.Yes;
    /// <summary>
    /// Processes starts as an empty SortedList, so entries can be added at once, while
    /// ServiceTemplateLines still starts null.
    /// </summary>
    public SortedList Processes { get; set; } = new SortedList();
    public cls_TMS_ServiceTemplateLine[] ServiceTemplateLines { get; set; }
}
