/*
 * Carries one document file record with its local and server names, a version number, a type, a
 * description and an active flag; every string starts empty rather than null.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_DocumentFile
    {
        public long ID { get; set; }
        public long ReferenceID {  get; set; }
        public string LocalName { get; set; } = "";
        public string NameOnServer { get; set; } = "";
        public DateTime SavedDate { get; set; }
        public int Version { get; set; } 
        public string DocumentFileType { get; set; } = "";
        public string Description { get; set; } = "";
        /// <summary>
        /// Active has no initializer, so it starts at whichever YesNoType member has the value
        /// zero.
        /// </summary>
        public YesNoType Active {  get; set; }
        public DateTime LastUpdated { get; set; }
    }
}
