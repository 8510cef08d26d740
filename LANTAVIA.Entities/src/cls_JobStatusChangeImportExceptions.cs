/*
 * Records one failed import line: the raw text, the file it came from, when it was logged, an
 * exception type ID and an error message.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace LANTAVIA.Entities
{
    public class cls_JobStatusChangeImportExceptions
    {
        public long ID { get; set; }
        public long ManifestLineID { get; set; }
        public string RawDataLine { get; set; } = "";
        public DateTime LogWhen { get; set; }
        public long ManifestLineImportExceptionTypeID { get; set; }
        public string ErrorMessage { get; set; } = "";
        public string FileName { get; set; } = "";
        /// <summary>
        /// Starts at the enum's zero value until set.
        /// </summary>
        public LANTAVIA.Enums.YesNoType IsExceptionCleared { get; set; }
    }
}
