/*
 * Stores one default, as ValueID, for the product field FieldID under PrincipalID;
 * cls_WMS_Principal lists these in ProductDefaultValues.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [WMS_PrincipalProdFieldDefault] table.
    /// </summary>
    public class cls_WMS_PrincipalProdFieldDefault
    {
        public long ID { get; set; }
        public long PrincipalID { get; set; }
        public long FieldID { get; set; }
        public long ValueID { get; set; }
        /// <summary>
        /// Gives the field as an ePrincipalProductDefaultFieldType next to the numeric FieldID.
        /// </summary>
        public ePrincipalProductDefaultFieldType _FieldEnum { get; set; }
    }
}
