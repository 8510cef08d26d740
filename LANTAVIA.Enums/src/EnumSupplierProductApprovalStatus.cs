/// <summary>
/// Three approval states numbered 1–3; a zero value, the default, has no name.
/// </summary>
public enum EnumSupplierProductApprovalStatus
{
    Approved = 1,
    NotApproved = 2,
    Conditional = 3,
}
