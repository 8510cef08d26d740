/*
 * Data record for a sync job: database and item reference ids, code, description, an SQL
 * statement, notes, audit fields and an active flag starting at Yes.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_SYN_Job
    {
        public Int64 ID { get; set; }
        public Int64 DBReferenceTypeID { get; set; }
        public Int64 DBReferenceID { get; set; }
        public Int64 ReferenceTypeID { get; set; }
        public String Code { get; set; } = "";
        public string Description { get; set; } = "";
        public string SQLStatement { get; set; } = "";
        public string Notes { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public Int64 UserID { get; set; }
        public YesNoType Active { get; set; } = YesNoType.Yes;
    }
}
