/*
 * Flag rules that can be combined, for example value 3 sets both; Unknown (0) sets none.
 */
using System;

namespace LANTAVIA.Enums;

[Flags]
public enum enumMergeOntoParentRules
{
    Unknown               = 0,
    OnlyWhenCreatedToday  = 1 << 0,
    OnlyIfOnTheSameManifest = 1 << 1
}
