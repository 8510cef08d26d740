/// <summary>
/// None = 0 is the default, meaning no attachment type.
/// </summary>
public enum eEmailAttachFileType
{
    None = 0,
    PDF = 1,
    JPG = 2,
    TIF = 3,
    BMP = 4,
    GIF = 5,
    PNG = 6,
    CSV = 7,
    TXT = 8,
    RTF = 9,
    XLS = 10,
    XLSX = 11,
    HTML = 12,
    // Names the callers use for the members above.
    textCSV = CSV, textPlain = TXT, PDFOctect = PDF,
    // Members the callers use that the list above did not hold.
    Excel = 13
}
