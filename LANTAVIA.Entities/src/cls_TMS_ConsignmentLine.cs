/*
 * Holds one consignment line: product, quantities and dimensions, charging and tax values, DG
 * details, and child lists of DG lines, item lines, item details and meter readings. Each measure
 * set is stored three ways, as plain, Qt-prefixed and Declared-prefixed flat fields, and the
 * Metrics property moves these groups into and out of private LineMetrics objects. Reading Metrics
 * first copies the plain and Qt fields into their objects, then returns the quote, declared or
 * normal set chosen by _IsQuote and _CalculateUsingDeclared. Assigning Metrics stores the object
 * and copies the sets back onto the flat fields. Clone deep-copies the item lists, two metric
 * objects and string builders.
 */
using System;
using System.Text;
using System.Linq;
using LANTAVIA.Enums;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ConsignmentLine : ICloneable
    {
        public long ID { get; set; }
        public long ConsignmentID { get; set; }
        public long ProductID { get; set; }
        public long CommodityID { get; set; }
        public decimal Items { get; set; }
        public decimal Pallets { get; set; }
        public long PalletTypeID { get; set; }
        public decimal PalletSpaces { get; set; }
        public double Weight { get; set; }
        public decimal Width { get; set; }
        public decimal Length { get; set; }
        public decimal Height { get; set; }
        public double Cubic { get; set; }
        public double Density { get; set; }
        public decimal CubicWeight { get; set; }
        public string LineNumber { get; set; } = "";
        public string Reference { get; set; } = "";
        /// <summary>
        /// QtItems is a public field rather than an auto-property, unlike the other Qt members, so
        /// code that lists properties by reflection does not see it.
        /// </summary>
        public decimal QtItems;
        public decimal QtPallets { get; set; }
        public long QtPalletTypeID { get; set; }
        public decimal QtPalletSpaces { get; set; }
        public double QtWeight { get; set; }
        public double QtWidth { get; set; }
        public double QtLength { get; set; }
        public double QtHeight { get; set; }
        public double QtCubic { get; set; }
        public double QtDensity { get; set; }
        public string Description { get; set; } = "";
        public string Comment { get; set; } = "";
        public decimal DeclaredItems { get; set; }
        public decimal DeclaredPallets { get; set; }
        public double DeclaredWeight { get; set; }
        public double DeclaredWidth { get; set; }
        public double DeclaredLength { get; set; }
        public double DeclaredHeight { get; set; }
        public double DeclaredCubic { get; set; }
        public double StartAmount { get; set; }
        public double EndAmount { get; set; }
        public double NetAmount { get; set; }
        public decimal ChargeQuantity { get; set; }
        public long ChargingMethodID { get; set; }
        public decimal ChargeRate { get; set; }
        public decimal ChargeFixedAmt { get; set; }
        public decimal MinChargeAmt { get; set; }
        public long TaxID { get; set; }
        public double LineTax { get; set; }
        public double LineTotal { get; set; }
        public decimal DGWeightValue { get; set; }
        public long DGClassID { get; set; }
        public long DGSubClassID { get; set; }
        /// <summary>
        /// DGWeightType starts as "K", while DGUNIDNumber, DGShippingDesc and DGPackTypeDesc have
        /// no initial value and start null.
        /// </summary>
        public string DGWeightType { get; set; } = "K";
        public string DGUNIDNumber { get; set; }
        public string DGShippingDesc { get; set; }

        public long DGPackGroupID { get; set; }

        public string DGPackTypeDesc { get; set; }
        public int DGNumberOfPacks { get; set; }
        public double DGQty { get; set; }
        public long DG_UOMID { get; set; }
        public long FreightTypeID { get; set; }
        public YesNoType DGFreightFlag { get; set; }
        public YesNoType PricedOK { get; set; }
        /// <summary>
        /// Both builders start empty; Clone gives the copy new builders holding the same text.
        /// </summary>
        public StringBuilder CommodityDetailDesc { get; set; } = new StringBuilder();
        public StringBuilder CalcDescription { get; set; } = new StringBuilder();
        /// <summary>
        /// Clone keeps this list and MeterReadings shared between original and copy, because
        /// MemberwiseClone copies only the list reference.
        /// </summary>
        public List<cls_TMS_ConsignmentLineDG> ConsignmentLinesDG { get; set; } = new List<cls_TMS_ConsignmentLineDG>();
        public long ConsignmentChildID { get; set; }
        public long ProdAltUOMID { get; set; }
        public long UOMID { get; set; }
        public long CustomerOrderLineID { get; set; }
        public long StockOrderLineID { get; set; }
        public decimal UnitQty { get; set; }
        public string Notes { get; set; } = "";
        public long PackageTypeID { get; set; }
        public decimal CostWeight { get; set; }
        public decimal ManualPrice { get; set; }
        public int UseManualPrice { get; set; }

        public List<cls_MeterReading> MeterReadings { get; set; } = new List<cls_MeterReading>();
        public YesNoType CalculatedUsingActuals { get; set; }
        public long ParentConsignmentLineID { get; set; }
        public YesNoType LimitedDGQuantityFlag { get; set; }
        public int HeightVariesFlag { get; set; }
        public int WidthVariesFlag { get; set; }
        public int LengthVariesFlag { get; set; }
        public double _OnforwardingLineTotal { get; set; }
        /// <summary>
        /// _normalMetrics and _quoteMetrics are refreshed from the flat fields on each Metrics read
        /// and copied back onto them on each write; between those calls the flat fields are the
        /// working values.
        /// </summary>
        private LineMetrics _normalMetrics = new LineMetrics();
        private LineMetrics _quoteMetrics = new LineMetrics();

        /// <summary>
        /// _declaredMetrics is filled only by the declared branch of the Metrics getter, so until
        /// that runs all its members are zero. Clone does not copy it, so a clone shares this
        /// object with its original.
        /// </summary>
        private LineMetrics _declaredMetrics = new LineMetrics();

        /// <summary>
        /// _IsQuote picks which set Metrics returns and which object its setter replaces;
        /// _CalculateUsingDeclared is consulted only when _IsQuote is false.
        /// </summary>
        public bool _IsQuote { get; set; }
        public string _CommodityCode { get; set; } = "";
        public string _CommodityDescription { get; set; } = "";
        public int _CalcMethodEnum { get; set; } = -1;
        public int _CalculationMethod { get; set; } = -1;
        public string _FreightType { get; set; } = "";
        public YesNoType _DimensionsExceeded { get; set; }
        public List<cls_TMS_CNItemLine> CNItemLines { get; set; } = new List<cls_TMS_CNItemLine>();
        public List<cls_TMS_CNItemDetail> CNItemDetail { get; set; } = new List<cls_TMS_CNItemDetail>();

        public bool _bSearchForCubicConv { get; set; }
        public decimal _decCubicConversion { get; set; }
        /// <summary>
        /// _OrigCommodityID is a double, though CommodityID is a long.
        /// </summary>
        public double _OrigCommodityID { get; set; }
        public bool _CalculateUsingDeclared { get; set; }

        /// <summary>
        /// Starts from a memberwise copy, then gives the copy new item line and item detail lists
        /// made of each element's Clone() result, clones of the quote and normal metric objects,
        /// and new string builders with the same text. Adding to or removing from these lists or
        /// builders on the copy therefore leaves the original's unchanged.
        /// </summary>
        public object Clone()
        {
            var myclass = (cls_TMS_ConsignmentLine)this.MemberwiseClone();
            // ConvertAll already builds a new list; ToList copies it once more.
            myclass.CNItemLines = this.CNItemLines.ConvertAll(x => (cls_TMS_CNItemLine)x.Clone()).ToList();
            myclass.CNItemDetail = this.CNItemDetail.ConvertAll(x => (cls_TMS_CNItemDetail)x.Clone()).ToList();
            myclass._quoteMetrics = (LineMetrics)this._quoteMetrics.Clone();
            myclass._normalMetrics = (LineMetrics)this._normalMetrics.Clone();
            // Append(StringBuilder) copies the current text, so later appends on either builder
            // stay separate.
            myclass.CalcDescription = new System.Text.StringBuilder();
            myclass.CalcDescription.Append(this.CalcDescription);
            myclass.CommodityDetailDesc = new System.Text.StringBuilder();
            myclass.CommodityDetailDesc.Append(this.CommodityDetailDesc);
            return myclass;
        }

        /// <summary>
        /// Not a plain accessor: each read refreshes the private normal and quote objects from the
        /// flat fields and returns one of three sets, and each write replaces the normal or quote
        /// object and then overwrites the flat fields from the private objects.
        /// </summary>
        public LineMetrics Metrics
        {
            get
            {
                // Because this runs on every read, edits to the flat fields since the last read
                // are picked up. It writes into the existing objects, so a LineMetrics handed out
                // by an earlier read changes as well.
                SaveMetricFieldsToClass();
                if (_IsQuote)
                {
                    return _quoteMetrics;
                }
                else if (_CalculateUsingDeclared)
                {
                    // Declared metrics are refreshed only on this branch.
                    SaveDeclareMetricsToClass();
                    // Items and pallets both zero switch to the normal set whatever the declared
                    // weight or cubic; e.g. DeclaredItems 0, DeclaredPallets 0 and DeclaredWeight
                    // 500 return the normal metrics.
                    if (_declaredMetrics.Items == 0 && _declaredMetrics.Pallets == 0)
                    {
                        // This branch alone returns a clone, so editing the result leaves
                        // _normalMetrics alone; the quote, declared and normal branches hand out
                        // the live objects.
                        return (LineMetrics)_normalMetrics.Clone();
                    }
                    return _declaredMetrics;
                }
                else
                {
                    return _normalMetrics;
                }
            }
            set
            {
                // There is no declared case on write: with _IsQuote false the value always
                // replaces _normalMetrics, even when _CalculateUsingDeclared is set.
                if (_IsQuote)
                {
                    // The caller's object is kept, not copied; changes the caller makes to it
                    // afterwards are overwritten by the flat field values on the next read.
                    _quoteMetrics = value;
                }
                else
                {
                    _normalMetrics = value;
                }

                // Reloads the flat fields from both objects without saving them first, so the set
                // not being assigned comes back as of the last read. E.g. _normalMetrics holds
                // Weight 10 from a read, Weight is then set to 20, and assigning quote metrics
                // puts Weight back to 10.
                LoadMetricFieldsFromClass();
            }
        }

        /// <summary>
        /// One set of line measures. Width, Length and Height are decimal here while the Qt and
        /// Declared flat fields hold them as double, so those values pass through casts in both
        /// directions.
        /// </summary>
        public class LineMetrics : ICloneable
        {
            public decimal Items { get; set; }
            public decimal Pallets { get; set; }
            public long PalletTypeID { get; set; }
            public decimal PalletSpaces { get; set; }
            public double Weight { get; set; }
            public decimal Width { get; set; }
            public decimal Length { get; set; }
            public decimal Height { get; set; }
            public double Cubic { get; set; }
            public double Density { get; set; }

            /// <summary>
            /// A memberwise copy is complete, as every member is a value type.
            /// </summary>
            public object Clone()
            {
                return this.MemberwiseClone();
            }
        }

        /// <summary>
        /// Copies the plain fields into _normalMetrics and the Qt fields into _quoteMetrics in
        /// place. A NaN or out-of-range quote dimension makes the double-to-decimal cast throw
        /// OverflowException.
        /// </summary>
        private void SaveMetricFieldsToClass()
        {
            // ref var only aliases the field; since LineMetrics is a class, writing through it is
            // the same as writing through the field.
            ref var normalMetrics = ref _normalMetrics;
            normalMetrics.Items = Items;
            normalMetrics.Pallets = Pallets;
            normalMetrics.PalletTypeID = PalletTypeID;
            normalMetrics.PalletSpaces = PalletSpaces;
            normalMetrics.Weight = Weight;
            normalMetrics.Width = Width;
            normalMetrics.Length = Length;
            normalMetrics.Height = Height;
            normalMetrics.Cubic = Cubic;
            normalMetrics.Density = Density;

            ref var quoteMetrics = ref _quoteMetrics;
            quoteMetrics.Items = QtItems;
            quoteMetrics.Pallets = QtPallets;
            quoteMetrics.PalletTypeID = QtPalletTypeID;
            quoteMetrics.PalletSpaces = QtPalletSpaces;
            quoteMetrics.Weight = QtWeight;
            quoteMetrics.Width = (decimal)QtWidth;
            quoteMetrics.Length = (decimal)QtLength;
            quoteMetrics.Height = (decimal)QtHeight;
            quoteMetrics.Cubic = QtCubic;
            quoteMetrics.Density = QtDensity;
        }

        /// <summary>
        /// Copies the Declared fields into _declaredMetrics. There are no declared pallet type,
        /// pallet spaces or density fields, so those members keep what they held, zero unless a
        /// caller changed the object the getter returned.
        /// </summary>
        private void SaveDeclareMetricsToClass()
        {
            ref var declaredMetrics = ref _declaredMetrics;
            declaredMetrics.Items = DeclaredItems;
            declaredMetrics.Pallets = DeclaredPallets;
            declaredMetrics.Weight = DeclaredWeight;
            declaredMetrics.Width = (decimal)DeclaredWidth;
            declaredMetrics.Length = (decimal)DeclaredLength;
            declaredMetrics.Height = (decimal)DeclaredHeight;
            declaredMetrics.Cubic = DeclaredCubic;
        }

        /// <summary>
        /// Writes the normal and quote sets back onto the plain and Qt fields every time, and the
        /// declared set onto the Declared fields only when its cubic, items or pallets are nonzero,
        /// so an all-zero declared set leaves the Declared fields as they are.
        /// </summary>
        private void LoadMetricFieldsFromClass()
        {
            ref var normalMetrics = ref _normalMetrics;
            Items = normalMetrics.Items;
            Pallets = normalMetrics.Pallets;
            PalletTypeID = normalMetrics.PalletTypeID;
            PalletSpaces = normalMetrics.PalletSpaces;
            Weight = normalMetrics.Weight;
            Width = normalMetrics.Width;
            Length = normalMetrics.Length;
            Height = normalMetrics.Height;
            Cubic = normalMetrics.Cubic;
            Density = normalMetrics.Density;

            ref var quoteMetrics = ref _quoteMetrics;
            QtItems = quoteMetrics.Items;
            QtPallets = quoteMetrics.Pallets;
            QtPalletTypeID = quoteMetrics.PalletTypeID;
            QtPalletSpaces = quoteMetrics.PalletSpaces;
            QtWeight = quoteMetrics.Weight;
            QtWidth = (double)quoteMetrics.Width;
            QtLength = (double)quoteMetrics.Length;
            QtHeight = (double)quoteMetrics.Height;
            QtCubic = quoteMetrics.Cubic;
            QtDensity = quoteMetrics.Density;

            if (_declaredMetrics != null)
            {
                // This test also accepts a nonzero cubic, unlike the fallback in
                // the Metrics getter. Declared cubic 2.5 with zero items and pallets is
                // written back here, although the getter would swap in the normal metrics.
                if (_declaredMetrics.Cubic != 0.0 || _declaredMetrics.Items != 0 || _declaredMetrics.Pallets != 0)
                {
                    ref var declaredMetrics = ref _declaredMetrics;
                    DeclaredItems = declaredMetrics.Items;
                    DeclaredPallets = declaredMetrics.Pallets;
                    DeclaredWeight = declaredMetrics.Weight;
                    DeclaredWidth = (double)declaredMetrics.Width;
                    DeclaredLength = (double)declaredMetrics.Length;
                    DeclaredHeight = (double)declaredMetrics.Height;
                    DeclaredCubic = declaredMetrics.Cubic;
                }
            }
        }

    }
}
