using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [QA_ProductLabTest] table.
    /// </summary>
    public class cls_QA_ProductLabTest
    {
        public long ID { get; set; }
        public long ProductID { get; set; }
        public long LabTestID { get; set; }
    }
}
