/*
 * Holds barcode details: product flag, ID and code, use-by and manufacture dates, serial or batch
 * text, quantity, and pallet, product and batch barcode strings. It is not a sync entity.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GS1 Barcode business entity class
    /// </summary>
	public class cls_GS1Barcode : ICloneable
    {

        #region ----- Properties -----
        public bool HasProductCode { get; set; }
        public long ProductID { get; set; }
        public string ProductCode { get; set; } = string.Empty;
        /// <summary>
        /// Nullable, so a missing date can stay null instead of DateTime.MinValue.
        /// </summary>
        public DateTime? UseByDate { get; set; }
        public DateTime? MfgDate { get; set; }
        public bool HasAnySerialBatchInfo { get; set; }
        public string SerialBatch { get; set; } = string.Empty;
        public int Qty { get; set; }
        public string PalletBarcode { get; set; } = string.Empty;
        public string ProductBarcode { get; set; } = string.Empty;
        public string BatchBarcode { get; set; } = string.Empty;
        #endregion

        #region ----- Constructors -----
        public cls_GS1Barcode()
        {

        }
        #endregion

        #region ----- Interfaces -----
        /// <summary>
        /// ICloneable returns object, so callers must cast. The shallow copy is still independent,
        /// because every member is a value type or a string.
        /// </summary>
        public object Clone()
        {
            // Returns a clone of the object
            return this.MemberwiseClone();
        }
        #endregion


    }

}
