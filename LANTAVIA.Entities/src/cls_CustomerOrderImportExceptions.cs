using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// A line of an imported order file that could not be taken (CustomerOrderImportExceptions table).
    /// </summary>
    public class cls_CustomerOrderImportExceptions
    {
        public long ID { get; set; }
        public long CustomerOrderID { get; set; }
        public long CustomerOrderImportExceptionTypeID { get; set; }
        public string ErrorMessage { get; set; } = "";
        public string FileName { get; set; } = "";
        public YesNoType IsExceptionCleared { get; set; }
        public DateTime LogWhen { get; set; }
        public string RawDataLine { get; set; } = "";
    }
}
