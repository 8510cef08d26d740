/*
 * Represents a bill of materials header with its version, active flag and an optional array of
 * process lines. Underscore-prefixed working values for copying, versioning and routing choices
 * sit beside the table fields. Active defaults to Yes and the strings to empty, while Processes
 * stays null until assigned.
 */
using System;
using System.Drawing;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_MFG_BOM
    {
        #region Table fields
        public long ID { get; set; }
        public string Name { get; set; } = "";
        public string Drawing { get; set; } = "";
        public string DrawingReference { get; set; } = "";
        public long TypeID { get; set; }
        public long ProductID { get; set; }
        public int Version { get; set; }
        public string Notes { get; set; } = "";
        public int DefaultEntry { get; set; }
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public DateTime LastUpdated { get; set; }
        public string YearText { get; set; } = "";
        #endregion

        #region Product process lines
        /// <summary>
        /// This array is null, not empty, until a caller assigns it, so code that walks the lines
        /// must check for null first.
        /// </summary>
        public cls_MFG_BOMProcess[] Processes { get; set; }
        #endregion

        #region Hidden
        public long _OriginalID { get; set; }
        public int _OriginalVersion { get; set; }
        public bool _IncludedInRouting { get; set; }//was  _IncludeRouting
        public bool _CopyRouting { get; set; }
        public long _ExistRoutingID { get; set; }
        public string _ExistRoutingIssueNo { get; set; } = "";
        public bool _MakeOldInactive { get; set; }
        /// <summary>
        /// Holds a System.Drawing.Image, which is disposable; the code that assigns it decides its
        /// lifetime.
        /// </summary>
        public Image _ProductImage { get; set; }//was _ProductPicture
        public bool _MakeNewVersion { get; set; }

        public bool _ReplaceWhereUsed { get; set; }

        public long _ProductCustomerID { get; set; }

        public long _ProductCustomerParentID { get; set; }
        #endregion
    }
}
