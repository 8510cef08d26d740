/*
 * Entity classes for POS screen configuration share one base, cls_POSAttributeBase, which holds an
 * ID, a reference type and a list of name/value attributes owned by the entity. UpdateAttribute
 * edits that list in memory and flags the entries it touches as Changed. Save later walks only the
 * flagged entries, gives each one the owner's ID where it has none, and calls Save on it; Delete
 * calls Delete on every entry. Each derived class hides the base ReferenceTypeID field behind a
 * property, so it can carry its own cls_Sync metadata while reading and writing the same stored
 * value.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("POSAttribute", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_POSAttribute : cls_POSAttributeBase
    {
        /// <summary>
        /// ReferenceID holds the owner's ID, and its sync metadata names ReferenceTypeID as the
        /// lookup field.
        /// </summary>
        [cls_Sync.Field(Sync = true, LookUpFieldName = "ReferenceTypeID")]
        public long ReferenceID { get; set; }
        /// <summary>
        /// Set by UpdateAttribute and read by the owner's Save to pick which entries to save;
        /// excluded from sync.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public bool Changed { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string AttributeName { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string AttributeValue { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdated { get; set; }
        /// <summary>
        /// The property only forwards to base.ReferenceTypeID, so both names change one value. The
        /// metadata names a GUID lookup in PARAM against Param.POS_ATTRIBUTE_REFERENCE, matched on
        /// ID and NumField2.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM",
                        DependantClass = "Param.POS_ATTRIBUTE_REFERENCE",
                        LookupTableName = "Param.POS_ATTRIBUTE_REFERENCE",
                        LookupTableFieldName = "ID",
                        LookupReferenceTableFieldName = "NumField2")]
        public new long ReferenceTypeID
        {
            get
            {
                return base.ReferenceTypeID;
            }
            set
            {
                base.ReferenceTypeID = value;
            }
        }

        /// <summary>
        /// Marker naming a table for a class or struct; cls_POSFunction, cls_POSGrid and
        /// cls_POSGroup apply it next to their cls_Sync.Table attribute. With the parameterless
        /// constructor, Name stays null.
        /// </summary>
        [AttributeUsage(AttributeTargets.Class | AttributeTargets.Struct)]
        public class Table : Attribute
        {
            public string Name;

            public Table()
            {
            }
            public Table(string tableName)
            {
                Name = tableName;
            }
        }
    }
    public abstract class cls_POSAttributeBase : cls_Sync
    {
        private long _ID;
        [cls_Sync.Field(Sync = false)]
        public long ID
        {
            get
            {
                return _ID;
            }
            set
            {
                _ID = value;
            }
        }
        /// <summary>
        /// Single stored value behind every derived class's ReferenceTypeID property.
        /// </summary>
        public long ReferenceTypeID;
        [cls_Sync.Field(Sync = false)]
        public List<cls_POSAttribute> AttributeList { get; set; } = new List<cls_POSAttribute>();

        /// <summary>
        /// An entry with ReferenceID 0 takes the owner's current ID before it is saved, so the
        /// owner's ID must be set first. For example, with owner ID 42, a new entry with
        /// ReferenceID 0 is saved with 42, while an entry with ReferenceID 7 keeps 7. Always
        /// returns null.
        /// </summary>
        public object Save()
        {
            foreach (var x in AttributeList.Where(f => f.Changed))
            {
                if (x.ReferenceID == 0)
                {
                    x.ReferenceID = ID;
                }
                x.Save();
            }
            return null;
        }
        /// <summary>
        /// Covers every entry, changed or not, and leaves AttributeList itself as it is; always
        /// returns null.
        /// </summary>
        public object Delete()
        {
            foreach (var attribute in AttributeList)
            {
                attribute.Delete();
            }

            return null;
        }
        /// <summary>
        /// Matches the first entry by name, treating null and empty names as equal. With no match,
        /// it adds a new entry flagged Changed that carries the owner's ReferenceTypeID. With a
        /// match, it flags the entry only when the value really differs, again treating null as
        /// empty, so writing "" over a null value changes nothing. The ReferenceID argument is used
        /// only for new entries.
        /// </summary>
        public object UpdateAttribute(string Name, string Value, long ReferenceID)
        {
            var attribute = AttributeList.ToList().Where(f => (f.AttributeName ?? "") == (Name ?? "")).FirstOrDefault();

            if (attribute == null)
            {
                var newAttribute = new cls_POSAttribute
                {
                    AttributeName = Name,
                    AttributeValue = Value,
                    ReferenceID = ReferenceID,
                    ReferenceTypeID = ReferenceTypeID,
                    Changed = true,
                };

                AttributeList.Add(newAttribute);
            }
            else
            {
                if ((attribute.AttributeValue ?? "") != (Value ?? ""))
                {
                    attribute.AttributeValue = Value;
                    attribute.Changed = true;
                }
            }

            return null;
        }
        /// <summary>
        /// Follows the same add-or-update rule as the string overload, but stores the font as its
        /// name, point size and integer FontStyle joined by |. For example, Arial at 10 points,
        /// bold, gives "Arial|10|1". A null font throws on the first line.
        /// </summary>
        public object UpdateAttribute(string Name, Font Value, long ReferenceID)
        {
            var fontStyleValue = (int)Value.Style;
            // SizeInPoints is formatted with the current culture, so a size such as 8.25 may be
            // written as "8,25" on some systems and then compare as a different value.
            var fontAttributeValue = Value.Name + "|" + Value.SizeInPoints.ToString() + "|" + fontStyleValue.ToString();
            var attribute = AttributeList.ToList().Where(f => (f.AttributeName ?? "") == (Name ?? "")).FirstOrDefault();

            if (attribute == null)
            {
                var newAttribute = new cls_POSAttribute
                {
                    AttributeName = Name,
                    AttributeValue = fontAttributeValue,
                    ReferenceID = ReferenceID,
                    ReferenceTypeID = ReferenceTypeID,
                    Changed = true,
                };

                AttributeList.Add(newAttribute);
            }
            else
            {
                if ((attribute.AttributeValue ?? "") != (fontAttributeValue ?? ""))
                {
                    attribute.AttributeValue = fontAttributeValue;
                    attribute.Changed = true;
                }
            }

            return null;
        }
    }
    [cls_Sync.Table("POSClickFunction", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_POSClickFunction : cls_POSAttributeBase
    {
        [cls_Sync.Field(Sync = false)]
        public ePOSObjectState State;
        [cls_Sync.Field(Sync = true, LookUpFieldName = "ReferenceTypeID")]
        public long ReferenceID { get; set; }
        /// <summary>
        /// Hides the base field so that sync metadata can be attached, while keeping a single
        /// stored value in base.ReferenceTypeID. New attributes created by UpdateAttribute copy
        /// that value.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM",
                        DependantClass = "Param.POS_ATTRIBUTE_REFERENCE",
                        LookupTableName = "Param.POS_ATTRIBUTE_REFERENCE",
                        LookupTableFieldName = "ID",
                        LookupReferenceTableFieldName = "NumField2")]
        public new long ReferenceTypeID
        {
            get
            {
                return base.ReferenceTypeID;
            }
            set
            {
                base.ReferenceTypeID = value;
            }
        }
        [cls_Sync.Field(Sync = true)]
        public string ClickFunction { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public long Sequence { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdated { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string ApplyToObject { get; set; } = "";
        /// <summary>
        /// Builds "Sequence. ClickFunction" and adds the target in brackets when one is set. For
        /// example, Sequence 3, ClickFunction "Open" and ApplyToObject "btnOk" give "3. Open
        /// (btnOk)"; with an empty ApplyToObject the result is "3. Open".
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public string FullDescription
        {
            get
            {
                String description = Sequence.ToString() + ". ";
                description = description + ClickFunction;
                if (!String.IsNullOrEmpty(ApplyToObject))
                {
                    description = description + " (" + ApplyToObject + ")";
                }
                return description;
            }
        }

    }
    [cls_Sync.Table("POSDataBinding", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_POSDataBinding : cls_POSAttributeBase
    {
        /// <summary>
        /// Here ReferenceID is a public field rather than a property, but it has the same sync
        /// metadata as in cls_POSAttribute.
        /// </summary>
        [cls_Sync.Field(Sync = true, LookUpFieldName = "ReferenceTypeID")]
        public long ReferenceID;
        [cls_Sync.Field(Sync = true)]
        public string ReferencePropertyName { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string BindingDataSource { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string BindingMember { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdated { get; set; }
        [cls_Sync.Field(Sync = false)]
        public ePOSObjectState State { get; set; }
        /// <summary>
        /// For example, "Text", "Order" and "Total" give "Text --&gt; Order.Total"; a null part is
        /// added as empty text.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public string FullDescription
        {
            get
            {
                return ReferencePropertyName + " --> " + BindingDataSource + "." + BindingMember;
            }
        }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM",
                        DependantClass = "Param.POS_ATTRIBUTE_REFERENCE",
                        LookupTableName = "Param.POS_ATTRIBUTE_REFERENCE",
                        LookupTableFieldName = "ID",
                        LookupReferenceTableFieldName = "NumField2")]
        public new long ReferenceTypeID
        {
            get
            {
                return base.ReferenceTypeID;
            }
            set
            {
                base.ReferenceTypeID = value;
            }
        }
    }
    [cls_Sync.Table("POSFunction", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    [cls_POSAttribute.Table("POSFunction")]
    public class cls_POSFunction : cls_POSAttributeBase
    {
        /// <summary>
        /// Holds the owning group's ID, with a GUID lookup in the POSGroup table and cls_POSGroup
        /// named as the dependant class.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_POSGroup", GUIDLookup = true, GUIDLookupTable = "POSGroup")]
        public long POSGroupID;
        [cls_Sync.Field(Sync = true)]
		public string Name { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string Description { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public List<cls_POSClickFunction> ClickFunctionList { get; set; } = new List<cls_POSClickFunction>();
        [cls_Sync.Field(Sync = false)]
        public List<cls_POSDataBinding> DataBindingList { get; set; } = new List<cls_POSDataBinding>();
        [cls_Sync.Field(Sync = false)]
        public string ShortcutKey { get; set; } = "";
        /// <summary>
        /// Unlike the attribute, click function and binding classes, this entity does not sync the
        /// reference type, though the property still forwards to the base field.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public new long ReferenceTypeID
        {
            get
            {
                return base.ReferenceTypeID;
            }
            set
            {
                base.ReferenceTypeID = value;
            }
        }
    }
    [cls_Sync.Table("POSGrid", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    [cls_POSAttribute.Table("POSGrid")]
    public class cls_POSGrid : cls_POSAttributeBase
    {
        /// <summary>
        /// Unlike in cls_POSFunction, Name, Description and SQLStatementName are public fields
        /// here, not properties.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public string SQLStatementName = "";
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_POSGroup", GUIDLookup = true, GUIDLookupTable = "POSGroup")]
        public long POSGroupID;
        [cls_Sync.Field(Sync = true)]
        public string Name = "";
        [cls_Sync.Field(Sync = true)]
        public string Description = "";
        [cls_Sync.Field(Sync = false)]
        public List<cls_POSClickFunction> ClickFunctionList { get; set; } = new List<cls_POSClickFunction>();
        [cls_Sync.Field(Sync = false)]
        public List<cls_POSDataBinding> DataBindingList { get; set; } = new List<cls_POSDataBinding>();
        [cls_Sync.Field(Sync = false)]
        public new long ReferenceTypeID
        {
            get
            {
                return base.ReferenceTypeID;
            }
            set
            {
                base.ReferenceTypeID = value;
            }
        }
    }
    [cls_Sync.Table("POSGroup", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    [cls_POSAttribute.Table("POSGroup")]
    public class cls_POSGroup : cls_POSAttributeBase
    {
        public const string UNNAMED_GROUP = "(unnamed group)";
        [cls_Sync.Field(Sync = true)]
        public string Name { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string Description { get; set; } = "";
        /// <summary>
        /// DataBindingList and PreviousGroupName have no cls_Sync.Field attribute, unlike the other
        /// members.
        /// </summary>
        public List<cls_POSDataBinding> DataBindingList { get; set; } = new List<cls_POSDataBinding>();
        public string PreviousGroupName { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public long POSScreenID { get; set; }
        [cls_Sync.Field(Sync = false)]
        public new long ReferenceTypeID
        {
            get
            {
                return base.ReferenceTypeID;
            }
            set
            {
                base.ReferenceTypeID = value;
            }
        }
        /// <summary>
        /// Returns UNNAMED_GROUP when Name is null or empty, so there is always some text to show;
        /// otherwise returns Name unchanged.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public string DisplayName
        {
            get
            {
                if (String.IsNullOrEmpty(Name))
                {
                    return UNNAMED_GROUP;
                }
                else
                {
                    return Name;
                }
            }
        }
    }
}
