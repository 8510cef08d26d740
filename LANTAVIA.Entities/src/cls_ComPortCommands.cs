/*
 * Describes one stored serial-port command: its port settings, the message to send and a buffer
 * size, with audit fields. It derives from cls_Sync and has no logic of its own. Its cls_Sync
 * attributes only mark each property as synced or not, so any effect comes from whatever code
 * reads them.
 */
using LANTAVIA.Enums;
using System;


namespace LANTAVIA.Entities
{
    /// <summary>
    /// Its SyncType names LANTAVIA.Entities.cls_Sync, the same type this class derives from.
    /// </summary>
    [cls_Sync.Table("ComPortCommands", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_ComPortCommands : cls_Sync
    {
        /// <summary>
        /// ID is the only property here marked Sync = false.
        /// </summary>
        [cls_Sync.Field(Sync = false)]     // ID                         
        public Int64 ID { get; set; } = 0;
        [cls_Sync.Field(Sync = true)]     // BufferSize           
        public Int32 BufferSize { get; set; } = 0;
        [cls_Sync.Field(Sync = true)]     // Code               
        public String Code { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // Description       
        public String Description { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // ComPort       
        public String ComPort { get; set; } = "";
        /// <summary>
        /// Baud rate, data bits, parity and stop bits are kept as strings here, unlike the int
        /// fields of cls_CashDrawerSettings, so they must be converted before numeric use.
        /// </summary>
        [cls_Sync.Field(Sync = true)]     // BaudRate       
        public String BaudRate { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // Databits       
        public String Databits { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // Parity       
        public String Parity { get; set; } = "" ;
        [cls_Sync.Field(Sync = true)]     // StopBits       
        public String StopBits { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // ComMessage       
        public String ComMessage { get; set; } = "";
        /// <summary>
        /// UserID is the only property whose attribute names a dependent class and a lookup table.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]     // UserID                  
        public Int64 UserID { get; set; } = 0;
        [cls_Sync.Field(Sync = true)]     // Active                     
        public YesNoType Active { get; set; } = YesNoType.Yes;
        [cls_Sync.Field(Sync = true)]     // LastUpdated              
        public DateTime LastUpdated { get; set; }
        [cls_Sync.Field(Sync = true)]     // Created                     
        public DateTime Created { get; set; }

    }
}
