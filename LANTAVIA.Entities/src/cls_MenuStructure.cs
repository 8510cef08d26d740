/*
 * One node of a menu tree: ParentID links it to its parent, SortingPosition orders it among
 * siblings, and Level holds its depth. The _Orig members hold a second parent and position beside
 * the current ones, next to new, modified and moved flags.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [MenuStructure] table.
    /// </summary>
    public class cls_MenuStructure
    {
        public long ID { get; set; }
        public Guid GUID { get; set; }
        public enumLANTAVIAMenuItemType MenuItemTypeEnum { get; set; }
        public string MenuName { get; set; } = "";
        public long CustomDocumentID { get; set; }
        public bool _IsModified { get; set; }
        public bool _PositionChanged { get; set; }
        public string Description { get; set; } = "";
        public int SortingPosition { get; set; }
        public long ParentID { get; set; }
        public DateTime LastUpdated { get; set; }
        public string LastNTUserName { get; set; } = "";
        public long LastUpdatedID { get; set; }
        /// <summary>
        /// Active and SuperUserOnly are not initialised, so a new row holds YesNoType's zero member
        /// for both.
        /// </summary>
        public YesNoType Active { get; set; }
        public YesNoType SuperUserOnly { get; set; }
        public int Level { get; set; }
        public long CustomCreatedByID { get; set; }
        public DateTime CustomDateCreated { get; set; }
        public long CustomUpdatedByID { get; set; }
        public DateTime CustomDateUpdated { get; set; }
        public string SearchField1Text { get; set; } = "";
        public long ImageNameID { get; set; }
        /// <summary>
        /// Nothing in this class keeps _OrigSortingPosition or _OrigParentID in step with
        /// SortingPosition and ParentID.
        /// </summary>
        public int _OrigSortingPosition { get; set; }
        public long _OrigParentID { get; set; }
        public bool _IsNew { get; set; }
        public string _DecryptedMenuName { get; set; } = "";
    }
}
