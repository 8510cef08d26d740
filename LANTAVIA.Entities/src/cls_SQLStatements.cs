/*
 * Stores a named SQL statement with its ordering, title, notes and display options, and reports
 * whether the notes have really changed. It derives from cls_Sync, marks ID and _OriginalNotes as
 * not synced, and implements ICloneable through a shallow copy. NotesChanged compares
 * _OriginalNotes with Notes, so _OriginalNotes has to hold the earlier value before that check
 * means anything.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("SQL_Statements", IsSync = true, SyncType = "lantaviaSync.cls_Sync")]

    public class cls_SQLStatements : cls_Sync, ICloneable
    {

        // Added attributes to implement sync in Entities project
        #region DB Fields

        [cls_Sync.Field(Sync = false)]     // ID                              
        public Int64 ID { get; set; } = 0; // Int64 ID
        [cls_Sync.Field(Sync = true)]     // Name              
        public String Name { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = true)]     // SQL_Statement              
        public string SQL_Statement { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = true)]     // Order_By              
        public string Order_By { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = true)]     // ManualList                        
        public YesNoType ManualList { get; set; } = YesNoType.No;
        [cls_Sync.Field(Sync = true)]     // Notes              
        public string Notes { get; set; } = string.Empty;

        [cls_Sync.Field(Sync = true)]     // Title              
        public string Title { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = true)]     // LastUpdated                     
        public DateTime LastUpdated { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]     // UserID                
        public Int64 UserID { get; set; } = 0; // Int64 UserID
        [cls_Sync.Field(Sync = true)]     // IncludeSummary              
        public YesNoType IncludeSummary { get; set; } = YesNoType.No;
        [cls_Sync.Field(Sync = true)]     // IsModified             
        public YesNoType IsModified { get; set; } = YesNoType.No;
        [cls_Sync.Field(Sync = true)]     // PreventInstantSearch              
        public YesNoType PreventInstantSearch { get; set; } = YesNoType.No;
        [cls_Sync.Field(Sync = true)]     // DontAutoResize                        
        public YesNoType DontAutoResize { get; set; } = YesNoType.No;
        [cls_Sync.Field(Sync = true)]     // AllowSavingColumns                     
        public YesNoType AllowSavingColumns { get; set; } = YesNoType.No;

        /// <summary>
        /// This is the unsynced baseline used only by NotesChanged, and it starts empty.
        /// </summary>
        [cls_Sync.Field(Sync = false)]     // _OriginalNotes              
        public string _OriginalNotes { get; set; } = string.Empty;  //String _OriginalNotes                
        
        #endregion

        /// <summary>
        /// Returns false when the two notes differ only in spaces and periods. For example, "Run
        /// daily." and "Run  daily" both reduce to "Rundaily", giving false, while "Run weekly"
        /// reduces to "Runweekly" and gives true.
        /// </summary>
        public bool NotesChanged()
        {
            // Both strings must be non-null because Replace is called on each. The == comparison
            // is ordinal and case-sensitive, so "a" against "A" counts as a change.
            if (_OriginalNotes.Replace(" ", "").Replace(".", "") == Notes.Replace(" ", "").Replace(".", ""))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// MemberwiseClone copies each field into a new object, and any reference-type fields,
        /// including inherited ones, are shared with the copy. It returns object, so callers cast
        /// the result to cls_SQLStatements.
        /// </summary>
        public object Clone()
        {
            return this.MemberwiseClone();
        }

        
    }
}
