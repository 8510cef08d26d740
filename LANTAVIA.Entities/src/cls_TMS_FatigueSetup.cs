/*
 * Holds the global fatigue settings, including the bounds of night work and night rest as DateTime
 * values.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_FatigueSetup
{
    public long ID { get; set; }
        
    public int LongHoursBaseFigure { get; set; }
        
    public DateTime LastUpdated { get; set; }
        
    public long LastUserID { get; set; }
        
    public decimal TimeBeforeRest { get; set; }
        
    /// <summary>
    /// Each default takes today's date from DateTime.Now at construction, with a fixed hour (12, 6,
    /// 20 and 8 in order) and zero minutes and seconds. Only the time of day therefore carries the
    /// setting, and Kind is Unspecified.
    /// </summary>
    public DateTime StartNightWorkHour { get; set; } = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 12, 0, 0);
        
    public DateTime FinishNightWorkHour { get; set; } = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 6, 0, 0);
        
    public DateTime StartNightRestHour { get; set; } = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 20, 0, 0);
        
    public DateTime FinishNightRestHour { get; set; } = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 8, 0, 0);
}
