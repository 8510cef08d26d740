using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity class for TB_GridColumnInfoType
    /// </summary>
    public class TB_GridColumnInfoType
    {
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public long ID { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string DBFieldName { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string HeaderText { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public enumFieldType FieldType { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string Format { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public int Position { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public int ColWidth { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string WebColWidth { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public YesNoType FixedWidth { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public HorizontalAlignment Alignment { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public enumBuiltInCondition Search_Type { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public bool Search_IsDefault { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public enumSearchCategoryType Search_Category { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public bool IsWideColumn { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public bool IsReferenceField { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string ParameterName { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string MenuName { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public bool IsDisplayingCode { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public enumSummaryType SummaryType { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string URLFormat { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string URLDataField { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public YesNoType ReadonlyFlag { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string Target { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string WebImageHeight { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public enumEditorType EditorType { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public long ColumnHeaderImageID { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public bool IsAlwaysExport { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string WebTooltip { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public bool Visible { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string GenerateWhereFieldName { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public Int64 DefaultConfigFlag { get; set; } // (N:No Export ,Y:Export  ,B:Export as another column of value)
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string FilterString { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public Int64 SortingFlag { get; set; } // (N:None, A:Ascending, D: Descending)
    }
}
