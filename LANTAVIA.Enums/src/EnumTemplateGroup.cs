/// <summary>
/// Four template groups numbered 1–4; the default 0 is not one of them.
/// </summary>
public enum EnumTemplateGroup
{
    Debtor = 1,
    Support = 2,
    CompanyInfo = 3,
    Prospect = 4,
}
