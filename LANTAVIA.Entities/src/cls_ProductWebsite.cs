/*
 * Ties one product to one website by ID. cls_ProductDescription keeps a list of these.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for product website.
    /// </summary>
    public class cls_ProductWebsite
    {
        public long ID { get; set; }
        public long ProductID { get; set; }
        public long WebsiteID { get; set; }
    }
}
