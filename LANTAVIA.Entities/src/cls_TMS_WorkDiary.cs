using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

/// <summary>
/// Fields starting with an underscore are working values held alongside the diary's stored fields.
/// </summary>
public class cls_TMS_WorkDiary
{
    public long ID { get; set; }
    public long DriverID { get; set; }
    public DateTime DiaryDate { get; set; }
    public long BookStateID { get; set; }
    public long TimeZoneID { get; set; }
    public long DepotID { get; set; }
    public YesNoType BFMFlag { get; set; }
    public int PreTripCheckFlag { get; set; }
    public DateTime CheckTime { get; set; }
    public double TotalWorkHours { get; set; }
    public double TotalRestHours { get; set; }
    public double TotalNightHours { get; set; }
    public DateTime DateCreated { get; set; }
    public long CreatedByID { get; set; }
    public DateTime LastUpdated { get; set; }
    public long LastUserID { get; set; }
    public int BreachFlag { get; set; }
    public int CompBreachFlag { get; set; }
    public YesNoType HasValidated { get; set; }
    public long StatusID { get; set; }
    /// <summary>
    /// _OrigDiaryDate and _OrigTimeZoneID keep a second copy of the diary date and time zone beside
    /// the editable ones.
    /// </summary>
    public DateTime _OrigDiaryDate { get; set; }
    public long _OrigTimeZoneID { get; set; }
    public bool _DriverCasual { get; set; }

    /// <summary>
    /// Creates a clone of the current object, including a copy of all diary lines.
    /// </summary>
    /// <remarks>The method creates a shallow copy of the object using <see cref="MemberwiseClone"/> and
    /// then copies the collection of diary lines by invoking their <c>Clone</c> method. The
    /// <see cref="DiaryLines"/> collection in the clone is a new list containing cloned instances of the original
    /// diary lines.</remarks>
    /// <returns>A new <see cref="cls_TMS_WorkDiary"/> instance that is a copy of the current object with its own diary lines.</returns>
    public cls_TMS_WorkDiary Clone()
    {
        // MemberwiseClone shares every reference field, so PreTripAnswers stays the same list
        // object in both diaries.
        cls_TMS_WorkDiary l_workDiary = (cls_TMS_WorkDiary)MemberwiseClone();
        // The line list is replaced so adding or removing lines in the clone leaves the source
        // diary's list alone.
        l_workDiary.DiaryLines = new List<cls_TMS_WorkDiaryLine>();
        // Each line is cloned too, so editing a line's fields in the clone does not reach the
        // source diary.
        for (int i = 0; i <= DiaryLines.Count - 1; i++)
            l_workDiary.DiaryLines.Add(DiaryLines[i].Clone());
        return l_workDiary;
    }

    public string CasualName { get; set; } = "";
    public string SecurityNo { get; set; } = "";
    public string Notes { get; set; } = "";

    public List<cls_TMS_WorkDiaryLine> DiaryLines { get; set; } = new();
    public List<cls_TMS_PreTripAnswer> PreTripAnswers { get; set; } = new();
}
