/*
 * Bundles standard and customer product DataViews, each with its own update switch, plus a cost
 * date and a CancelSave flag. The views start null and the flags start false.
 */
using System;
using System.Data;

namespace LANTAVIA.Entities
{
    public class cls_UpdateProductCost
    {
        public bool UpdateStdProducts { get; set; }
        public DataView StdProducts { get; set; }
        public bool UpdateCustProducts { get; set; }
        public DataView CustProducts { get; set; }
        public DateTime CostDate { get; set; }
        public bool CancelSave { get; set; }
    }
}
