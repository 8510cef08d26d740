/*
 * Ties a stocktake and one of its lines to a batch card and a job, with the quantity to alter held
 * as a double.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for stocktake wipaffected.
    /// </summary>
    public class cls_StocktakeWIPAffected
    {
        public long ID { get; set; }
        public long StocktakeID { get; set; }
        public long StocktakeLineID { get; set; }
        public long BatchCardID { get; set; }
        public long JobID { get; set; }
        public double AlterQty { get; set; }
    }
}
