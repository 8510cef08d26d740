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
}
