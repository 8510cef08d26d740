using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Branch of the company, shown with warehouses and depots.
    /// </summary>
    public class cls_Branch
    {
        public string Code { get; set; } = "";
        public string Name { get; set; } = "";
    }
}
