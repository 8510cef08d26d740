/// <summary>
/// Runsheet document grouping; Depot is zero and so the default.
/// </summary>
public enum eRunsheetDocType
{
    Depot = 0,
    SenderReceiver = 1,
    PickupDeliveryArea = 2        
}
