/*
 * Describes one physical package or pallet in a bin location, with its number, barcode, type,
 * state flags and the stock lines it holds.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for package.
    /// </summary>
    public class cls_WMS_Package
    {
        public long ID { get; set; }
        /// <summary>
        /// Starts empty; each line names its own ProductID, so the class lets a package hold lines
        /// whose product differs from this package's ProductID.
        /// </summary>
        public List<cls_WMS_PackageLine> PackageLines { get; set; } = new List<cls_WMS_PackageLine>();
        public long BinLocationID { get; set; }
        public long PackageNumberID { get; set; }
        public string PalletNo { get; set; } = "";
        public YesNoType IncludeSlipSheet { get; set; }
        public string Barcode { get; set; } = "";
        public long PackageTypeID { get; set; }
        public DateTime DateEntered { get; set; }
        public long EnteredByID { get; set; }
        /// <summary>
        /// Stocktake, reserved and despatched states are three independent YesNoType flags, and
        /// nothing in this class stops more than one being set.
        /// </summary>
        public YesNoType InStocktake { get; set; }
        public YesNoType IsDespatched { get; set; }
        public YesNoType IsReserved { get; set; }
        public long PalletTypeID { get; set; }
        public long PrincipalID { get; set; }
        public long ProductID { get; set; }
        public long WarehouseID { get; set; }
    }
}
