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
        PDF = 6
    }
}
