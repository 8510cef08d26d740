/*
 * Describes one SQL column with its SQL text, column name and grid caption, and fills a grid
 * column description from them through SetGridColInfo.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_TableSQLInfo
    {
        // Helper fields:
        public enumGeneralFieldType GeneralType { get; set; }
        /// <summary>
        /// Needs ColumnName and GridCaption set first, since it copies them into GridInfo; square
        /// brackets are stripped, so "[Code]" becomes DBFieldName "Code". A colWidth of 0 forces
        /// left alignment whatever ColAlignment says, and Position, ReadonlyFlag, FixedWidth and
        /// Visible are always reset to 1, Yes, No and true.
        /// </summary>
        public void SetGridColInfo(int colWidth, HorizontalAlignment ColAlignment = HorizontalAlignment.Left, enumFieldType ColType = enumFieldType.sqlString, string Format = "")
        {
            this.GridInfo.ColWidth = colWidth;
            this.GridInfo.HeaderText = this.GridCaption;
            this.GridInfo.DBFieldName = this.ColumnName.Replace("[", "").Replace("]", "");
            this.GridInfo.FieldType = ColType;
            if (this.GridInfo.ColWidth == 0)
                this.GridInfo.Alignment = HorizontalAlignment.Left;
            else
                this.GridInfo.Alignment = ColAlignment;
            this.GridInfo.Format = Format;
            this.GridInfo.Position = 1;
            this.GridInfo.ReadonlyFlag = YesNoType.Yes;
            this.GridInfo.FixedWidth = YesNoType.No;
            this.GridInfo.Visible = true;
        }
        public string ColumnSQL { get; set; } = string.Empty;
        public string ColumnName { get; set; } = string.Empty;
        public string GridCaption { get; set; } = string.Empty;
        /// <summary>
        /// Starts as a new object, so SetGridColInfo can write to it without a null check.
        /// </summary>
        public TB_GridColumnInfoType GridInfo { get; set; } = new TB_GridColumnInfoType();

    }
}
