/// <summary>
/// Three reading sources numbered 1–3; a zero default has no name.
/// </summary>
public enum eMeterReadingType
{
    EXE = 1,
    lantaviaMobility = 2,
    EDI = 3,
}
