/// <summary>
/// Four calculation methods numbered 1–4; the default 0 is not one of them.
/// </summary>
public enum eFuelDeliveryCalcMethod
{
    Ticket = 1,
    Meter_Litre = 2,
    Meter_KGs = 3,
    Ticket_Returns = 4,
}
