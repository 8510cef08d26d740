/// <summary>
/// Two issue sources; RawMaterial is 0, so an unset value reads as RawMaterial.
/// </summary>
public enum EnumIncidentIssueRelatedTo
{
    RawMaterial = 0,
    PackagingMaterial = 1,
}
