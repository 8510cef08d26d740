/*
 * Records one stock order import line that failed, with its raw text, source file, error message,
 * exception type, log time and a cleared flag.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
	public class cls_StockOrderImportException
	{
		public Int64 ID { get; set; }
		public Int64 StockOrderID { get; set; }
		public DateTime LogWhen { get; set; }
		public string RawDataLine { get; set; } = "";
		public string ErrorMessage { get; set; } = "";
		public Int64 ExceptionTypeID { get; set; }
		public int IsExceptionCleared { get; set; } = 0;
		public string FileName { get; set; } = "";
	}
}
