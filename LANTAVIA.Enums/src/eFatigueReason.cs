/// <summary>
/// Six reasons numbered 1–6; Unknown is 0, so an unset value reads Unknown.
/// </summary>
public enum eFatigueReason
{
    Unknown = 0,
    OverMaxWorkHours = 1,
    FirstRestTooLate = 2,
    LessThanMinRest = 3,
    NotEnoughRestBlocks = 4,
    OverMaxLongHours = 5,
    NotConsecutive = 6,
}
