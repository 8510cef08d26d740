/// <summary>
/// Three line kinds numbered 1–3; the default 0 is not among them.
/// </summary>
public enum eProcedureLineType
{
    Product = 1,
    STDComment = 2,
    FreeComment = 3,
}
