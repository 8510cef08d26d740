/*
 * Groups pallets into one numbered load for a customer and lists them in PalletLines.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for pallet load.
    /// </summary>
    public class cls_WMS_PalletLoad
    {
        public long ID { get; set; }
        public string LoadNo { get; set; } = "";
        public long CustomerID { get; set; }
        public long EnteredByID { get; set; }
        public int NumPallets { get; set; }
        public DateTime EnteredDate { get; set; }
        public List<cls_WMS_PalletLoadLine> PalletLines { get; set; } = new List<cls_WMS_PalletLoadLine>();
        /// <summary>
        /// Holds the IDs of pallet lines taken out of the load; like PalletLines it starts empty.
        /// </summary>
        public List<long> DeletedPalletLineIDs { get; set; } = new List<long>();
    }
}
