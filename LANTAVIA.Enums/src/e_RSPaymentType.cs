/// <summary>
/// Code = 10 : JobInformation - LISTVISE Payment Type
/// </summary>
public enum e_RSPaymentType
{
    /// <summary>
    /// The values are stored, so keep them.
    /// </summary>
    KMTravelled         = 1,
    FlatRate            = 2,
    Both                = 3,
    None                = 4
}
