using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Default e-mail settings for a LANTAVIA form.
    /// </summary>
    public class cls_LANTAVIAFormsEmailDefaults
    {
    }
}
