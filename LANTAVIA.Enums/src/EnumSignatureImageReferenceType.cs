/// <summary>
/// Holds one reference kind, SalesOrder at 1; 0, the default, has no name.
/// </summary>
public enum EnumSignatureImageReferenceType
{
    SalesOrder = 1,
}
