/*
 * Uses negative numbers, -1 to -3, so these values never match a positive ID.
 */
namespace LANTAVIA.Enums
{
    public enum e_IMS_PrincipalID
    {
        IMS_PrincipalID = -1,
        IMS_RM_PrincipalID = -2,
        RMS_PrincipalID = -3
    }
}
