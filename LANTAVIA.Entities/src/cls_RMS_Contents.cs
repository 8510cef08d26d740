/*
 * Lists one content entry of a record: content type, product, description, quantity, dates and
 * user.
 */
namespace LANTAVIA.Entities
{
    public class cls_RMS_Contents
    {
        public long ID { get; set; }
        public long RecordID { get; set; }
        public long ContentTypeID { get; set; }
        public long ProductID { get; set; }
        public System.String Description { get; set; } = "";
        public System.Decimal Quantity { get; set; }
        public System.DateTime CreatedDate { get; set; }
        public System.DateTime LastUpdated { get; set; }
        public System.Int64 UserID { get; set; }
        /// <summary>
        /// Active is a plain Int32 here, not the YesNoType used by most other classes.
        /// </summary>
        public System.Int32 Active { get; set; }
    }
}
