/*
 * Holds one package number record, with the number and barcode, its type, status, prefix, the
 * package it is tied to and creation audit fields.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [WMS_PackageNumber] table.
    /// </summary>
    public class cls_WMS_PackageNumber
    {
        public long ID { get; set; }
        public string PackageNumber { get; set; } = "";
        public string BarCode { get; set; } = "";
        public long PackageTypeID { get; set; }
        public long StatusID { get; set; }
        /// <summary>
        /// Links to a package by ID; cls_WMS_Package holds the link the other way in
        /// PackageNumberID.
        /// </summary>
        public long PackageID { get; set; }
        public long PrefixID { get; set; }
        /// <summary>
        /// A user recorded against the number, held as a plain ID.
        /// </summary>
        public long ReservedUserID { get; set; }
        public string _PackageTypeCode { get; set; } = "";
        public string _PackageTypeDesc { get; set; } = "";
        public long _UOMID { get; set; }
        public long CreatedBy { get; set; }
        public DateTime CreatedDate { get; set; }
    }
}
