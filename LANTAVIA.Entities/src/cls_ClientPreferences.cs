/*
 * Holds the preference for one field within a group: a default ID, code and description, Hide and
 * Mandatory flags, and nullable read-only text for display.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_ClientPreferences
{
    public long ID { get; set; }

    public long GroupNameID { get; set; }

    /// <summary>
    /// FieldName has no initialiser, so unlike the other non-nullable strings here it is null until
    /// set.
    /// </summary>
    public string FieldName { get; set; }

    public long DefaultID { get; set; }

    public YesNoType Hide { get; set; }

    public YesNoType Mandatory { get; set; }

    public DateTime LastUpdated { get; set; }

    public string DefaultCode { get; set; } = "";
    public string DefaultDesc { get; set; } = "";

    /* READ ONLY */

    public string? _Description { get; set; }
    public string? _GroupNameCode { get; set; }
    public string? _GroupNameDesc { get; set; }
    public string? _Notes { get; set; }
}
