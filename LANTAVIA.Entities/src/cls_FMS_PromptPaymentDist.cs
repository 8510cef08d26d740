using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GL distribution line of a prompt payment (FMS_PromptPaymentDist table).
    /// </summary>
    public class cls_FMS_PromptPaymentDist
    {
        public long ID { get; set; }
        public double Amount { get; set; }
        public string Description { get; set; } = "";
        public long GL_AccountID { get; set; }
        public long GL_LocationID { get; set; }
        public long PromptPaymentID { get; set; }
    }
}
