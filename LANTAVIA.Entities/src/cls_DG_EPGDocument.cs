/*
 * Holds one stored document record: its content in a MemoryStream, a code and description, an
 * active flag defaulting to Yes, and who entered and last updated it and when.
 */
using System;
using LANTAVIA.Enums;
using System.IO;

namespace LANTAVIA.Entities
{
    public class cls_DG_EPGDocument
    {
        public long ID { get; set; }

        /// <summary>
        /// Document has no initial value, so it is null until a caller assigns a stream.
        /// </summary>
        public MemoryStream Document { get; set; }

        public string Code { get; set; } = "";

        public string Description { get; set; } = "";

        public YesNoType Active { get; set; } = YesNoType.Yes;

        public long EnteredByID { get; set; }

        public DateTime DateEntered { get; set; }

        public long LastUserID { get; set; }

        public DateTime LastUpdated { get; set; }


    }
}
