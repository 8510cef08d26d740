/*
 * Records a start date and an end date for a support note, with the user who changed its status.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_SupportActivityHistory
    {
        public long ID {  get; set; }
        public long SupportNoteID {  get; set; }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set;}
        public long StatusChangedByID { get; set; }
    }
}
