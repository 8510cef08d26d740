/*
 * Holds one menu icon image for a theme: the image bytes, MIME type and audit fields. ImageData
 * and MimeType start null, and _ImageChanged starts false with no automatic link to changes in
 * ImageData.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_MenuIcon
    {
         public long ID { get; set; } = 0;
         public long ThemeID { get; set; } = 0;
         public long ImageNameID { get; set; } = 0;
         public byte[] ImageData { get; set; }
         public long EnteredByID { get; set; } = 0;
         public long LastUserID { get; set; } = 0;
         public DateTime EnteredDate { get; set; } = DateTime.MinValue;
         public DateTime LastUpdated { get; set; } = DateTime.MinValue;
         public String MimeType { get; set; }
         public bool _ImageChanged { get; set; } = false;
    }
}
