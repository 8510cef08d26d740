/*
 * Represents one stored record: identifying text such as number, title, barcode and RFID, a parent
 * link, status, warehouse and location, due date, many classification, tab and user-field keys, an
 * optional image, and arrays of its contents and actions. Four underscore-prefixed booleans are
 * kept beside the stored fields, like the helper fields in other classes.
 */
using System.Drawing;

namespace LANTAVIA.Entities
{
    public class cls_RMS_Records
    {
        /// <summary>
        /// All four underscore flags start false.
        /// </summary>
        public bool _IsParent { get; set; }
        public bool _ManualRecordNo { get; set; }
        public bool _ImageHasChanged { get; set; }
        public bool _ImageIsCleared { get; set; }
        public Int64 ID { get; set; }
        public System.String RecordNo { get; set; } = "";
        public System.String Title { get; set; } = "";
        public System.String Subject { get; set; } = "";
        public System.String Reference { get; set; } = "";
        public System.String Creator { get; set; } = "";
        public System.String BarCode { get; set; } = "";
        public System.String RFID { get; set; } = "";
        public System.String Description { get; set; } = "";
        /// <summary>
        /// A long key; 0 is its value when no parent is set.
        /// </summary>
        public System.Int64 ParentID { get; set; }
        public System.Int64 ActStatusID { get; set; }
        public System.Int64 CurStatusID { get; set; }
        public System.Int64 WarehouseID { get; set; }
        public System.Int64 LocationID { get; set; }
        public System.Int64 SignoutID { get; set; }
        /// <summary>
        /// Left unset, this reads as DateTime.MinValue.
        /// </summary>
        public System.DateTime DueDate { get; set; }
        public System.Int64 RecordTypeID { get; set; }
        public System.Int64 ProjectID { get; set; }
        public System.Int64 CategoryID { get; set; }
        public System.Int64 ClassificationID { get; set; }
        public System.Int64 OwnerID { get; set; }
        public System.Int64 ProductID { get; set; }
        public System.Int64 DisposalID { get; set; }
        public System.Int64 LanguageID { get; set; }
        public System.Int64 SecurityLevelID { get; set; }
        public System.Int64 Tab1ID { get; set; }
        public System.Int64 Tab2ID { get; set; }
        public System.Int64 Tab3ID { get; set; }
        public System.Int64 Tab4ID { get; set; }
        public System.Int64 Tab5ID { get; set; }
        public System.Int64 UserField1ID { get; set; }
        public System.Int64 UserField2ID { get; set; }
        public System.Int64 UserField3ID { get; set; }
        public System.Int64 UserField4ID { get; set; }
        public System.Int64 UserField5ID { get; set; }
        public System.Int64 ReservationID { get; set; }
        public System.DateTime LastUpdated { get; set; }
        /// <summary>
        /// Starts null, so any reader must allow for a record with no image.
        /// </summary>
        public Image? RecordImage { get; set; } = null;
        /// <summary>
        /// Contents and Actions have no initializer, so both arrays are null until assigned, unlike
        /// the lists in other classes, which start empty.
        /// </summary>
        public cls_RMS_Contents[] Contents { get; set; }
        public cls_RMS_Actions[] Actions { get; set; }

    }
}
