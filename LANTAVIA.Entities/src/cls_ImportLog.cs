/*
 * Records one import: the file path, user, action code, two error integers, an error summary and
 * the creation time; it has no behaviour.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_ImportLog
    {
        public Int64 ID { get; set; } = 0;
        public string FilePathName { get; set; } = "";
        public Int64 UserID { get; set; } = 0;
        public Int32 ActionEnum { get; set; } = 0;
        public Int32 ErrorPrinted { get; set; } = 0;
        public Int32 ErrorExported { get; set; } = 0;
        public string ErrorSummary { get; set; } = "";
        public DateTime CreatedDateTime { get; set; }
    }
}
