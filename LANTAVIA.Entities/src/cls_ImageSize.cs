/*
 * Holds a height, a width, a System.Drawing image format and a compression ratio for an image;
 * Format is null until set.
 */
namespace LANTAVIA.Entities
{
    public class cls_ImageSize
    {
        public int ImageHeight { get; set; }
        public int ImageWidth { get; set; }
        public System.Drawing.Imaging.ImageFormat Format { get; set; }
        public int CompressionRatio { get; set; }
    }
}
