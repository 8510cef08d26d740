public enum enumAPIType
{
    /// <summary>
    /// Each value selects an external service interface; the values are stored, so keep them.
    /// </summary>
    GoogleMaps                      = 1,
    ConnectSource_Authentication    = 2,
    ConnectSource_AssetData         = 3,
    Xero_Authorise                  = 4,
    AusPostPAC                      = 5,
    AusPostShipping                 = 6,
    AusXpress                       = 7,
    Radaro                          = 8,
    Northline                       = 9,
    TNT                             = 10,
    // Names the callers use for the members above.
    ConnectSourceAssetData = ConnectSource_AssetData,
    // Members the callers use that the list above did not hold.
    ConnectSource = 11
}
