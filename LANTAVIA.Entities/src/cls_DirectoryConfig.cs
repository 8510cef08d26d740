/*
 * Pairs a directory type ID with a directory path, along with the last user and time of change; it
 * has no behaviour.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_DirectoryConfig
    {
         public Int64 ID { get; set; } = 0;
         public Int64 DirectoryTypeID { get; set; } = 0;
         public DateTime LastUpdated { get; set; } = DateTime.MinValue;
         public Int64 LastUserID { get; set; } = 0;
         public String DirectoryPath { get; set; } = "";
    }
}
