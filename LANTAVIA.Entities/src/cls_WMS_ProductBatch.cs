/*
 * Ties a quantity of a product batch, grade and bin to one document line, which DocumentType,
 * DocumentID and DocumentLineID locate together.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for product batch.
    /// </summary>
    public class cls_WMS_ProductBatch
    {
        public int DocumentType { get; set; }
        public long DocumentID { get; set; }
        public long ProductID { get; set; }
        public string SerialBatch { get; set; } = "";
        public long DocumentLineID { get; set; }
        public double Quantity { get; set; }
        public long GradeID { get; set; }
        public long BinLocationID { get; set; }
        /// <summary>
        /// The user recorded against this batch entry, held as an ID.
        /// </summary>
        public long AuthorisedUserID { get; set; }
    }
}
