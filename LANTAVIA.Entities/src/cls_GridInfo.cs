/*
 * Describes one grid column: its data field, header text, position and width, alignment and
 * format, search behaviour, summary type, editor type, web display settings and link formatting.
 * It derives from cls_Sync. Every property except ID and _IsDeleted is marked Sync = true, and the
 * class holds settings only, with no methods.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("GridInfo", IsSync = true, SyncType = "lantaviaSync.cls_Sync")]
    public class cls_GridInfo : cls_Sync
    {
        #region DB Fields

        [cls_Sync.Field(Sync = false)]     // ID                        
        public Int64 ID { get; set; } = 0; // Int64 ID
        [cls_Sync.Field(Sync = true)]     // Name                                  
        public String Name { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // DBFieldName                                  
        public String DBFieldName { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // HeaderText                                 
        public String HeaderText { get; set; } = "";
        /// <summary>
        /// The Int32 settings here have no initializer and start at 0; they are plain integers with
        /// no enum in this class to name their values.
        /// </summary>
        [cls_Sync.Field(Sync = true)]     // FieldType                                 
        public Int32 FieldType { get; set; } // Int FieldType
        [cls_Sync.Field(Sync = true)]     // Position                                  
        public Int32 Position { get; set; } // Int Position
        /// <summary>
        /// ColWidth is an Int32, while WebColWidth and WebImageHeight are strings, so web sizes are
        /// stored as text rather than numbers.
        /// </summary>
        [cls_Sync.Field(Sync = true)]     // ColWidth                             
        public Int32 ColWidth { get; set; } // Int ColWidth
        /// <summary>
        /// FixedWidth and ReadonlyFlag use YesNoType, while similar flags such as IsWideColumn,
        /// IsReferenceField and IsAlwaysExport are Int32, so the two kinds are set and compared
        /// differently.
        /// </summary>
        [cls_Sync.Field(Sync = true)]     // FixedWidth                              
        public YesNoType FixedWidth { get; set; } // Int FixedWidth
        [cls_Sync.Field(Sync = true)]     // Alignment                              
        public Int32 Alignment { get; set; } // Int Alignment
        [cls_Sync.Field(Sync = true)]     // Format                                  
        public String Format { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // WebColWidth                                  
        public String WebColWidth { get; set; } = "";
        /// <summary>
        /// Search_Type, Search_IsDefault and Search_Category belong together by name, and each
        /// starts at 0.
        /// </summary>
        [cls_Sync.Field(Sync = true)]     // Search_Type                              
        public Int32 Search_Type { get; set; } // Int Search_Type
        [cls_Sync.Field(Sync = true)]     // Search_IsDefault                              
        public Int32 Search_IsDefault { get; set; } // Int Search_IsDefault
        [cls_Sync.Field(Sync = true)]     // Search_Category                              
        public Int32 Search_Category { get; set; } // Int Search_Category
        [cls_Sync.Field(Sync = true)]     // IsWideColumn                              
        public Int32 IsWideColumn { get; set; } // Int IsWideColumn
        [cls_Sync.Field(Sync = true)]     // IsReferenceField                              
        public Int32 IsReferenceField { get; set; } // Int IsReferenceField
        [cls_Sync.Field(Sync = true)]     // ParameterName                                  
        public String ParameterName { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // IsDisplayingCode                              
        public Int32 IsDisplayingCode { get; set; } // Int IsDisplayingCode
        [cls_Sync.Field(Sync = true)]     // SummaryType                              
        public Int32 SummaryType { get; set; } // Int SummaryType
        [cls_Sync.Field(Sync = true)]     // ReadonlyFlag                             
        public YesNoType ReadonlyFlag { get; set; } // Int ReadonlyFlag
        [cls_Sync.Field(Sync = true)]     // MenuName                                  
        public String MenuName { get; set; } = "";
        /// <summary>
        /// URLFormat and URLDataField start empty, while Target below has no initializer and stays
        /// null until set.
        /// </summary>
        [cls_Sync.Field(Sync = true)]     // URLFormat                                  
        public String URLFormat { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // URLDataField                                  
        public String URLDataField { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // Target                                  
        public String Target { get; set; } //String Target
        [cls_Sync.Field(Sync = true)]     // WebImageHeight                                  
        public String WebImageHeight { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // WebTooltip                                  
        public String WebTooltip { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // EditorType                              
        public Int32 EditorType { get; set; } //Int EditorType
        /// <summary>
        /// ColumnHeaderImageID is the only property here whose attribute names a dependent class
        /// and a lookup table.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "Images", DependantClass = "cls_Images")]     // ColumnHeaderImageID               
        public Int64 ColumnHeaderImageID { get; set; } = 0;
        [cls_Sync.Field(Sync = true)]     // IsAlwaysExport                              
        public Int32 IsAlwaysExport { get; set; } //Int IsAlwaysExport
        /// <summary>
        /// Like Target, GenerateWhereFieldName has no initializer and is null on a new instance.
        /// </summary>
        [cls_Sync.Field(Sync = true)]     // GenerateWhereFieldName                                  
        public String GenerateWhereFieldName { get; set; } //String GenerateWhereFieldName
        // 18SEP2010: fields added for new grid found in TaxLines SelectList function
        [cls_Sync.Field(Sync = false)]     // _IsDeleted                      
        public bool _IsDeleted { get; set; }
        #endregion

    }
}
