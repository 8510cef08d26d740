public enum enumDataType
{
    /// <summary>
    /// The values are stored, so keep them.
    /// </summary>
    String      = 1,
    Date        = 2,
    Number      = 3
}
