/*
 * Holds one rule of a fatigue scheme, linked by FatigueSchemeID. A rule sets the time period it
 * covers, the maximum work and long hours, the minimum total rest and rest-block length, a
 * night-rest flag and a minimum count of consecutive days. The class stores these limits and
 * evaluates nothing itself.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_FatigueRule
{
    public long ID { get; set; }
        
    public string RuleNo { get; set; } = "";
        
    public double TimePeriod { get; set; }
        
    public double MaxWork { get; set; }
        
    public double MaxLongHours { get; set; }
        
    public double MinTotalRest { get; set; }
        
    public double MinRestBlockLength { get; set; }
        
    public int NightRestFlag { get; set; }
        
    public int MinConsecutiveDays { get; set; }
        
    public long EnteredByID { get; set; }
        
    public DateTime DateCreated { get; set; }
        
    public DateTime LastUpdated { get; set; }
        
    public long LastUserID { get; set; }
        
    public long FatigueSchemeID { get; set; }
        
    public decimal HoursBeforeFirst { get; set; }
}
