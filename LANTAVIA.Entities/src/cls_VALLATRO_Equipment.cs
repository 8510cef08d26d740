/*
 * Holds one equipment record, including an image, along with members that are passed back to the
 * caller: an image-changed flag, a second image and the equipment's property set.
 */
using System;
using System.Drawing;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_Equipment
    {
        //Fields of Equipment. Ref: LANTAVIA_VALLATRO_Equipment
        public long ID { get; set; } = 0;
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        public string Model { get; set; } = "";
        public string Serial { get; set; } = "";
        public string PartNumber { get; set; } = "";
        public string Manufacturer { get; set; } = "";
        public long WarehouseID { get; set; } = 0;
        public long WorkCentreID { get; set; } = 0;
        public DateTime PurchaseDate { get; set; } = DateTime.MinValue;
        /// <summary>
        /// Both image members are System.Drawing.Image objects, which hold unmanaged resources.
        /// They default to null, and this class never disposes them.
        /// </summary>
        public Image EquipImage { get; set; } = null;
        public long GeneralPropSetID { get; set; } = 0;
        public long TestingQuSetID { get; set; } = 0;
        /// <summary>
        /// Active defaults to Yes, while most YesNoType flags in these entities default to No.
        /// </summary>
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public DateTime DateCreated { get; set; } = DateTime.MinValue;
        public long CreatedByID { get; set; } = 0;
        public DateTime LastUpdated { get; set; } = DateTime.MinValue;
        public long UpdatedByID { get; set; } = 0;
        //Properties returned to the calling procedure, that are not a part of this class.
        public bool _ImageHasChanged { get; set; } = false;
        public Image _EquipImage { get; set; } = null;
        /// <summary>
        /// _Properties starts as an empty property set whose Lines list is already created, so
        /// callers can add rows without null checks.
        /// </summary>
        public cls_VALLATRO_EquipProperty _Properties { get; set; } = new cls_VALLATRO_EquipProperty();
    }
}
