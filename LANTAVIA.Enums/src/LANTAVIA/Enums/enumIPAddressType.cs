/*
 * With [Flags], IPv4 | IPv6 gives 3, meaning both families; 0 is SysPrefDefault.
 */
using System;

namespace LANTAVIA.Enums
{
    [Flags]
    public enum enumIPAddressType
    {
        SysPrefDefault = 0,
        IPv4 = 1,
        IPv6 = 2
    }
}
