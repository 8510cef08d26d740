/*
 * Pairs one postcode with one suburb as strings, so leading zeros in a postcode are kept.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for postcode.
    /// </summary>
    public class cls_Postcode
    {
        public long ID { get; set; }
        public string Postcode { get; set; } = "";
        public string Suburb { get; set; } = "";
    }
}
