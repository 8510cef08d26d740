using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [Param] table: a coded value of a parameter list, with its numbered text,
    /// number, flag and date fields (those a sync of the list copies marked cls_Sync.Field).
    /// GetTextField, GetNumfield, GetFlagField and GetDateField read those fields by number,
    /// counting from 1.
    /// </summary>
    public class cls_Param
    {
        public long ID { get; set; }
        [cls_Sync.Field(Sync = true)] public string Param { get; set; } = "";
        [cls_Sync.Field(Sync = true)] public string Code { get; set; } = "";
        [cls_Sync.Field(Sync = true)] public string Description { get; set; } = "";
        [cls_Sync.Field(Sync = true)] public string TextField1 { get; set; } = "";
        [cls_Sync.Field(Sync = true)] public string TextField2 { get; set; } = "";
        [cls_Sync.Field(Sync = true)] public string TextField3 { get; set; } = "";
        [cls_Sync.Field(Sync = true)] public string TextField4 { get; set; } = "";
        [cls_Sync.Field(Sync = true)] public string TextField5 { get; set; } = "";
        [cls_Sync.Field(Sync = true)] public double NumField1 { get; set; }
        [cls_Sync.Field(Sync = true)] public double NumField2 { get; set; }
        [cls_Sync.Field(Sync = true)] public double NumField3 { get; set; }
        [cls_Sync.Field(Sync = true)] public double NumField4 { get; set; }
        [cls_Sync.Field(Sync = true)] public double NumField5 { get; set; }
        [cls_Sync.Field(Sync = true)] public double NumField6 { get; set; }
        [cls_Sync.Field(Sync = true)] public double NumField7 { get; set; }
        [cls_Sync.Field(Sync = true)] public double NumField8 { get; set; }
        [cls_Sync.Field(Sync = true)] public double NumField9 { get; set; }
        [cls_Sync.Field(Sync = true)] public double NumField10 { get; set; }
        [cls_Sync.Field(Sync = true)] public double NumField11 { get; set; }
        [cls_Sync.Field(Sync = true)] public double NumField12 { get; set; }
        [cls_Sync.Field(Sync = true)] public double NumField13 { get; set; }
        [cls_Sync.Field(Sync = true)] public double NumField14 { get; set; }
        [cls_Sync.Field(Sync = true)] public YesNoType FlagField1 { get; set; }
        [cls_Sync.Field(Sync = true)] public YesNoType FlagField2 { get; set; }
        [cls_Sync.Field(Sync = true)] public YesNoType FlagField3 { get; set; }
        [cls_Sync.Field(Sync = true)] public YesNoType FlagField4 { get; set; }
        [cls_Sync.Field(Sync = true)] public YesNoType FlagField5 { get; set; }
        [cls_Sync.Field(Sync = true)] public YesNoType FlagField6 { get; set; }
        [cls_Sync.Field(Sync = true)] public DateTime DateField1 { get; set; }
        [cls_Sync.Field(Sync = true)] public DateTime DateField2 { get; set; }
        public string Password { get; set; } = "";
        public int IsModified { get; set; }
        [cls_Sync.Field(Sync = true)] public string RowBackColour { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public long UserID { get; set; }

        /// <summary>
        /// TextField1 to TextField5 by number; "" for a number with no field.
        /// </summary>
        public string GetTextField(int iField)
        {
            return (string)FieldValue("TextField", iField) ?? "";
        }

        /// <summary>
        /// NumField1 to NumField14 by number; 0 for a number with no field.
        /// </summary>
        public double GetNumfield(int iField)
        {
            object oValue = FieldValue("NumField", iField);
            return oValue == null ? 0 : (double)oValue;
        }

        /// <summary>
        /// FlagField1 to FlagField6 by number, as 0 or 1; 0 for a number with no field.
        /// </summary>
        public int GetFlagField(int iField)
        {
            object oValue = FieldValue("FlagField", iField);
            return oValue == null ? 0 : (int)(YesNoType)oValue;
        }

        /// <summary>
        /// DateField1 and DateField2 by number; DateTime.MinValue for a number with no field.
        /// </summary>
        public DateTime GetDateField(int iField)
        {
            object oValue = FieldValue("DateField", iField);
            return oValue == null ? DateTime.MinValue : (DateTime)oValue;
        }

        private object FieldValue(string sPrefix, int iField)
        {
            var pinField = typeof(cls_Param).GetProperty(sPrefix + iField);
            return pinField == null ? null : pinField.GetValue(this);
        }
    }
}
