/*
 * Holds a warehouse bin location: its code and description, class and type, aisle and bay,
 * dimensions and weight, area, temperature zone and other links, flags, pick sequence, and its
 * allergen, DG class and poison schedule rows, which start as empty lists.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for bin location.
    /// </summary>
    public class cls_WMS_BinLocation
    {
        public long ID { get; set; }
        public long WarehouseID { get; set; }
        public List<cls_WMS_BinLocationAllergen> Allergens { get; set; } = new List<cls_WMS_BinLocationAllergen>();
        public List<cls_WMS_BinLocationDGClass> DGClasses { get; set; } = new List<cls_WMS_BinLocationDGClass>();
        public List<cls_WMS_BinLocationPoison> PoisonSchedules { get; set; } = new List<cls_WMS_BinLocationPoison>();
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        public long BinClassID { get; set; }
        public long BinTypeID { get; set; }
        public int Aisle { get; set; }
        public int Bay { get; set; }
        /// <summary>
        /// Height, Length and Width are decimal while Weight is double.
        /// </summary>
        public decimal Height { get; set; }
        public decimal Length { get; set; }
        public decimal Width { get; set; }
        public int HeightDim { get; set; }
        public double Weight { get; set; }
        public int VolumeUse { get; set; }
        public int WeightUse { get; set; }
        public long WHAreaID { get; set; }
        public long AccessRatingID { get; set; }
        public long TemperatureZoneID { get; set; }
        public long PrincipalID { get; set; }
        /// <summary>
        /// A single DGClassID sits beside the DGClasses list; nothing here keeps them consistent.
        /// </summary>
        public long DGClassID { get; set; }
        public long RMS_CarriageID { get; set; }
        public YesNoType Active { get; set; }
        public DateTime LastUpdated { get; set; }
        public int PickSequenceNo { get; set; }
        public int QuantityUse { get; set; }
        public int StorageType { get; set; }
        /// <summary>
        /// Active and PickfaceFlag use YesNoType rather than bool.
        /// </summary>
        public YesNoType PickfaceFlag { get; set; }
    }
}
