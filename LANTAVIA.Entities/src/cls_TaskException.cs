using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TaskException] table.
    /// </summary>
    public class cls_TaskException
    {
        public long ID { get; set; }
        public long TaskHeaderID { get; set; }
        public long FileLineNo { get; set; }
        public string Exception { get; set; } = "";
    }
}
