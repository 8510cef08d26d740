/// <summary>
/// Four apportioning methods numbered 1–4; a zero value has no name.
/// </summary>
public enum eCostUpdateApportionMethod
{
    Manual = 1,
    Value = 2,
    Weight = 3,
    Cubic = 4,
}
