/*
 * Records pallets moving against another record, where ReferenceTypeID and ReferenceID together
 * name that record, with quantities in, out and exchanged for one pallet type.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [WMS_PalletTracking] table.
    /// </summary>
    public class cls_WMS_PalletTracking
    {
        public long ID { get; set; }
        public long ReferenceTypeID { get; set; }
        public long ReferenceID { get; set; }
        public long PalletTypeID { get; set; }
        public double QtyIn { get; set; }
        public double QtyOut { get; set; }
        public double QtyExchange { get; set; }
        public string PalletTransferNo { get; set; } = "";
    }
}
