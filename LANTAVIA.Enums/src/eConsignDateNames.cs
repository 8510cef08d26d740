/// <summary>
/// Four date names numbered 0–3; ConsignmentDate, at 0, is the default.
/// </summary>
public enum eConsignDateNames
{
    ConsignmentDate = 0,
    PickUpDate = 1,
    DeliveredDate = 2,
    PODDate = 3,
}
