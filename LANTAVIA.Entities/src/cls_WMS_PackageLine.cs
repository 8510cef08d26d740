/*
 * Holds one stock line inside a package, with product, quantity, batch, grade and dates, and
 * PackageID pointing back to the owning package.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for package line.
    /// </summary>
    public class cls_WMS_PackageLine
    {
        public DateTime UseByDate { get; set; }
        public DateTime MfgDate { get; set; }
        /// <summary>
        /// Quantity is double, so totals over many lines may pick up floating-point rounding.
        /// </summary>
        public double Quantity { get; set; }
        public long ProductID { get; set; }
        public string SerialBatch { get; set; } = "";
        public long GradeID { get; set; }
        public long PackageID { get; set; }
        public string _ProductCode { get; set; } = "";
        public string _ProductDesc { get; set; } = "";
        public string _UOMCode { get; set; } = "";
        public double OrigQuantity { get; set; }
        /// <summary>
        /// Lets a line point at another package by ID, so packages can sit inside packages.
        /// </summary>
        public long ChildPackageID { get; set; }
        public long _BinLocationID { get; set; }
    }
}
