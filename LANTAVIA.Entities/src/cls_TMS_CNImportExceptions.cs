/*
 * Data record logging a consignment import exception: the raw line text, error message, exception
 * type, source filename, log time and whether it has been cleared.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_TMS_CNImportExceptions
    {
        public Int64 ID { get; set; }
        public Int64 ConsignmentID { get; set; }
        public DateTime LogWhen { get; set; }
        public String RawDataLine { get; set; } = "";
        public String ErrorMessage { get; set; } = "";
        public Int64 ConsignmentImportExceptionTypeID { get; set; }
        public YesNoType IsExceptionCleared { get; set; }
        public String FileName { get; set; } = "";
    }
}
