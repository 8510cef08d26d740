/*
 * Links one product to one stocktake by ID, with its own row ID.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for stocktake product.
    /// </summary>
    public class cls_StocktakeProduct
    {
        public long ID { get; set; }
        public long StocktakeID { get; set; }
        public long ProductID { get; set; }
    }
}
