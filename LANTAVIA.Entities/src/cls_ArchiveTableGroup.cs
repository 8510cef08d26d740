/*
 * Describes a named group of archive tables with its module, purge flags and audit stamps. The
 * group's tables are held in ArchiveTables, which starts as an empty list.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_ArchiveTableGroup
{
    public long ID { get; set; }

    public string Code { get; set; } = "";

    public string Description { get; set; } = "";

    public YesNoType Active { get; set; } = YesNoType.Yes;

    public long EnteredByID { get; set; }

    public DateTime EnteredDate { get; set; }

    public long LastUserID { get; set; }

    public DateTime LastUpdated { get; set; }

    public long ModuleID { get; set; }

    /// <summary>
    /// AlwaysPurgeOnlyFlag and PurgeOnlyDefaultFlag are separate YesNoType flags, and both start at
    /// the enum's zero member.
    /// </summary>
    public YesNoType AlwaysPurgeOnlyFlag { get; set; }
    public YesNoType PurgeOnlyDefaultFlag { get; set; }

    /* Child Tables */

    public List<cls_ArchiveTable> ArchiveTables { get; set; } = new();
}
