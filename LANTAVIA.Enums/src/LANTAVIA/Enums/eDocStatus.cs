/*
 * Lists five document states, numbered one to five, with no zero member.
 */
using System;

namespace LANTAVIA.Enums
{
    public enum EDocStatus //enumNumDocStatus
    {
        NewDoc = 1,
        Incomplete = 2,
        Complete = 3,
        Outdated = 4,
        Obsolete = 5
    }
}
