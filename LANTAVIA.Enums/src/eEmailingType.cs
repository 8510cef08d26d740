/// <summary>
/// Starts at 1; DefaultEmailingType is 7, not 0.
/// </summary>
public enum eEmailingType
{
    WebConsignment = 1,
    SupportEmail = 2,
    PURAuthorisationRequest = 3,
    MultiCompany = 4,
    PURNotificationRequest = 5,
    DepotNonDeliveryAlert = 6,
    DefaultEmailingType = 7,
    SMSFailureEmail = 8,
    // Members the callers use that the list above did not hold.
    Outsource = 9, SMS = 10
}
