using LANTAVIA.Enums;
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    public class cls_TMS_CNBarcodeScanFile
    {
        public Int64 ID { get; set; }
        public string Filename { get; set; } = "";
        public Int64 LocationRefTypeID { get; set; }
        public Int64 LocationRefID { get; set; }
        public DateTime DateCreated { get; set; }
        /// <summary>
        /// ScanFile and the line list are both null until assigned.
        /// </summary>
        public cls_FileStructure ScanFile { get; set; }

        public List<cls_TMS_CNBarcodeScanFileLines> CNBarcodeScanFileLines { get; set; }
        public YesNoType _SingleScan { get; set; }       //Track whether to Create Multiple CN Scan Files(False) or use the Single CN No Scan file(True)
    }
}
