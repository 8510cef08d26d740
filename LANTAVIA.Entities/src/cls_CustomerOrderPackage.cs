using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Package of a customer order, keyed by PackageID.
    /// </summary>
    public class cls_CustomerOrderPackage
    {
        public long PackageID { get; set; }
    }
}
