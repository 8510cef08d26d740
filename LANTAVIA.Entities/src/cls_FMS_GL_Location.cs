/*
 * Identifies a GL location by its ID and code string.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GL location.
    /// </summary>
    public class cls_FMS_GL_Location
    {
        public long ID { get; set; }
        public string Code { get; set; } = "";
    }
}
