/*
 * Links a photo file to a stock order, line and answer, with the last user and update time; Clone
 * returns a field-by-field copy.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_StockOrderPhoto : ICloneable
    {
        public Int64 ID { get; set; }
        public Int64 StockOrderID { get; set; }
        public Int64 StockOrderLineID { get; set; }
        public Int64 LastUserID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long StockOrderAnswerID { get; set; }

        public String PDAUID { get; set; } = "";
        public string FileName { get; set; } = "";

        /// <summary>
        ///  Cloning method for the structure.
        /// </summary>
        /// <returns>Cloned class.</returns>
        public object Clone()
        {
            // The copy is shallow, but every field is a value type or an immutable string, so the
            // clone shares no mutable state.
            return this.MemberwiseClone() as cls_StockOrderPhoto;
        }
    }
}
