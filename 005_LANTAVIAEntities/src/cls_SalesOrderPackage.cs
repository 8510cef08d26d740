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
    }
}
