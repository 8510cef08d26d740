using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Several reports sent to one print job; each cls_ReportInfo holds one report with its data,
    /// layout, images and conditions.
    /// </summary>
    public class cls_PrintingInfo_Multiple
    {
        /// <summary>
        /// One report of the job. Condition maps each placeholder of the report's SQL to its value;
        /// ReportImages maps image names to images.
        /// </summary>
        public class cls_ReportInfo
        {
            public string ReportName { get; set; } = "";
            public DataSet ReportDataset { get; set; } = new DataSet();
            public string _ReportXML { get; set; } = "";
            public Hashtable ReportImages { get; set; } = new Hashtable();
            public Hashtable Condition { get; set; } = new Hashtable();
        }

        public List<cls_ReportInfo> ReportInfo { get; set; } = new List<cls_ReportInfo>();
        /// <summary>
        /// The application object that owns the preview window, if any.
        /// </summary>
        public object ParentObject_Optional { get; set; }
    }
}
