/// <summary>
/// Starts at 1; 0 is not a data type.
/// </summary>
public enum eNotificationDataType
{
    CSV = 1,
    XML = 2,
    JSON = 3,
    PDF = 4,
    DataWizardForm = 5,
    SMSText = 6,
    JPG = 7,
    GIF = 8,
    PNG = 9,
    // Names the callers use for the members above.
    JPEG = JPG, ImageJPG = JPG, ImagePNG = PNG, ImagePDF = PDF,
    // Further data types; 0 is none.
    TIFF = 10, Image = 11, FlatFile = 12, NA = 0,
    // Names the callers use for the members above.
    ImageTIF = TIFF
}
