using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [SalesOrderPackage] table.
    /// </summary>
    public class cls_SalesOrderPackage
    {
        public long ID { get; set; }
        public long SalesOrderID { get; set; }
        public long PackageID { get; set; }
        public YesNoType CreatedAfterDespatch { get; set; }

        /// <summary>
        /// Shallow copy: objects held by this one are shared with the copy.
        /// </summary>
        public cls_SalesOrderPackage Clone()
        {
            return (cls_SalesOrderPackage)MemberwiseClone();
        }
        public string _ProductCode { get; set; } = "";
        public string _ProductDesc { get; set; } = "";
        public string SerialBatch { get; set; } = "";
        public DateTime UseByDate { get; set; }
        public DateTime MfgDate { get; set; }
        public string _UOMCode { get; set; } = "";
        public double Quantity { get; set; }
    }
}
