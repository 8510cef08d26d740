using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Logged in user business entity class
    /// This class will map the IDFlexScan site stored procedure [stp_Login_UserLoggedIn]
    /// </summary>
    public class cls_LoggedInUser
    {
        #region ----- Attribute -----

        public long ID { get; set; }

        public long UserID { get; set; } 

        public string IPAddress { get; set; } = "";

        public string MachineName { get; set; } = "";

        public long SQLSessionID { get; set; }

        public string VersionNumber { get; set; } = "";

        public DateTime LoginTime { get; set; }

        public DateTime CreatedTime { get; set; } 

        #endregion

        #region ----- Constructors -----
        public cls_LoggedInUser()
        {
            
        }
        #endregion
    }
}
