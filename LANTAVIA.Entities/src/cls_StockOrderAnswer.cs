/*
 * Stores one answer to a question on a stock order, linked by ID to an order, a line, a batch
 * detail and a package. The answer is held as text or as a number, together with who entered it
 * and who last changed it.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_StockOrderAnswer
    {

        public long ID { get; set; }
        public long StockOrderID { get; set; }
        public long StockOrderLineID { get; set; }
        public long StockOrderBatchDetailID { get; set; }
        public long QuestionID { get; set; }
        public int DisplayOrder { get; set; }
        public DateTime AnswerTime { get; set; }
        public int AnswerType { get; set; }
        public string TextAnswer { get; set; }
        public decimal NumericAnswer { get; set; }
        public long EnteredByID { get; set; }
        public DateTime EnteredByDate { get; set; }
        public long LastUserID { get; set; }
        public DateTime LastUpdated { get; set; }
        public bool IncorrectAnswer { get; set; }
        public long PackageID { get; set; }

        /// <summary>
        /// Every member is a value type or a string, so the MemberwiseClone copy shares nothing
        /// that can be changed in place.
        /// </summary>
        public cls_StockOrderAnswer Clone()
        {
            return (cls_StockOrderAnswer)this.MemberwiseClone();

        }

    }
}
