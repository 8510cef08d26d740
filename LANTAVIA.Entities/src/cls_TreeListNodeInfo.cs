using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Tag of a tree list node that is not a menu item; Name is the text shown for it.
    /// </summary>
    public class cls_TreeListNodeInfo
    {
        public string Name { get; set; } = "";
    }
}
