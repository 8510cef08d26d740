/*
 * Places one master property in a property set through PropertySetID and MasterPropertyID, with a
 * line number and display order.
 */
namespace LANTAVIA.Entities
{
    public class cls_QA_PropertySetLine
    {
        public long ID { get; set; }
        public long PropertySetID { get; set; }
        public int LineNo { get; set; }
        public long MasterPropertyID { get; set; }
        public int DisplayOrder { get; set; }

        // Helper fields:
        public string _Property { get; set; }
        /// <summary>
        /// These helper strings have no initializer and stay null until set.
        /// </summary>
        public string _CategoryText { get; set; }
        public string _Description { get; set; }
    }
}
