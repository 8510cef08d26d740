namespace LANTAVIA.Enums
{
    /// <summary>
    /// Image file name prefix
    /// </summary>
    public enum EIconImageType //enumNumImage
    {
        /// <summary>
        /// The members are image file name prefixes, so a rename changes which file is loaded.
        /// </summary>
        MoveUp = 1,
        MoveDown = 2,
        MoveLeft = 3,
        MoveRight = 4,
        MoveTop = 5,
        MoveBottom = 6,
        MoveFirst = 7,
        MoveLast = 8,
        LegendKey = 9
    }
}
