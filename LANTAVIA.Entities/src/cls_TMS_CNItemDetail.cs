/*
 * Data record for one item of a consignment line: item number, barcode, item type and a scanned
 * value held as an int.
 */
using LANTAVIA.Enums;
using System;
using System.Security.Cryptography;

namespace LANTAVIA.Entities
{
    public class cls_TMS_CNItemDetail: ICloneable
    {
        public Int64 ID { get; set; }
        public Int64 ConsignmentID { get; set; }
        public Int64 ConsignmentLineID { get; set; }
        public int ItemNo { get; set; }
        public String BarCode { get; set; } = String.Empty;
        public int ItemType { get; set; }
        public int Scanned { get; set; }

        /// <summary>
        /// All members are values or strings, so this shallow copy is independent of the original.
        /// </summary>
        public object Clone() => this.MemberwiseClone();

    }
}
