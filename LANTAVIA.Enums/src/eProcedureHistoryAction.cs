/// <summary>
/// Create is 1 and Update is 2; the default 0 has no name.
/// </summary>
public enum eProcedureHistoryAction
{
    Create = 1,
    Update = 2,
}
