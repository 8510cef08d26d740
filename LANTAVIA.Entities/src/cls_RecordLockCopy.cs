/*
 * Record lock data that can be cloned and compared, where equality looks only at what is locked
 * and by which user.
 */
using System;

namespace LANTAVIA.Entities
{              
    public class cls_RecordLockCopy : ICloneable, IEquatable<cls_RecordLockCopy>
    {
        public long        ID;
        public long        RefTypeID;
        public long        ReferenceID;
        public string      ReferenceCode = "";
        public DateTime    WhenSet;                                          
        public long        UserID;
        public string      SessionName;
        public int         IsDisconnected;
        public DateTime    DisconnectedDate;
        public DateTime    ReferenceDate;
        public long        ReferenceID_2;
        public long        ReferenceID_3;
        public long        ReferenceID_4;
        public long        ReferenceID_5;

        /// <summary>
        /// Shallow copy; every field is a value type or a string, so the copy is independent of the
        /// original.
        /// </summary>
        public object Clone()
        {
            return this.MemberwiseClone();
        }

        /// <summary>
        /// Returns true only when other is non-null and ReferenceID, RefTypeID, ReferenceDate,
        /// UserID and ReferenceID_2 to ReferenceID_5 all match. It ignores ID, ReferenceCode,
        /// WhenSet, SessionName and the disconnect fields, so two locks set by one user at
        /// different times in different sessions compare equal. Any exception is swallowed and
        /// gives false.
        /// </summary>
        public bool Equals(cls_RecordLockCopy other)
        {
            bool         f = false;

            try
            {
                if(other != null)
                {
                    if(this.ReferenceID  == other.ReferenceID  && this.RefTypeID      == other.RefTypeID &&
                       this.ReferenceDate == other.ReferenceDate && this.UserID == other.UserID && 
                       this.ReferenceID_2 == other.ReferenceID_2 && this.ReferenceID_3 == other.ReferenceID_3 && 
                       this.ReferenceID_4 == other.ReferenceID_4 && this.ReferenceID_5 == other.ReferenceID_5)
                    {
                        f = true;
                    }
                }
                else
                {
                    if(this == null)
                    {
                        f = true;
                    }
                }
            }
            catch(Exception)
            {
            }

            return f;
        }
    }   
}
