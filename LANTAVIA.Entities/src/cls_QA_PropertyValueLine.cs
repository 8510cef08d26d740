/*
 * Holds one property value, both numeric and text, with notes, and can copy itself for reuse.
 */
namespace LANTAVIA.Entities
{
    public class cls_QA_PropertyValueLine
    {
        public long ID { get; set; }
        public long PropertyValueID { get; set; }
        public long MasterPropertyID { get; set; }
        public int LineNo { get; set; }
        public double ValueNumber { get; set; }
        public string ValueText { get; set; } = "";
        public string ValueNotes { get; set; } = "";

        // Helper fields:
        public string _CategoryText { get; set; }
        public string _Property { get; set; }
        public string _Description { get; set; }

        /// <summary>
        /// Returns a copy with ID reset to 0; when bKeepValues is false, ValueNumber, ValueText and
        /// ValueNotes are cleared, while PropertyValueID, MasterPropertyID, LineNo and the helper
        /// fields carry over unchanged.
        /// </summary>
        public cls_QA_PropertyValueLine Clone(bool bKeepValues)
        {
            // A shallow copy, so the strings are shared but can't be altered in place.
            cls_QA_PropertyValueLine o = (cls_QA_PropertyValueLine)this.MemberwiseClone();
            // Resetting ID means the copy no longer carries the source line's ID.
            o.ID = 0;
            if (!bKeepValues)
            {
                o.ValueNumber = 0;
                o.ValueText = "";
                o.ValueNotes = "";
            }               
            return o;
        }
    }
}
