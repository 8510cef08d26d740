/*
 * Data record for one item line of a consignment: counts, pallets, weight, cubic and dimensions,
 * barcodes, POD and order line links, meter readings, serial batch, a link to a sibling item line
 * and PDA tracking fields.
 */
using LANTAVIA.Entities;
using LANTAVIA.Enums;
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    public class cls_TMS_CNItemLine : ICloneable
    {
        public Int64 ID { get; set; }
        public Int64 ConsignmentLineID { get; set; }
        public int ItemNo { get; set; }
        public Double Items { get; set; }
        public Double Pallets { get; set; }
        public Double PalletSpaces { get; set; }
        public Double Weight { get; set; }
        public Double Cubic { get; set; }
        public Double DGWeightValue { get; set; }
        public String Barcode { get; set; } = String.Empty;
        public DateTime LastScanDate { get; set; }
        public Int64 PODID { get; set; }
        public Int64 CustomerOrderLineID { get; set; }
        public Int64 StockOrderLineID { get; set; }
        /// <summary>
        /// Holds an Image reference; Clone below copies the reference, not the image.
        /// </summary>
        public System.Drawing.Image BarcodeImage { get; set; }
        public decimal Width { get; set; }
        public decimal Length { get; set; }
        public decimal Height { get; set; }
        public String Barcode2D { get; set; } = "";
        public String ArticleNumber { get; set; } = "";
        /// <summary>
        /// Starts as an empty list, so it is not null on a new instance; a clone shares this same
        /// list object.
        /// </summary>
        public List<cls_MeterReading> MeterReadings { get; set; } = new List<cls_MeterReading>();
        public String SerialBatch { get; set; } = "";

        //Added for sibling cnitemlines
        public long ChildCNItemLineID;
        public Int64 ConsignmentID { get; set; }

        //FOR PDA Display Only
        public Int64 _TrackingLocationID { get; set; }
        public Int64 _TrackingLocationTypeID { get; set; }
        public bool _IsDeleted { get; set; }            
        
        /// <summary>
        /// MemberwiseClone is shallow: MeterReadings and BarcodeImage are shared with the original,
        /// so replace the list on a clone before editing it to keep the original unchanged.
        /// </summary>
        public object Clone() => this.MemberwiseClone();

    }
}
