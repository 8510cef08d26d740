/*
 * Ties a user and a report item to an output destination and printer name; the destination
 * defaults to Screen and both IDs to zero.
 */
using LANTAVIA.Enums;
using Newtonsoft.Json;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace LANTAVIA.Entities
{
    public class cls_UserPrinterPreferences
    {
        public long ID { get; set; }
        public long UserID { get; set; } = 0;
        public long ReportItemID { get; set; } = 0;
        public enumLANTAVIAFormsOutputDestination Destination { get; set; } = enumLANTAVIAFormsOutputDestination.Screen;
        public string PrinterName { get; set; } = "";
    }
}
