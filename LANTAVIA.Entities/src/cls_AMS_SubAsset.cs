/*
 * Links a child asset to a parent by sub-asset number, with added and removed dates and an Active
 * flag that defaults to Yes.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_AMS_SubAsset
{
    public long ID { get; set; }

    public long ParentID { get; set; }

    public long AssetID { get; set; }

    public string SubAssetNo { get; set; } = "";

    public DateTime AddedDate { get; set; }

    public DateTime RemovedDate { get; set; }

    public YesNoType Active { get; set; } = YesNoType.Yes;
}
