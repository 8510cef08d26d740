namespace LANTAVIA.Enums
{
    /// <summary>
    /// Kind of party whose tax is withheld, numbered as eWithholderType: a person or a body corporate.
    /// </summary>
    public enum eWTWithheldType
    {
        Personal = 1,
        Body_Corporate = 2
    }
}
