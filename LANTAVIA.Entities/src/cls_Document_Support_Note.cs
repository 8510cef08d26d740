/*
 * Records one document attached to a support note by ID, with its path, name, creator and creation
 * date.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_Document_Support_Note
    {
        public long ID { get; set; }
        public long SupportNoteID { get; set; }
        public string DocumentPath { get; set; } = "";
        public string DocumentName { get; set; } = "";
        public long CreateByID { get; set; }
        public DateTime CreateDate { get; set; }
    }
}
