/*
 * Carries a ready-to-use email (addresses, subject, body and template type) plus a nested
 * cls_ExportFileInfo that describes where an exported file goes. Both classes hold data only.
 */
using LANTAVIA.Enums;
using System.IO;

namespace LANTAVIA.Entities
{
    public class cls_EmailTemplate
    {
        public string Name { get; set; } = "";
        public long ReceiverEmailTypeID { get; set; }
        public string Sender { get; set; } = "";
        public string Receiver { get; set; } = "";
        public string CC { get; set; } = "";
        public string BCC { get; set; } = "";
        public string ReplyTo { get; set; } = "";
        public string Subject { get; set; } = "";
        public string Body { get; set; } = "";
        public EnumEmailAndExportType TemplateType { get; set; }
        /// <summary>
        /// This flag and ExportFileInfo.ShowSaveAsDialog are separate values that both default to
        /// true; setting one does not change the other.
        /// </summary>
        public bool ShowSaveAsDialog { get; set; } = true;
        /// <summary>
        /// It is created eagerly, so ExportFileInfo is non-null on every new template.
        /// </summary>
        public cls_ExportFileInfo ExportFileInfo { get; set; } = new cls_ExportFileInfo();
    }

    public class cls_ExportFileInfo
    {
        public EnumEmailAndExportType Export_Type { get; set; }
        public string Path { get; set; } = "";
        public string Filename { get; set; } = "";
        public bool ShowSaveAsDialog { get; set; } = true;
    }
}
