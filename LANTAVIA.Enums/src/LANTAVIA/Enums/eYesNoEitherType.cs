namespace LANTAVIA.Enums
{
    /// <summary>
    /// Select form with Yes-No-Either selection
    /// </summary>
    public enum EYesNoEitherType //enumNumBoolean
    {
        /// <summary>
        /// _No is 0, so it matches false-as-zero; _Either is 2.
        /// </summary>
        _Yes = 1,

        _No = 0,

        _Either = 2
    }
}
