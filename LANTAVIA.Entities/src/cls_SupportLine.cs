/*
 * One line on a support note: its type, transaction date, detail text, Hours, Rate and Extension
 * as doubles, and who entered it.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_SupportLine
    {
        public long ID { get; set; }
        public long SupportNoteID { get; set; }
        public int LineType { get; set; }
        public long TypeID { get; set; }
        public DateTime TransactionDate { get; set; }
        /// <summary>
        /// LineDetail has no initializer and is null until assigned, unlike most strings in these
        /// entities.
        /// </summary>
        public string LineDetail { get; set; }
        public double Hours {  get; set; }
        public double Rate { get; set; }
        public double Extension {  get; set; }
        public long EnteredByID {  get; set; }
        public DateTime LastUpdated { get; set; }
    }
}
