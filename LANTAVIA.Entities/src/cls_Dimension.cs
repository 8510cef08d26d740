using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One named dimension (length, width or height) of a consignment line, compared with the commodity limits.
    /// </summary>
    public class cls_Dimension
    {
        public string Description { get; set; } = "";
        public decimal Value { get; set; }
    }
}
