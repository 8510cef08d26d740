/// <summary>
/// Trip plan activity kinds one to six: shift start and end, jobs, breaks, pickups and deliveries.
/// </summary>
public enum enumTripPlanActivityType
{
    ShiftStart      = 1,
    ShiftEnd        = 2,
    Job             = 3,
    Break           = 4,
    JobPickup       = 5,
    JobDelivery     = 6
}
