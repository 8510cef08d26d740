/// <summary>
/// Two report groupings; ReportByLocation is 0, the value of an unset field.
/// </summary>
public enum EnumGLPrintingFormatReportBy
{
    ReportByLocation = 0,
    ReportByCostCentre = 1,
}
