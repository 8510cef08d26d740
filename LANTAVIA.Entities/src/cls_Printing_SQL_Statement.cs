using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for printing sql statement.
    /// </summary>
    public class cls_Printing_SQL_Statement
    {
        public string TableName { get; set; } = "";
        public string SQL_Statement { get; set; } = "";
    }
}
