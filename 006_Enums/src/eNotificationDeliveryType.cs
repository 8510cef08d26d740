/// <summary>
/// Starts at 1; 0 is not a delivery type.
/// </summary>
public enum eNotificationDeliveryType
{
    Folder = 1,
    Email = 2,
    SMS = 3,
    API = 4,
    FTP = 5,
    // Members the callers use that the list above did not hold.
    File = 6, LiveImaging = 7, LiveWebservices = 8, ATTACHMENTS = 9
}
