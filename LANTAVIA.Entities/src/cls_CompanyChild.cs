using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Connection details of a child company database, used to read its accounts and cost centres.
    /// </summary>
    public class cls_CompanyChild
    {
        public string CompanyCode { get; set; } = "";
        public string DatabaseName { get; set; } = "";
        public string IPAddress { get; set; } = "";
        public string Password { get; set; } = "";
        public int PortNumber { get; set; }
        public string UserName { get; set; } = "";
    }
}
