/*
 * Numbers the actions a manifest queue entry can carry, from marking a manifest in transit through
 * depot, manifest and inbound scanning to package deconstruction, with part-save forms of several
 * steps.
 */
namespace LANTAVIA.Enums;

public enum e_ManifestQueueAction
{
    MakeInTransit                       = 1,
    ProcessIntoDepot                    = 2,
    ProcessOntoManfest                  = 3,
    PartSavedIntoDepot                  = 4,
    PartSavedOntoManifest               = 5,
    EmailAuditLogReport                 = 6,
    PartSavedAuditLogReport             = 7,
    ProcessInboundScanning              = 8,
    /// <summary>
    /// 9 is skipped; PartSaveInboundScanning takes 10.
    /// </summary>
    PartSaveInboundScanning             = 10,
    ProcessArrivedAtDestination         = 11,
    ProcessTransportPackageScanning     = 12,
    ProcessDeconstructTransportPackage  = 13,

    /// <summary>
    /// UnsavedBarcodes at 14 is the last of the first block; the later values start at 15.
    /// </summary>
    UnsavedBarcodes                     = 14,
    // Names the callers use for the members above.
    ArrivedAtDestination = ProcessArrivedAtDestination,
    DeconstructTransportPackage = ProcessDeconstructTransportPackage,
    // Members the callers use that the list above did not hold.
    OffloadConsFromManifest = 15, RejectConsFromManifest = 16, ReturnConsForInvestigation = 17,
    /// <summary>
    /// AddConsToManifest and ScannedIntoWarehouse reuse 3 and 2, so they compare equal to the
    /// Process members. The new numbers from 15 to 29 skip 18, 19, 24 and 26, where these aliases
    /// sit in the list.
    /// </summary>
    AddConsToManifest = ProcessOntoManfest, ScannedIntoWarehouse = ProcessIntoDepot, AcceptConsAfterTransfer = 20,
    DeliveredToConsignee = 21, ReturnToSender = 22, DeconstructForTransit = 23,
    /// <summary>
    /// AddTransportPackageToManifest is 12 and IntransitToDestination is 1.
    /// </summary>
    AddTransportPackageToManifest = ProcessTransportPackageScanning, ScanIntoDepotComplete = 25, IntransitToDestination = MakeInTransit,
    ScanOn = 27, ForceClosure = 28, Removal = 29
}
