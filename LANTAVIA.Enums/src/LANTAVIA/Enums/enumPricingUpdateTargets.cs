/*
 * Combinable update targets, for example FixedValue | MinimumValue gives 5; there is no zero
 * member.
 */
using System;

namespace LANTAVIA.Enums;

//NOTE: Bit Values
[Flags]
public enum enumPricingUpdateTargets
{
    FixedValue   = 1 << 0,
    ValuePerUnit = 1 << 1,
    MinimumValue = 1 << 2,
}
