/*
 * Stores one description of a product: its type, file contents, SEO title and text, and the
 * websites it belongs to.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for product description.
    /// </summary>
    public class cls_ProductDescription
    {
        public long ID { get; set; }
        public long ProductID { get; set; }
        public long ProductDescriptionTypeID { get; set; }
        /// <summary>
        /// This is a plain int, so nothing here limits it to the values of any enum.
        /// </summary>
        public int FileTypeEnum { get; set; }
        public string FileContents { get; set; } = "";
        public string SEOTitle { get; set; } = "";
        public string SEODescription { get; set; } = "";
        /// <summary>
        /// Starts as an empty list, never null.
        /// </summary>
        public List<cls_ProductWebsite> ProductWebsites { get; set; } = new List<cls_ProductWebsite>();
    }
}
