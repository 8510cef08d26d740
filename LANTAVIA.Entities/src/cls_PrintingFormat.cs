/*
 * Holds one print format as plain data: a name, report and SQL statement strings, who last updated
 * it and when, and two YesNoType flags. String members start empty, not null.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [PrintingFormat] table.
    /// </summary>
    public class cls_PrintingFormat
    {
        public long ID { get; set; }
        public string _SQL_AutoID { get; set; } = "";
        /// <summary>
        /// A non-generic Hashtable, so keys and values come back as object and need casts when
        /// read.
        /// </summary>
        public System.Collections.Hashtable _ImageNames { get; set; } = new System.Collections.Hashtable();
        public string Name { get; set; } = "";
        public string Report { get; set; } = "";
        public string SQL_Statement { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public long UserID { get; set; }
        public YesNoType IsModified { get; set; }
        public YesNoType DoNotRelease { get; set; }
    }
}
