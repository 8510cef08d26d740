/*
 * Holds one line of a route: its header ID, a reference ID with an int type, distance, sequence
 * and description.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [RouteLines] table.
    /// </summary>
    public class cls_RouteLines
    {
        public long ID { get; set; }
        public long RouteHeaderID { get; set; }
        public long ReferenceID { get; set; }
        public int RefType { get; set; }
        public decimal Distance { get; set; }
        public int Sequence { get; set; }
        public string Description { get; set; } = "";
    }
}
