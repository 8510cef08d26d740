using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for delivery charge account.
    /// </summary>
    public class cls_DeliveryChargeAccount
    {
        public long ReferenceID { get; set; }
    }
}
