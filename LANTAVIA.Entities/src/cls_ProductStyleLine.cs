/*
 * Describes one product of a style by its size and colour IDs, with an active flag and its
 * barcodes.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for product style line.
    /// </summary>
    public class cls_ProductStyleLine
    {
        public long ProductID { get; set; }
        public YesNoType Active { get; set; }
        /// <summary>
        /// Keyed by long. Add throws on a repeated key, while the indexer replaces the stored
        /// barcode.
        /// </summary>
        public Dictionary<long, string> Barcodes { get; set; } = new Dictionary<long, string>();
        public long SizeID { get; set; }
        public long ColourID { get; set; }
    }
}
