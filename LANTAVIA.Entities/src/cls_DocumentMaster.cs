/*
 * Holds one document reference that ties a path and name to a note ID, a group, a reference and
 * the creating user; strings default to empty.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_DocumentMaster
    {
        public long ID { get; set; }
        public long CRMNoteID {  get; set; }
        public string DocumentPath { get; set; } = "";
        public string DocumentName { get; set; } = "";
        public long CreateByID { get; set; }
        public DateTime CreateDate { get; set; }
        public long GroupID { get; set; }
        public long ReferenceID { get; set; }
    }
}
