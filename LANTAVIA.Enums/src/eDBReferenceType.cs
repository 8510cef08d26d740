/// <summary>
/// Three reference scopes numbered 0–2; All is 0, so it is the default.
/// </summary>
public enum eDBReferenceType
{
    All = 0,
    Group = 1,
    Database = 2,
}
