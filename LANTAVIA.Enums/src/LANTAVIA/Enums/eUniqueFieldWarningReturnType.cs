namespace LANTAVIA.Enums
{
    /// <summary>
    /// Results are ordered from least to most severe. NoWarning is 0, so an unset result reads as
    /// no warning.
    /// </summary>
    public enum eUniqueFieldWarningReturnType
    {
        NoWarning = 0,
        Warning = 1,
        WarnAndStop = 2,
        MandatoryCheckFailed = 3,
        // Names the callers use for the members above.
        FieldIsValid = NoWarning, FieldDuplicateCanBeOverridden = Warning,
        FieldDuplicateNotOverridable = WarnAndStop, FieldBlank = MandatoryCheckFailed
    }
}
