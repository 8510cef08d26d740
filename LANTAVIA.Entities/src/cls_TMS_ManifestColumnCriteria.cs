/*
 * Stores one column's settings for a manifest criteria: field name, filter text, visibility,
 * position, sort flag and width.
 */
using LANTAVIA.Enums;
using System.ComponentModel.DataAnnotations;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ManifestColumnCriteria
    {
        #region property declarations
        public long ID { get; set; }
        public long CriteriaID { get; set; }
        public string FieldName { get; set; } = string.Empty;
        public string FilterString { get; set; } = string.Empty;
        /// <summary>
        /// Visible and SortingFlag are ints, not bools, so any integer value can be stored.
        /// </summary>
        public int Visible { get; set; }
        public int Position { get; set; }
        public int SortingFlag { get; set; }
        public int Width { get; set; }
        #endregion properties
    }
}
