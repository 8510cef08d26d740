/// <summary>
/// Three note kinds numbered 0–2; Undefined is 0, the value of an unset field.
/// </summary>
public enum eNoteType
{
    Undefined = 0,
    BatchCard = 1,
    ShiftNotes = 2,
}
