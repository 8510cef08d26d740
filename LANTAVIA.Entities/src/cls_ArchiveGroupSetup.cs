/*
 * Holds the archive settings for one table group: how many months to keep, archive and purge-only
 * flags, and the outcome and dates of the last archive.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_ArchiveGroupSetup
{
    public long ID { get; set; }

    public long ArchiveTableGroupID { get; set; }

    public int MonthsToKeep { get; set; }

    /// <summary>
    /// ArchiveFlag and PurgeOnlyFlag are plain ints, unlike the YesNoType flags beside them.
    /// </summary>
    public int ArchiveFlag { get; set; }

    public int PurgeOnlyFlag { get; set; }

    public YesNoType LastArchiveSucceededFlag { get; set; }

    public DateTime LastArchivedDate { get; set; }

    public DateTime ArchivedUpToDate { get; set; }

    public YesNoType Active { get; set; } = YesNoType.Yes;
}
