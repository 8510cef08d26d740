using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TaskColumnMapping] table.
    /// </summary>
    public class cls_TaskColumnMapping
    {
        public long ID { get; set; }
        public long HeaderID { get; set; }
        public long ColumnID { get; set; }
        public string ColumnIn { get; set; } = "";
    }
}
