/*
 * Describes one function entry with its code, description, type, sort position and notes, and
 * ParentID can link it to a parent entry. It derives from cls_Sync. Its attributes mark the data
 * columns as synced, while ID and the underscore-prefixed working fields carry Sync = false.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("Function", IsSync = true, SyncType = "lantaviaSync.cls_Sync")]

    public class cls_Function : cls_Sync
    {
        #region DB FIELDS

        [cls_Sync.Field(Sync = false)]     // ID                        
        public Int64 ID { get; set; } = 0; // Int64 ID
        [cls_Sync.Field(Sync = true)]     // SortingPosition                     
        public Int64 SortingPosition { get; set; } = 0; // Int64 SortingPosition
        [cls_Sync.Field(Sync = true)]     // Code
        public String Code { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = true)]     // Description                         
        public String Description { get; set; } = string.Empty;
        /// <summary>
        /// A new entry defaults to enumFunctionType.Function.
        /// </summary>
        [cls_Sync.Field(Sync = true)]     // Type                       
        public enumFunctionType Type { get; set; } = enumFunctionType.Function;
        [cls_Sync.Field(Sync = true)]     // Notes       
        public String Notes { get; set; } = "";

        /// <summary>
        /// ParentID's attribute names cls_Function itself, so a row refers to another row of the
        /// same type; the default is 0.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Function", GUIDLookup = true, GUIDLookupTable = "Function")]     // ParentID            
        public Int64 ParentID { get; set; } = 0; // Int64 ParentID
        [cls_Sync.Field(Sync = true)]     // LastUpdated                      
        public DateTime LastUpdated { get; set; } // DateTime LastUpdated
        /// <summary>
        /// This is the only field in the class whose attribute sets IgnoreValidation = true.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User", IgnoreValidation = true)]     // UserID           
        public Int64 UserID { get; set; } = 0; // Int64 UserID
        
        /// <summary>
        /// _IsDeleted, _IsExisting and _ParentCode are excluded from sync, and _ParentCode starts
        /// as an empty string.
        /// </summary>
        [cls_Sync.Field(Sync = false)]     // _IsDeleted     
        public bool _IsDeleted { get; set; }

        [cls_Sync.Field(Sync = false)]     // _IsExisting                   
        public YesNoType _IsExisting { get; set; }

        [cls_Sync.Field(Sync = false)]     // _ParentCode  
        public String _ParentCode { get; set; } = string.Empty;
        #endregion
    }
}
