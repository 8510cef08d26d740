/*
 * Holds a formula's code, base quantity and unit, together with its cost rows and line rows, which
 * both start as empty lists.
 */
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Formula with its lines and costs.
    /// </summary>
    public class cls_VALLATRO_Formula
    {
        public long ID { get; set; }
        /// <summary>
        /// BaseQty is decimal, matching the decimal Quantity of each formula line.
        /// </summary>
        public decimal BaseQty { get; set; }
        public string Code { get; set; } = "";
        public List<cls_VALLATRO_FormulaCost> FormulaCosts { get; set; } = new List<cls_VALLATRO_FormulaCost>();
        public List<cls_VALLATRO_FormulaLine> FormulaLines { get; set; } = new List<cls_VALLATRO_FormulaLine>();
        public long UOMID { get; set; }
        public long _ExistProcedureID { get; set; }
        public long _OriginalID { get; set; }
    }
}
