/*
 * Holds a prospect's number, name and postal contact, with the postal address as an ID and as an
 * object.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for prospect.
    /// </summary>
    public class cls_Prospect
    {
        public string ProspectNo { get; set; } = "";
        public string ProspectName { get; set; } = "";
        public long PostalAddressID { get; set; }
        public string PostalContactPerson { get; set; } = "";
        /// <summary>
        /// Starts as a new empty address. Nothing in this class keeps it in step with
        /// PostalAddressID.
        /// </summary>
        public cls_Address PostalAddress { get; set; } = new cls_Address();
    }
}
