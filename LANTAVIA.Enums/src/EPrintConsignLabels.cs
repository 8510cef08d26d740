/// <summary>
/// None = 0 is the default, so no labels unless set explicitly.
/// </summary>
public enum EPrintConsignLabels
{
    None = 0,
    ItemOnly = 1,
    AllItems = 2,
    // Members the callers use that the list above did not hold.
    LastPackageOnly = 3
}
