/*
 * Data row tying one debtor to an area-to-area record through AreaToAreaID, plus debtor number and
 * name strings.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_AreaToAreaCustomer
    {
        public Int64 ID { get; set; }
        public Int64 AreaToAreaID { get; set; }
        public Int64 DebtorID { get; set; }
        public String _DebtorNo { get; set; }
        public String _DebtorName { get; set; }
    }
}
