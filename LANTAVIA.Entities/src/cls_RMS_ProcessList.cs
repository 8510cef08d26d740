/*
 * Carries filters for processing a list: a mode, a warehouse, from and to dates each with a bool
 * beside it, and current and reservation status IDs.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_RMS_ProcessList
    {
        public eRMS_ProcessMode iProcessMode { get; set; }
        public long lWarehouseID { get; set; }
        public bool bFromDate { get; set; }
        public bool bToDate { get; set; }
        public DateTime dteFromDate { get; set; }
        public DateTime dteToDate { get; set; }
        public long lCurStatusID { get; set; }
        public long lResStatusID { get; set; }
    }
}
