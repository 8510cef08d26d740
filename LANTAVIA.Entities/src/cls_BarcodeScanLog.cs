/*
 * Data record for one barcode scan: the barcode, when and by which user, where (warehouse, depot,
 * dock location), against which manifest, queue, item line and transport package, with a quantity
 * and a draft flag.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_BarcodeScanLog
    {
        public Int64 ID { get; set; }
        /// <summary>
        /// Starts as an empty string rather than null on a new instance.
        /// </summary>
        public String Barcode { get; set; } = "";
        public DateTime ScanDate { get; set; }
        public Int64 UserID { get; set; }
        public Int64 WarehouseID { get; set; }
        public Int64 DepotID { get; set; }
        public Int64 ManifestID { get; set; }
        public Int64 ScanActionID { get; set; }
        public Int64 ManifestQueueID { get; set; }
        public Int64 DepotDockLocationID { get; set; }
        public decimal ScanQuantity { get; set; }
        public Int64 CNItemLineID { get; set; }
        public DateTime DateCreated { get; set; }
        public bool IsDraft { get; set; }
        public Int64 TransportPackageID { get; set; }

        //FOR WebService Display Only
        public Int64 _ConsignmentID { get; set; }
        /// <summary>
        /// A separate property from ManifestID above; setting one leaves the other unchanged.
        /// </summary>
        public Int64 _ManifestID { get; set; }
        public Int64 _ManifestLineID { get; set; }
    }
}
