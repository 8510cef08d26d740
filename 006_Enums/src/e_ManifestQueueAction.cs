public enum e_ManifestQueueAction
{
    /// <summary>
    /// 9 is unused; 14 is not a processing action.
    /// </summary>
    MakeInTransit                       = 1,
    ProcessIntoDepot                    = 2,
    ProcessOntoManfest                  = 3,
    PartSavedIntoDepot                  = 4,
    PartSavedOntoManifest               = 5,
    EmailAuditLogReport                 = 6,
    PartSavedAuditLogReport             = 7,
    ProcessInboundScanning              = 8,
    PartSaveInboundScanning             = 10,
    ProcessArrivedAtDestination         = 11,
    ProcessTransportPackageScanning     = 12,
    ProcessDeconstructTransportPackage  = 13,

    UnsavedBarcodes                     = 14,
}
