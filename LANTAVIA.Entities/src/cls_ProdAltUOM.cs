/*
 * Describes an alternative unit of measure for a product within a principal, for the ProdAltUOM
 * table. It carries a conversion quantity, dimensions, weights, prices, barcodes and flags, and
 * most of these are marked Sync = true. GetVolume returns the stored volume, or works it out from
 * the dimensions when none is stored. A second, plain class gathers the conversion quantities,
 * values and resulting quantities for the SOH, purchase, storage and sales roles side by side,
 * with nothing in it that computes them.
 */
using System;
using System.Collections.Generic;

using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("ProdAltUOM", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_ProdAltUOM : cls_Sync
    {
        [cls_Sync.Field(Sync = false)]
        public Int64 ID { get; set; }

        /// <summary>
        /// The principal and product references point at entity classes, while the unit and
        /// commodity references below resolve through the PARAM table under named Param groups.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Principal", GUIDLookup = true, GUIDLookupTable = "WMS_Principal")]
        public Int64 PrincipalID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
        public Int64 ProductID { get; set; }

        /// <summary>
        /// Param.UNIT_OF_MEASURE names the PARAM group used to look up the unit by GUID.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.UNIT_OF_MEASURE")]
        public Int64 UOMID { get; set; }

        // UOM Quantity/s
        [cls_Sync.Field(Sync = true)]
        public double ConversionQty { get; set; }

        // Product Physical Dimensions 
        [cls_Sync.Field(Sync = true)]
        public double Length { get; set; }
        // Product Physical Dimensions
        [cls_Sync.Field(Sync = true)]
        public double Width { get; set; }
        // Product Physical Dimensions
        [cls_Sync.Field(Sync = true)]
        public double Height { get; set; }
        // Product Physical Dimensions Volume
        [cls_Sync.Field(Sync = true)]
        public double Volume { get; set; }

        // Weight - in kg
        [cls_Sync.Field(Sync = true)]
        public double Weight { get; set; }

        // List Price
        [cls_Sync.Field(Sync = true)]
        public double ListPrice { get; set; }

        // List Price Date
        [cls_Sync.Field(Sync = true)]
        public DateTime ListPriceDate { get; set; }

        // Sales saleable unit of measure = true
        [cls_Sync.Field(Sync = true)]
        public YesNoType Saleable { get; set; }

        [cls_Sync.Field(Sync = true)]
        public double CostPrice { get; set; }

        // Minimum Fill Weight
        [cls_Sync.Field(Sync = true)]
        public double MinFillWeight { get; set; }

        // Maximum Fill Weight
        [cls_Sync.Field(Sync = true)]
        public double MaxFillWeight { get; set; }

        // Target Weight
        [cls_Sync.Field(Sync = true)]
        public double TargetWeight { get; set; }

        // Declared Weight
        [cls_Sync.Field(Sync = true)]
        public double DeclaredWeight { get; set; }


        // Unit of Measure Description
        [cls_Sync.Field(Sync = true)]
        public string Description { get; set; } = "";

        // Principal Bar Code
        [cls_Sync.Field(Sync = true)]
        public string PrincipalBarcode { get; set; } = "";

        // GTIN Code
        [cls_Sync.Field(Sync = true)]
        public string GTINBarcode { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string SKU { get; set; } = "";

        // extra UOM might also be sales uom - Y/N , have to revert to original sales unit no when deleted
        [cls_Sync.Field(Sync = true)]
        public YesNoType IsAltSalesUOM { get; set; }

        /// <summary>
        /// New instances start as active unless a caller sets this to something else.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public YesNoType Active { get; set; } = YesNoType.Yes;


        /// <summary>
        /// The commodity is looked up through PARAM under Param.COMMODITY, in the same way as the
        /// unit.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.COMMODITY")]
        public Int64 CommodityID { get; set; }

        /// <summary>
        /// These code and description strings are marked Sync = false like the ID, and they default
        /// to empty rather than null.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public string _UOM_Code { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string _UOM_Description { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string _ProductCode { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string _CommodityCode { get; set; } = "";

        /// <summary>
        /// Returns Volume when it is non-zero. Otherwise it returns Length × Width × Height. For
        /// example, with Volume 0 and dimensions 2, 3 and 4 it returns 24, and with Volume 5 it
        /// returns 5 whatever the dimensions are. The result is decimal even though every input is
        /// a double.
        /// </summary>
        public decimal GetVolume
        {
            get
            {
                decimal volme = (decimal)Volume;

                // The test is an exact comparison with zero, so a negative or very small stored
                // volume is returned unchanged. If any dimension is 0, the fallback also gives 0.
                if (volme == 0)
                {
                    // The product is computed in double and only then cast. If the result is NaN,
                    // infinite or outside the decimal range, the cast throws OverflowException.
                    volme = (decimal)(Length * Width * Height);
                }

                return volme;
            }
        }
    }

    /// <summary>
    /// Plain holder for one product and unit conversion. It has one set of fields each for the SOH,
    /// purchase, storage and sales roles: a unit ID, a conversion quantity, a conversion value and
    /// a quantity, next to Original_Quantity.
    /// </summary>
    public class cls_ProdAltUOM_Conversion
    {
        public Int64 ProdAltUOMID { get; set; }
        public Int64 PrincipalID { get; set; }
        public Int64 ProductID { get; set; }
        public Int64 UOMID { get; set; }
        public double ConversionQty { get; set; }

        public Int64 SOH_UOMID { get; set; }
        public Int64 Purchase_UOMID { get; set; }
        public Int64 Storage_UOMID { get; set; }
        public Int64 Sales_UOMID { get; set; }

        public double SOH_ConversionQty { get; set; }
        public double Purchase_ConversionQty { get; set; }
        public double Storage_ConversionQty { get; set; }
        public double Sales_ConversionQty { get; set; }

        public double SOH_ConversionValue { get; set; }
        public double Purchase_ConversionValue { get; set; }
        public double Storage_ConversionValue { get; set; }
        public double Sales_ConversionValue { get; set; }
        public double Original_Quantity { get; set; }
        public double SOH_Quantity { get; set; }
        public double Purchase_Quantity { get; set; }
        public double Storage_Quantity { get; set; }
        public double Sales_Quantity { get; set; }

        /// <summary>
        /// A YesNoType flag stored next to the conversion figures. Nothing in this class sets it.
        /// </summary>
        public YesNoType AltUOMFound { get; set; }
    }
}
