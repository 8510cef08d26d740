/*
 * Base for sync entities, and home of the metadata types that describe them. An entity carries a
 * Table attribute naming its table and sync settings, and a Field attribute on each member saying
 * whether it syncs and how it is looked up. ClassField, DependantClass and ClassFieldError hold
 * that per-member information and any problems found. SyncFilter holds a field-and-value pair, and
 * SyncResult with its wrapper carries a sync outcome. Every entity inherits the GUID sync key, a
 * VersionNo kept out of sync, and change notification.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq.Expressions;
using LANTAVIA.Enums;
using System.ComponentModel;

namespace LANTAVIA.Entities
{
	[Serializable]
	public class cls_Sync : INotifyPropertyChanged
    {
        //------ Attributes Class ------

        /// <summary>
        /// Attribute that will identify if the class will participate in sync
        /// </summary>
        public class Table : Attribute
        {
            public string Name { get; set; }
            public string SyncType { get; set; }            
            public bool IsSync { get; set; }
            public string ClassLevelDependants { set; get; }

            /// <summary>
            /// The table name is the only constructor argument. SyncType, IsSync and
            /// ClassLevelDependants are set as named arguments, as the entities do.
            /// </summary>
            public Table(string tablename)
            {
                Name = tablename;
            }
        }

        /// <summary>
        /// Attribute that will identify how to sync each field
        /// </summary>
        public class Field : Attribute
        {
            /// <summary>
            /// These are public fields, so they can be set as named attribute arguments; any flag
            /// left unset is false and any string is empty. Neither Field nor Table declares
            /// AttributeUsage, so each may go on any target, only once, and is inherited.
            /// </summary>
            public bool Sync;
            public bool SyncKey;
            public bool LastSync;
            public bool GUIDLookup;
            public string GUIDLookupTable = "";
            public string DependantClass = "";
            public bool UseParentFilter;
            public bool FilterIncludeUnlinked;
            public bool IgnoreValidation;
            /// <summary>
            /// Used where the column name differs from the member name, as cls_Error maps ErrorMsg
            /// to Error.
            /// </summary>
            public string DBFieldName = "";
            public string DBFieldDataType = "";
            /// <summary>
            /// Names another member of the same entity, as cls_Email's ReferenceID names
            /// ReferenceType.
            /// </summary>
            public string LookUpFieldName = "";
            public string LookupTableName = "";
            public string LookupTableFieldName = "";
            public string LookupReferenceTableFieldName = "";
            public string FilterName = ""; // this is used to give a name to the filter used to enabled alike filters
        }
               
        public class SyncRequestHeader
        {
            public string Name;
            public string Value;
        }

        public class SyncResultWrapper
        {
            /// <summary>
            /// Holds a single result in its Data field.
            /// </summary>
            public cls_Sync.SyncResult Data;
        }

        public class SyncResult
        {
            public Guid GUID;
            public bool IsSuccessful;
            public string Message;
            public string SQL;
            public DataSet Data;
            public Guid LastSyncGUID;
            public long LastSyncID;
            /// <summary>
            /// Starts as an empty list, while Data, Message and SQL start null until set.
            /// </summary>
            public List<Guid> SyncResultGUIDs = new List<Guid>();
        }

        /// <summary>
        /// The class will be created for each field on an sync entity, it will hold the
        /// required information in order to look up the corresponding field in the database
        /// </summary>
        public class ClassField
        {
            public string Name;
            public Type FieldType;
            public Field FieldAttributes;
            private List<DependantClass> _dependantClasses;
            private List<ClassFieldError> _classFieldErrors;

            public List<DependantClass> DependantClasses
            {
                get
                {
                    return _dependantClasses;
                }
                set
                {
                    _dependantClasses = value;
                }
            }
            public List<ClassFieldError> ClassFieldErrors
            {
                get
                {
                    return _classFieldErrors;
                }
            }

            /// <summary>
            /// Both lists are created here. DependantClasses can still be replaced, even with null,
            /// through its setter, while errors can only be appended through AddError.
            /// </summary>
            public ClassField()
            {
                _classFieldErrors = new List<ClassFieldError>();
                _dependantClasses = new List<DependantClass>();
            }

            public void AddError(ClassFieldError fieldError)
            {
                _classFieldErrors.Add(fieldError);
            }
        }

        /// <summary>
        /// Error class that identify a problem with the class field
        /// </summary>
        public class ClassFieldError
        {
            private string _message;
            private ErrorType _errorType;

            public string Message
            {
                get
                {
                    return _message;
                }
                set
                {
                    _message = value;
                }
            }

            public ErrorType ErrorType
            {
                get
                {
                    return _errorType;
                }
                set
                {
                    _errorType = value;
                }
            }
        }

        public class DependantClass
        {
            private string _name;
            public string Name
            {
                get
                {
                    return _name;
                }
                set
                {
                    _name = value;
                }
            }
        }

        public class SyncFilter
        {
            private string _fieldName;
            private string _value;
            

            public string FieldName
            {
                get
                {
                    return _fieldName;
                }
                set
                {
                    _fieldName = value;
                }
            }

            public string Value
            {
                get
                {
                    return _value;
                }
                set
                {
                    _value = value;
                }
            }

            /// <summary>
            /// Lets FieldName and Value be set afterwards; both start null.
            /// </summary>
            public SyncFilter()
            {
            }

            public SyncFilter(string fieldName, string value)
            {
                FieldName = fieldName;
                Value = value;
            }
        }

        //------ Attributes ------
        [Field(Sync = true, SyncKey = true)]
        public Guid GUID;

        /// <summary>
        /// Inherited by every entity but excluded from sync. The GUID above is the synced key and
        /// stays Guid.Empty until assigned.
        /// </summary>
        [Field(Sync = false)]
        public long VersionNo;

        public event PropertyChangedEventHandler PropertyChanged;
		/// <summary>
		/// Raises PropertyChanged with the given property name, and the null-conditional call does
		/// nothing when there are no subscribers. The method has the same name as the delegate
		/// type, which C# allows.
		/// </summary>
		public void PropertyChangedEventHandler(string name)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
		}

	}

}
