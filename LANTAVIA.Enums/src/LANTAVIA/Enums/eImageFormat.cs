namespace LANTAVIA.Enums
{
    public enum EImageFormat //enumNumImageFormat
    {
        /// <summary>
        /// The values are stored, so keep them.
        /// </summary>
        Gif = 1,
        Tiff = 2,
        Jpeg = 3,
        Bmp = 4,
        Png = 5,
        PDF = 6,
        // Names the callers use for the members above.
        JPG = Jpeg, TIF = Tiff,
        // Members the callers use that the list above did not hold.
        NONE = 0
    }
}
