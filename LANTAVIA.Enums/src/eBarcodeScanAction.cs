namespace LANTAVIA.Enums;

/// <summary>
/// Value 2 is skipped; the numbering runs from 1 through 21 with that one gap.
/// </summary>
public enum eBarcodeScanAction
{
    OntoManifest = 1,
    IntoDepot = 3,
    AuditScan = 4,
    InboundScan = 5,
    Delivery = 6,
    Remove = 7,
    NotDelivered = 8,
    PickedUp = 9,
    NotPickedUp = 10,
    OnBoardForDelivery = 11,
    CustDespatch = 12,
    ConsignmentNoteScan = 13,
    OntoTransportPackage = 14,
    RemoveFromTransportPackage = 15,
    // Members the callers use that the list above did not hold.
    DelPerformed = 16, SignOff = 17, NotPickedUp_By_Driver = 18, iTrackingDelivered = 19,
    AllocateBarcodeFromToDepot = 20, Sort_Bin = 21
}
