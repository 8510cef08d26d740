/// <summary>
/// Three material kinds numbered 1–3; the default 0 has no name.
/// </summary>
public enum eBatchCardMaterialType
{
    AdditionalRaw = 1,
    CleanFilter = 2,
    Drum = 3,
}
