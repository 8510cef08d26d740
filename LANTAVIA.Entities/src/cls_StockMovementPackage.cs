/*
 * Links one package to a stock movement with its from and to bins; the package lines list starts
 * empty, while ToBinCode and ToBinDesc stay null until set.
 */
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    public class cls_StockMovementPackage
    {
        public long ID { get; set; }
        public long StockMovementID { get; set; }
        public long PackageID { get; set; }
        public List<cls_WMS_PackageLine> _PackageLines { get; set; } = new List<cls_WMS_PackageLine>() { };
        public long FromBinLocationID { get; set; }
        public long ToBinLocationID { get; set; }
        public string ToBinCode { get; set; }
        public string ToBinDesc { get; set; }
    }
}
