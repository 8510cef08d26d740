/*
 * Holds a ConsolChargeID and DocumentID pair plus an integer DocumentType code.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_WMS_ConsolChargeDoc
    {
        public long ID { get; set; }
        public long ConsolChargeID { get; set; }
        public long DocumentID { get; set; }
        public Int32 DocumentType { get; set; }
    }
}
