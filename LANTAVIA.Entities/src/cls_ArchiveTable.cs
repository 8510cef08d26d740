/*
 * Describes one table within an archive group and extends cls_Sync. Each column property carries a
 * Field attribute, with Sync set to true on all of them except ID; ChildTables carries no
 * attribute.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_ArchiveTable : cls_Sync
{
    [Field(Sync = false)] public long ID { get; set; }

    /// <summary>
    /// DependantClass names cls_ArchiveTableGroup by its full type name as a string literal, so
    /// renaming or moving that class means updating this string to match.
    /// </summary>
    [Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "ArchiveTableGroup", DependantClass = "LANTAVIA.Entities.cls_ArchiveTableGroup")]
    public long ArchiveTableGroupID { get; set; }

    [Field(Sync = true)] public int GroupMasterFlag { get; set; }

    [Field(Sync = true)] public int IsModified { get; set; }

    [Field(Sync = true)] public string TableName { get; set; } = "";

    [Field(Sync = true)] public string ParentTableName { get; set; } = "";

    [Field(Sync = true)] public string ParentFieldName { get; set; } = "";

    [Field(Sync = true)] public string ChildFieldName { get; set; } = "";

    [Field(Sync = true)] public string ArchiveDateFieldName { get; set; } = "";

    [Field(Sync = true)] public YesNoType ArchiveInActiveOnlyFlag { get; set; }

    [Field(Sync = true)] public YesNoType Active { get; set; } = YesNoType.Yes;

    /* Child Tables */

    public List<string> ChildTables { get; set; } = new();
}
