/*
 * Serializable data record for a stored document: category, description, user and system
 * filenames, notes, a reference type and id, version and active value, plus underscore fields for
 * file bytes, category and user text, and change and delete markers.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    [Serializable()]
    public class cls_DocumentStorage : ICloneable
    {
        public Int64 ID { get; set; }
        public Int64 CategoryID { get; set; }
        public string Description { get; set; } = "";
        public string Filename { get; set; } = "";
        public string Filename_System { get; set; } = "";
        public string Notes { get; set; } = "";
        public Int64 ReferenceTypeID { get; set; }
        public Int64 ReferenceID { get; set; }
        public string VersionNo { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public Int64 UserID { get; set; }
        /// <summary>
        /// Int32 rather than YesNoType, with 1 as the value on a new instance.
        /// </summary>
        public Int32 Active { get; set; } = 1;
        public byte[] _FileContent { get; set; }
        public string _CategoryCode { get; set; } = "";
        public string _CategoryDesc { get; set; } = "";
        public string _Username { get; set; } = "";
        public bool _FileContent_Changed { get; set; }
        public bool _IsDeleted { get; set; }
        public string _ActiveDesc { get; set; } = "";

        /// <summary>
        /// MemberwiseClone is shallow: the copy shares the same _FileContent array, so changing its
        /// bytes in place changes both objects.
        /// </summary>
        public object Clone() => this.MemberwiseClone();
    }
}
