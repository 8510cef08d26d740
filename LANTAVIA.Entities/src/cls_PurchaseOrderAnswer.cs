using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [PurchaseOrderAnswer] table.
    /// </summary>
    public class cls_PurchaseOrderAnswer
    {
        public long ID { get; set; }
        public long PurchaseOrderID { get; set; }
        public long PurchaseOrderBatchDetailID { get; set; }
        public long QuestionID { get; set; }
        public decimal NumericAnswer { get; set; }
        public string TextAnswer { get; set; } = "";

        /// <summary>
        /// Shallow copy: objects held by this one are shared with the copy.
        /// </summary>
        public cls_PurchaseOrderAnswer Clone()
        {
            return (cls_PurchaseOrderAnswer)MemberwiseClone();
        }
    }
}
