/*
 * Holds the settings for drawing one barcode: its size, module width, orientation, alignment and
 * the font and visibility of its readable text, plus audit fields. It has no behaviour, and each
 * property starts at a default so a new instance can be used before anything fills it.
 */
using LANTAVIA.Enums;
using System;
using System.Drawing;

namespace LANTAVIA.Entities
{
    public class cls_BarCodeInfo
    {
        public long ID { get; set; } = 0;
        public string Code { get; set; } = "";
        public string Name { get; set; } = "";
        public int Symbology { get; set; } = 0;
        public int CharSet { get; set; } = 0;
        public YesNoType ShowText { get; set; } = YesNoType.Yes;
        public YesNoType AutoModule { get; set; } = YesNoType.No;
        public decimal ModuleWidth { get; set; } = 0;
        public decimal Width { get; set; } = 0;
        public decimal Height { get; set; } = 0;
        public int Orientation { get; set; } = 0;
        public int Alignment { get; set; } = 0;
        public decimal FontSize { get; set; } = 0;
        public YesNoType ShowParentheses { get; set; } = YesNoType.Yes;
        /// <summary>
        /// FontStyle is the System.Drawing flags enum, so one value can combine styles such as Bold
        /// | Italic.
        /// </summary>
        public FontStyle FontStyle { get; set; } = FontStyle.Regular;
        public int TextAlignment { get; set; } = 0;
        public string Font { get; set; } = "";
        public YesNoType Active { get; set; } = YesNoType.Yes;
        /// <summary>
        /// IsModified starts as Yes, so a newly built instance counts as changed until something
        /// resets it.
        /// </summary>
        public YesNoType IsModified { get; set; } = YesNoType.Yes;
        public DateTime LastUpdated { get; set; }
        public long UserID { get; set; } = 0;
    }

}
