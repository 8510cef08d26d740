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
    // Names the callers use: a file in the set-up's folder, the imaging partner's FTP server and its
    // web service (the recipient the notification run makes for Folder, FTP and API deliveries).
    File = Folder, LiveImaging = FTP, LiveWebservices = API,
    // Members the callers use that the list above did not hold.
    ATTACHMENTS = 9
}
