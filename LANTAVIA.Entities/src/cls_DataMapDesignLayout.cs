using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Attribute of a table in a data map design (DataMapDesignLayout table).
    /// </summary>
    public class cls_DataMapDesignLayout
    {
        public long ID { get; set; }
        public string Attribute { get; set; } = "";
        public long DataMapSelectID { get; set; }
        public string TableName { get; set; } = "";
        public int TableTypeEnum { get; set; }
        public string Value { get; set; } = "";
    }
}
