/*
 * Records one failure from importing sales orders: the raw input line and file name, the error
 * text, an exception type ID, when it was logged and a yes/no cleared flag.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [SalesOrderImportExceptions] table.
    /// </summary>
    public class cls_SalesOrderImportExceptions
    {
        public long ID { get; set; }
        public long SalesOrderID { get; set; }
        public string RawDataLine { get; set; } = "";
        public string ErrorMessage { get; set; } = "";
        public string FileName { get; set; } = "";
        public long SalesOrderImportExceptionTypeID { get; set; }
        public DateTime LogWhen { get; set; }
        public YesNoType IsExceptionCleared { get; set; }
    }
}
