/*
 * Stores help text for a named control: a default text, a client-specific text, a customisation
 * marker and who last changed it. It derives from cls_Sync, marks ID as not synced and every other
 * property as synced, and has no behaviour.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("HelpText", IsSync = true, SyncType = "lantaviaSync.cls_Sync")]
    public class cls_HelpText : cls_Sync
    {
        // Added attributes to implement sync in Entities project
        #region DB Fields

        [cls_Sync.Field(Sync = false)]     // ID                      
        public Int64 ID { get; set; } = 0; // Int64 ID
        [cls_Sync.Field(Sync = true)]     // ControlName                        
        public String ControlName { get; set; } = "";
        /// <summary>
        /// The two texts are separate properties, and this class does not choose between them.
        /// </summary>
        [cls_Sync.Field(Sync = true)]     // lantaviaDefault                      
        public String lantaviaDefault { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // lantaviaClientSpecific                      
        public String lantaviaClientSpecific { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // CustomisedByClient                 
        public String CustomisedByClient { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // LastUpdated                      
        public DateTime LastUpdated { get; set; } //DateTime LastUpdated
        /// <summary>
        /// Unlike UserID in several other synced classes, LastUserId's attribute names no dependent
        /// class or lookup table.
        /// </summary>
        [cls_Sync.Field(Sync = true)]     // LastUserId                      
        public Int64 LastUserId { get; set; } = 0; // Int64 LastUserId      
        
        #endregion
    }
}
