/*
 * Defines a function group and the link rows that assign functions to groups. cls_FunctionGroup
 * holds the group's code, description, notes, timestamps and flags. cls_Function_FunctionGroup
 * holds only a FunctionID and a FunctionGroupID, one row per pairing, so this class puts no limit
 * on how many groups a function joins. Both classes derive from cls_Sync and mark ID as not
 * synced.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("FunctionGroup", IsSync = true, SyncType = "lantaviaSync.cls_Sync")]
    public class cls_FunctionGroup : cls_Sync
    {
        // Added attributes to implement sync in Entities project
        #region DB Fields

        [cls_Sync.Field(Sync = false)]     // ID                      
        public Int64 ID { get; set; } = 0; // Int64 ID         
        [cls_Sync.Field(Sync = true)]     // Code                      
        public String Code { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // Description              
        public String Description { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // Notes                      
        public String Notes { get; set; } = "";        
        /// <summary>
        /// Neither timestamp has an initializer, so both start at DateTime.MinValue.
        /// </summary>
        [cls_Sync.Field(Sync = true)]     // CreatedDateTime                      
        public DateTime CreatedDateTime { get; set; }        
        [cls_Sync.Field(Sync = true)]     // LastUpdatedDateTime                      
        public DateTime LastUpdatedDateTime { get; set; }         
        [cls_Sync.Field(Sync = true)]     // Active                       
        public YesNoType Active { get; set; } = YesNoType.Yes;
        /// <summary>
        /// IsWebGroup is an Int32 flag starting at 0, unlike Active, which uses YesNoType and
        /// starts at Yes.
        /// </summary>
        [cls_Sync.Field(Sync = true)]     // IsWebGroup             
        public Int32 IsWebGroup { get; set; } = 0; //16FEB2014: int IsWebGroup;        
        #endregion
    }

    [cls_Sync.Table("Function_FunctionGroup", IsSync = true, SyncType = "lantaviaSync.cls_Sync")]
    public class cls_Function_FunctionGroup : cls_Sync
    {
        // Added attributes to implement sync in Entities project
        #region DB Fields

        [cls_Sync.Field(Sync = false)]     // ID                          
        public Int64 ID { get; set; } = 0; // Int64 ID
        /// <summary>
        /// FunctionID and FunctionGroupID each name their related class and lookup table in their
        /// attributes, which ties one link row to one cls_Function and one cls_FunctionGroup.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Function", GUIDLookup = true, GUIDLookupTable = "Function")]     // FunctionID          
        public Int64 FunctionID { get; set; } = 0; //Int64 FunctionID
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_FunctionGroup", GUIDLookup = true, GUIDLookupTable = "FunctionGroup")]     // FunctionGroupID           
        public Int64 FunctionGroupID { get; set; } = 0; //Int64 FunctionGroupID

        #endregion
    }
}
