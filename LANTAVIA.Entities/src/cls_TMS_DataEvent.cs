/*
 * One driver and fleet event with start and end times, places and odometers; PreTripAnswers and
 * its AnswerLines list are created up front, so neither is null on a new instance.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_DataEvent
{
    public long DriverID { get; set; }
    public long FleetID { get; set; }
    public string StartLocation { get; set; } = "";
    public DateTime StartTime { get; set; }
    public string FinishLocation { get; set; } = "";
    public DateTime EndTime { get; set; }
    public eDataEventType EventType { get; set; }
    public long TripPlanID { get; set; }
    public cls_TMS_DataEventAnswer PreTripAnswers { get; set; } = new();
    public long StartOdometer { get; set; }
    public long EndOdometer { get; set; }
}
